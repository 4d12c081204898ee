<%@ Page Inherits="SolveFen.reports_unusedimages" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>Unused Images</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <h1>Unused Images</h1>
    <div id="divReport" runat="server"></div>
</body>
</html>
