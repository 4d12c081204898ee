<%@ Page Inherits="SolveFen.Properties_DatasetFind" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>Dataset Find</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="project.js"></script>
</head>
<body onload="LoadFindProperties()">
    <form id="form1" runat="server">
    <table style="width:100%">
        <tr><td>SQL query</td><td><input id="prop_sqlquery" type="text" style="width:95%" onchange="SetDatasetProperty('sqlquery', this.value); DatasetFieldList()" /></td></tr>
        <tr><td>Sort field</td><td><input id="prop_sortfield" type="text" onchange="SetDatasetProperty('sortfield', this.value)" /></td></tr>
        <tr><td>Show all</td><td><input id="prop_showall" type="checkbox" onclick="SetDatasetProperty('showall', this.checked)" /> list every record before a search</td></tr>
    </table>
    <div><b>Fields</b></div>
    <div id="divFieldList"></div>
    </form>
</body>
</html>
