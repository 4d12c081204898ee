<%@ Page Inherits="SolveFen.tools_userdetail" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>User</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body style="margin:10px;">
    <form id="form1" runat="server">
    <table id="tblwrapper" runat="server" style="width:100%;" cellpadding="3">
        <tr>
            <td><span id="spanheading" runat="server" style="font-size:14pt;">User</span></td>
            <td style="text-align:right;"><asp:Button ID="btnok" runat="server" Text="OK" /> <asp:Button ID="btnCancel" runat="server" Text="Cancel" /></td>
        </tr>
        <tr><td colspan="2"><span id="spanMessage" runat="server"></span></td></tr>
        <tr><td colspan="2">
            <table id="tbldetail" runat="server" cellpadding="3">
                <tr><td>Username:</td><td><asp:TextBox ID="txtUserName" runat="server" Enabled="false" Width="200" /></td></tr>
                <tr><td>Full Name:</td><td><asp:TextBox ID="txtFullName" runat="server" Width="200" /></td></tr>
                <tr><td>Password:</td><td><asp:TextBox ID="txtpassword" runat="server" TextMode="Password" Width="200" /></td></tr>
                <tr><td>Security Group:</td><td><asp:DropDownList ID="lstSecurityGroup" runat="server" /></td></tr>
                <tr><td>Author:</td><td><asp:CheckBox ID="chkAuthor" runat="server" /></td></tr>
            </table>
        </td></tr>
    </table>
    </form>
</body>
</html>
