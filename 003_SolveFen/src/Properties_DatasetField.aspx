<%@ Page Inherits="SolveFen.Properties_DatasetField" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>Dataset Field</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="project.js"></script>
</head>
<body onload="LoadFieldProperties()">
    <form id="form1" runat="server">
    <table style="width:100%">
        <tr><td>Field</td><td><span id="prop_fieldid"></span></td></tr>
        <tr><td>Required</td><td><input id="prop_fieldrequired" type="checkbox" onclick="SetDatasetProperty('fieldrequired', this.checked)" /></td></tr>
        <tr><td>Locked</td><td><input id="prop_fieldlocked" type="checkbox" onclick="SetDatasetProperty('fieldlocked', this.checked)" /> only the admin may change it</td></tr>
        <tr><td>Default value</td><td><input id="prop_defaultvalue" type="text" onchange="SetDatasetProperty('defaultvalue', this.value)" /></td></tr>
    </table>
    </form>
</body>
</html>
