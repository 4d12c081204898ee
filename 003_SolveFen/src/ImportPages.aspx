<%@ Page Inherits="SolveFen.ImportPages" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>Import Pages</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
</head>
<body style="margin:10px;">
    <form id="form1" runat="server" enctype="multipart/form-data">
    <table id="tblImportButtons" runat="server" cellpadding="4">
        <tr><td>Import the .htm pages (and their images) of a zip file:</td></tr>
        <tr><td><input id="File1" runat="server" type="file" /> <input id="btnUpload" runat="server" type="submit" value="Import" /></td></tr>
        <tr><td><asp:Button ID="btnImportFromProject" runat="server" Text="Import from Another Project" /></td></tr>
    </table>
    <div id="divImportPrompt" runat="server" style="display:none;">
        <p>The project's import folder holds pages. Import them into the project now?</p>
        <asp:Button ID="btnYes" runat="server" Text="Yes" />
    </div>
    </form>
</body>
</html>
