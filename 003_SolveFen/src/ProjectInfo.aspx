<%@ Page Inherits="SolveFen.ProjectInfo" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>Project Info</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="form1" runat="server">
    <table cellpadding="4">
        <tr id="trAccountNameLabel" runat="server"><td>Hosted Account:</td>
            <td><select id="lstHostedAccount" runat="server"></select></td></tr>
        <tr><td colspan="2"><asp:CheckBox ID="chkWebConfigEnabled" runat="server" Text="web.config enabled" /></td></tr>
        <tr><td colspan="2"><asp:CheckBox ID="chkLocked" runat="server" Text="Locked" /></td></tr>
    </table>
    <asp:Button ID="btnChangeProjectInfo" runat="server" Text="Save" />
    </form>
</body>
</html>
