<%@ Page Inherits="SolveFen.EditIconList" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>Icons</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="engine.js"></script>
</head>
<body>
    <form id="form1" runat="server" enctype="multipart/form-data">
    <div id="divMessage" runat="server"></div>
    <table cellpadding="4">
        <tr>
            <td><asp:ListBox ID="lstIcons" runat="server" Rows="10" onchange="document.getElementById('imgIcon').src = this.value;" /></td>
            <td><img id="imgIcon" runat="server" alt="" /></td>
        </tr>
    </table>
    <div><input type="file" id="File1" runat="server" /> <input type="submit" id="btnUpload" runat="server" value="Upload" /></div>
    <div><asp:Button ID="btnDeleteIcon" runat="server" Text="Delete" /> <input type="button" id="btnClose" runat="server" value="Close" onclick="getRadWindow().close();" /></div>
    </form>
</body>
</html>
