<%@ Page Inherits="SolveFen.DeleteAllProjects" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Clear Test Server</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="form1" runat="server">
    <asp:Button ID="btnClearOffProjects" runat="server" Text="Clear Off Projects" Visible="false" />
    <asp:Button ID="btnConfirmDelete" runat="server" Text="Confirm Delete" Visible="false" />
    <div id="divmsg" runat="server"></div>
    </form>
</body>
</html>
