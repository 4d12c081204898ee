<%@ Page Inherits="SolveFen.uploadfile" AutoEventWireup="false" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Upload</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="default.js"></script>
</head>
<body style="margin:0;background:transparent">
    <form id="Form1" runat="server">
    <telerik:RadScriptManager ID="RadScriptManager" runat="server" />
    <telerik:RadAsyncUpload ID="AsyncUpload1" runat="server" OnClientFileUploaded="UploadFileSelected" />
    <asp:Button ID="btnUploadTrigger" runat="server" Text="Upload" style="display:none" />
    </form>
</body>
</html>
