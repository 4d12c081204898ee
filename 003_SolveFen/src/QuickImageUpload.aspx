<%@ Page Inherits="SolveFen.QuickImageUpload" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>Upload Image</title>
</head>
<body style="margin:0">
    <form id="Form1" runat="server" enctype="multipart/form-data">
    <input type="file" id="File1" runat="server" accept="image/*" title="Upload an image into the page" style="width:33px" onchange="document.getElementById('btnUpload').click();" />
    <input type="submit" id="btnUpload" runat="server" value="Upload" style="display:none" />
    </form>
</body>
</html>
