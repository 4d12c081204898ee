<%@ Page Inherits="SolveFen.publish" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Publish</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="engine.js"></script>
    <script type="text/javascript" src="project.js"></script>
</head>
<body>
    <form id="form1" runat="server">
    <table id="tblwrapper" runat="server" cellpadding="6">
        <tr id="trPublishStatic" runat="server">
            <td valign="top"><asp:Button ID="btnPublishStatic" runat="server" Text="Publish Static Help" /></td>
            <td>Folder: <asp:TextBox ID="txtPublishFolder" runat="server" Text="static" />
                Format: <select id="lstHelpFormat" runat="server">
                    <option>Frames</option>
                    <option>Flat</option>
                    <option>Single HTML File</option>
                </select><br />
                <input type="checkbox" id="chkPublishSelected" runat="server" /> <span id="spanSelectedNode" runat="server">Publish the selected node only</span>
                <div id="divStaticOptions" runat="server"></div></td>
        </tr>
        <tr id="trPublishPDF" runat="server">
            <td valign="top"><asp:Button ID="btnPublishPDF" runat="server" Text="Publish PDF Manual" /></td>
            <td>Title: <input type="text" id="txtPDFTitle" runat="server" /><br />
                <input type="checkbox" id="chkPublishSelected_PDF" runat="server" /> <span id="spanSelectedNode_PDF" runat="server">Publish the selected node only</span><br />
                <input type="checkbox" id="chkTopicOnNewPage" runat="server" /> Each topic on a new page
                <div id="divPDFOptions" runat="server"></div></td>
        </tr>
        <tr id="trPublishWord" runat="server">
            <td valign="top"><asp:Button ID="btnPublishWord" runat="server" Text="Publish Word Manual" /></td>
            <td><input type="checkbox" id="chkPublishSelected_Word" runat="server" /> <span id="span1" runat="server">Publish the selected node only</span>
                <div id="divWordOptions" runat="server"></div></td>
        </tr>
        <tr id="trStaticAnimation" runat="server" style="display:none">
            <td id="tdMessage" runat="server" colspan="2"></td>
        </tr>
        <tr id="trPDFAnimation" runat="server" style="display:none">
            <td colspan="2"><div id="divProgressMessage" runat="server"></div></td>
        </tr>
    </table>
    </form>
</body>
</html>
