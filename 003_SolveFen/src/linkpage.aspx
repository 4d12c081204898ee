<%@ Page Inherits="SolveFen.linkpage" AutoEventWireup="false" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Insert Link</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="engine.js"></script>
</head>
<body>
    <form runat="server">
    <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
    <div>Link to:
        <select id="linktype" runat="server" onchange="document.getElementById('divAnchor').style.display = this.value == 'anchor' ? '' : 'none'; document.getElementById('TreeView_linkpage').style.display = this.value == 'anchor' ? 'none' : '';">
            <option value="page">Page</option>
            <option value="anchor">Anchor</option>
        </select>
        <input type="button" value="Insert" onclick="InsertLink()" />
    </div>
    <div id="divAnchor" style="display:none">Anchor name: <input type="text" id="txtAnchor" /></div>
    <telerik:RadTreeView ID="TreeView_linkpage" runat="server" />
    </form>
</body>
</html>
