<%@ Page Inherits="SolveFen.ImportFromProject" AutoEventWireup="false" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<!DOCTYPE html>
<html>
<head>
    <title>Import from Another Project</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="engine.js"></script>
</head>
<body style="margin:10px;">
    <form id="form1" runat="server">
    <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
    <table id="tblSelectPage" runat="server" cellpadding="4" style="width:100%;">
        <tr><td>Project: <asp:DropDownList ID="lstProjects" runat="server" AutoPostBack="true" /></td></tr>
        <tr><td>Choose the page to import with the pages under it (Root: all of them):</td></tr>
        <tr><td><div style="height:220px;overflow:auto;border:1px solid #ccc;"><telerik:RadTreeView ID="TreeView1" runat="server" /></div></td></tr>
        <tr><td><asp:Button ID="btnImport" runat="server" Text="Import" /> <input id="btnOK" runat="server" type="button" value="Cancel" onclick="getRadWindow() ? getRadWindow().close() : history.back();" /> <span id="spanMsg" runat="server"></span></td></tr>
    </table>
    </form>
</body>
</html>
