<%@ Page Inherits="SolveFen.page" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title></title>
    <link id="linkappstyles" runat="server" href="../_engine/appstyles.css" rel="stylesheet" type="text/css" />
    <link id="linkpagestyles" runat="server" href="pagestyles.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="../_engine/engine.js"></script>
    <script type="text/javascript" src="../_engine/project.js"></script>
</head>
<body id="body" runat="server" class="page_body">
    <form id="form1" runat="server">
    </form>
</body>
</html>
