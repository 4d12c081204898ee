<%@ Page Inherits="SolveFen.Properties_DatasetSummary" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>Dataset Summary</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="project.js"></script>
</head>
<body id="body" runat="server">
    <form id="form1" runat="server">
    <input type="hidden" id="txtSelectedSummaryID" runat="server" />
    <table style="width:100%">
        <tr><td>SQL query</td><td><input id="prop_sqlquery" type="text" style="width:95%" onchange="SetDatasetProperty('sqlquery', this.value)" /></td></tr>
        <tr><td>Tables</td><td><div id="divDataSourceList" runat="server"></div></td></tr>
        <tr id="tr_OpenPage" runat="server"><td>Open page</td><td><select id="prop_lstOpenPage" runat="server" onchange="SetDatasetProperty('openpage', this.value.trim())"></select></td></tr>
        <tr id="tr_AllowAdd" runat="server"><td>Allow add</td><td><input id="prop_chkAllowAdd" runat="server" type="checkbox" onclick="SetDatasetProperty('allowadd', this.checked)" /></td></tr>
        <tr id="tr_AllowDelete" runat="server"><td>Allow delete</td><td><input id="prop_chkAllowDelete" runat="server" type="checkbox" onclick="SetDatasetProperty('allowdelete', this.checked)" /></td></tr>
    </table>
    </form>
</body>
</html>
