<%@ Page Inherits="SolveFen.reports_pendingcomments" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>Pending Comments</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <h1>Pending Comments</h1>
    <div id="divReport" runat="server"></div>
</body>
</html>
