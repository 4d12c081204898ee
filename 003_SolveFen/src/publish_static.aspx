<%@ Page Inherits="SolveFen.publish_static" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>Publish</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="form1" runat="server">
    <table id="tblwrapper" runat="server" cellpadding="6">
        <tr><td><div id="divMessage" runat="server"></div>
            <input type="button" id="btnOpen" runat="server" value="Open Help System" /></td></tr>
        <tr><td>Help System URL: <a id="lnkManualURL" runat="server" target="_blank"></a></td></tr>
        <tr><td>Zipped Help System: <a id="lnkManualZipURL" runat="server" target="_blank"></a></td></tr>
        <tr><td>Help System Path: <span id="spanManualPath" runat="server"></span></td></tr>
    </table>
    </form>
</body>
</html>
