<%@ Page Inherits="SolveFen.login" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>Login</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="form1" runat="server">
    <table id="tblmessage" runat="server" style="width:100%">
        <tr><td id="tdmessage" runat="server"></td></tr>
    </table>
    <table cellpadding="4">
        <tr>
            <td>Username:</td>
            <td><asp:TextBox ID="txtusername" runat="server" /></td>
        </tr>
        <tr>
            <td>Password:</td>
            <td><asp:TextBox ID="txtpassword" runat="server" TextMode="Password" /></td>
        </tr>
        <tr>
            <td></td>
            <td><asp:Button ID="btnlogin" runat="server" Text="Login" /><span id="spanErrorMsg" runat="server"></span></td>
        </tr>
    </table>
    </form>
</body>
</html>
