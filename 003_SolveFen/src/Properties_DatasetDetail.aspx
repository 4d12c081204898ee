<%@ Page Inherits="SolveFen.Properties_DatasetDetail" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>Dataset Detail</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="project.js"></script>
</head>
<body onload="LoadDetailProperties()">
    <form id="form1" runat="server">
    <table style="width:100%">
        <tr><td>Data source</td><td><div id="divDataSource"></div></td></tr>
        <tr><td>Table name</td><td><input id="prop_newtablename" type="text" /> <input type="button" value="Rename" onclick="RenameDatasetTable()" /> <input type="button" value="Delete" onclick="DeleteDatasetTable()" /></td></tr>
        <tr><td>Redirect URL</td><td><input id="prop_redirecturl" type="text" onchange="SetDatasetProperty('redirecturl', this.value)" /></td></tr>
        <tr><td>New field</td><td><input id="prop_fieldname" type="text" />
            <select id="prop_fieldtype"><option value="text">Text</option><option value="memo">Memo</option><option value="list">List</option><option value="checkbox">Checkbox</option><option value="number">Number</option><option value="datex">Date</option></select>
            <input type="button" value="Add" onclick="AddDatasetField()" /></td></tr>
    </table>
    <div><b>Fields</b></div>
    <div id="divFieldList"></div>
    <div><b>Variables</b></div>
    <div id="divVariableList" runat="server"></div>
    </form>
</body>
</html>
