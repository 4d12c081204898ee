<%@ Page Inherits="SolveFen.HostedAccountDetail" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>Account Details</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="form1" runat="server">
    <div id="divAccountDetailsName" runat="server" style="font-size:14pt;"></div>
    <table cellpadding="4">
        <tr><td>Name:</td><td><input id="txtFullName" runat="server" type="text" /></td></tr>
        <tr><td>Company:</td><td><input id="txtCompany" runat="server" type="text" /></td></tr>
        <tr><td>Password:</td><td><asp:TextBox ID="txtPassword" runat="server" TextMode="Password" /></td></tr>
        <tr><td><span id="lblAccountEdition" runat="server">Edition:</span></td>
            <td><select id="lstAccountEdition" runat="server">
                    <option value="Trial">Trial</option>
                    <option value="Lite Edition">Lite Edition</option>
                    <option value="Standard Edition">Standard Edition</option>
                    <option value="Professional Edition">Professional Edition</option>
                    <option value="Enterprise Edition">Enterprise Edition</option>
                </select></td></tr>
        <tr><td><span id="lblSubscriptionCode" runat="server">Subscription Code:</span></td>
            <td><input id="txtSubscriptionCode" runat="server" type="text" /></td></tr>
    </table>
    <asp:Button ID="btnSaveAccountDetails" runat="server" Text="Save" />
    </form>
</body>
</html>
