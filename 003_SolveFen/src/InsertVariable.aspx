<%@ Page Inherits="SolveFen.InsertVariable" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Insert Variable</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="engine.js"></script>
</head>
<body>
    <form id="form1" runat="server">
    <h4>Project Variables</h4>
    <div id="divUserVariables" runat="server"></div>
    <h4>System Variables</h4>
    <div id="divAppVariables" runat="server"></div>
    <h4>Page Variables</h4>
    <div id="divPageVariables" runat="server"></div>
    </form>
</body>
</html>
