<%@ Page Inherits="SolveFen.Broken_Links" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>Broken Links</title>
</head>
<body>
    <form id="form1" runat="server">
    </form>
</body>
</html>
