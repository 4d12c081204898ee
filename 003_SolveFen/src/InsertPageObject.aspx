<%@ Page Inherits="SolveFen.InsertPageObject" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>Insert Page Object</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="engine.js"></script>
</head>
<body>
    <form id="form1" runat="server">
    <div id="divPageObjects" runat="server"></div>
    </form>
</body>
</html>
