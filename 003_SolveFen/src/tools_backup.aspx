<%@ Page Inherits="SolveFen.tools_backup" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Backup</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body style="margin:10px;">
    <form id="form1" runat="server">
    <table id="tblwrapper" runat="server" cellpadding="4">
        <tr><td><span id="spanheading" runat="server" style="font-size:14pt;">Backup</span></td></tr>
        <tr><td>Zip the project into a backup file. Include:</td></tr>
        <tr><td><input id="chkIncludeImages" runat="server" type="checkbox" checked="checked" /> Images</td></tr>
        <tr><td><input id="chkIncludeDocs" runat="server" type="checkbox" checked="checked" /> Documents</td></tr>
        <tr><td><input id="chkIncludeStatic" runat="server" type="checkbox" /> Published help systems</td></tr>
        <tr><td><input id="btnCreateBackup" runat="server" type="button" value="Create Backup" /></td></tr>
        <tr><td><span id="spanMessage" runat="server"></span></td></tr>
    </table>
    </form>
</body>
</html>
