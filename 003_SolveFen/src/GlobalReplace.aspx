<%@ Page Inherits="SolveFen.GlobalReplace" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Global Search and Replace</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="form1" runat="server">
    <table id="tblGlobalReplace" runat="server" cellpadding="4">
        <tr><td id="tdheading" runat="server" colspan="2">Replace a text in every page of the project.</td></tr>
        <tr><td>Find What:</td><td><input type="text" id="txtSearchText" runat="server" size="40" /></td></tr>
        <tr><td>Replace With:</td><td><input type="text" id="txtReplaceText" runat="server" size="40" /></td></tr>
        <tr><td></td><td><input type="button" id="btnReplaceAll" runat="server" value="Replace All" /></td></tr>
        <tr><td id="tdMessage" runat="server" colspan="2"></td></tr>
    </table>
    </form>
</body>
</html>
