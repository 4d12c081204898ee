<%@ Page Inherits="SolveFen.tools_about" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>About</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body style="margin:10px;">
    <form id="form1" runat="server">
    <table id="tblwrapper" runat="server" cellpadding="4">
        <tr><td colspan="2"><span id="spanheading" runat="server" style="font-size:14pt;">About</span></td></tr>
        <tr><td colspan="2"><span id="spanAppName" runat="server" style="font-weight:bold;"></span> <span id="spanServicePack" runat="server"></span></td></tr>
        <tr><td colspan="2"><span id="spanEdition" runat="server"></span></td></tr>
        <tr><td colspan="2"><span id="spanNamedUsers" runat="server"></span>, <span id="spanAuthors" runat="server"></span></td></tr>
        <tr>
            <td>Activation Key:</td>
            <td><input id="txtActivationKey" runat="server" type="text" size="24" />
                <input id="btnActivate" runat="server" type="button" value="Activate" /></td>
        </tr>
        <tr><td colspan="2"><span id="spanMessage" runat="server"></span></td></tr>
        <tr><td colspan="2"><span id="spanCompany" runat="server"></span></td></tr>
    </table>
    </form>
</body>
</html>
