<%@ Page Inherits="SolveFen.EmailPrompt" AutoEventWireup="false" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>E-mail</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="engine.js"></script>
</head>
<body>
    <form id="form1" runat="server">
    <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
    <div><asp:Label ID="lblPrompt" runat="server" /></div>
    <table style="width:100%">
        <tr><td>To</td><td><asp:TextBox ID="txtTo" runat="server" Width="95%" /></td></tr>
        <tr><td>From</td><td><asp:TextBox ID="txtFrom" runat="server" Width="95%" /></td></tr>
        <tr><td>Subject</td><td><asp:TextBox ID="txtSubject" runat="server" Width="95%" /></td></tr>
    </table>
    <telerik:RadEditor ID="editor1" runat="server" Height="200px" />
    <div><asp:Button ID="btnSend" runat="server" Text="Send" /> <input type="button" value="Cancel" onclick="CloseWindow()" /></div>
    </form>
</body>
</html>
