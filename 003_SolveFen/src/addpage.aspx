<%@ Page Inherits="SolveFen.AddPage" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>Add Page</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="engine.js"></script>
</head>
<body>
    <form id="form1" runat="server">
    <table id="tblwrapper" runat="server" cellpadding="4">
        <tr><td>Page Name:</td><td><input type="text" id="txtaddname" runat="server" size="40" /></td></tr>
        <tr><td>Template:</td><td><select id="lstPageTemplates" runat="server" onchange="document.getElementById('trExternalPage').style.display = this.value == 'External Page' ? '' : 'none'; document.getElementById('trMergeProjects').style.display = this.value == 'Merge Project' ? '' : 'none';"></select></td></tr>
        <tr id="trExternalPage" style="display:none"><td>URL:</td><td><input type="text" id="txtExternalPage" runat="server" size="40" /></td></tr>
        <tr id="trMergeProjects" style="display:none"><td>Project:</td><td><select id="lstMergeProjects" runat="server" onchange="document.getElementById('txtaddname').value = '[project:' + this.value + ']';"></select></td></tr>
        <tr><td id="tdMessage" runat="server" colspan="2"></td></tr>
        <tr><td></td><td><asp:Button ID="btnok" runat="server" Text="OK" /></td></tr>
    </table>
    </form>
</body>
</html>
