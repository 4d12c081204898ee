<%@ Page Inherits="SolveFen.MobilePreview" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>Mobile Preview</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="form1" runat="server">
    <div id="divClose" runat="server" style="cursor:pointer">Close Preview</div>
    <iframe id="frame1" runat="server" frameborder="0" style="width:320px;height:480px"></iframe>
    </form>
</body>
</html>
