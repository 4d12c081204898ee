<%@ Page Inherits="SolveFen.editlist" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Edit List</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="engine.js"></script>
</head>
<body>
    <form id="form1" runat="server">
    <div>One value a line (or a SELECT statement whose first column gives the values):</div>
    <asp:TextBox ID="txtItems" runat="server" TextMode="MultiLine" Rows="12" Columns="40" />
    <div><asp:Button ID="btnOK" runat="server" Text="OK" /></div>
    </form>
</body>
</html>
