<%@ Page Inherits="SolveFen.publish_pdf" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Publish</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="form1" runat="server">
    <table id="tblwrapper" runat="server" cellpadding="6" style="margin-top:130px;">
        <tr><td><input type="button" id="btnOpenPDF" runat="server" value="Open" /></td></tr>
        <tr><td id="tdmessage" runat="server"></td></tr>
    </table>
    </form>
</body>
</html>
