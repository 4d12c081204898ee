<%@ Page Inherits="SolveFen.VarPrompts" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Variables</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="form1" runat="server">
    <table style="width:100%">
        <tr><td id="tdVarPrompts" runat="server"></td></tr>
        <tr><td><asp:Button ID="btnOK" runat="server" Text="OK" /></td></tr>
    </table>
    </form>
</body>
</html>
