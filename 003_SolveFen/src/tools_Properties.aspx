<%@ Page Inherits="SolveFen.tools_properties" AutoEventWireup="false" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Project Properties</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="engine.js"></script>
</head>
<body style="margin:10px;">
    <form id="form1" runat="server">
    <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
    <table id="tblwrapper" runat="server" cellpadding="3">
        <tr>
            <td><span id="spanheading" runat="server" style="font-size:14pt;">Project Properties</span></td>
            <td style="text-align:right;"><asp:Button ID="btnok" runat="server" Text="OK" /> <asp:Button ID="btnCancel" runat="server" Text="Cancel" /></td>
        </tr>
        <tr><td>Start Page:</td><td><asp:TextBox ID="txtStartPage" runat="server" Width="250" /></td></tr>
        <tr id="trTreeview" runat="server">
            <td></td>
            <td><div style="height:120px;overflow:auto;border:1px solid #ccc;">
                <telerik:RadTreeView ID="TreeView_properties" runat="server" OnClientNodeClicking="SelectStartPage" />
            </div></td>
        </tr>
        <tr><td>Default Skin:</td><td><asp:DropDownList ID="lstDefaultSkin" runat="server" /></td></tr>
        <tr><td>Help Format:</td><td><asp:DropDownList ID="lstHelpFormat" runat="server" /></td></tr>
        <tr><td>Default Search Condition:</td><td><asp:DropDownList ID="lstDefaultSearchCondition" runat="server" /></td></tr>
        <tr><td>Users Dataset:</td><td><asp:DropDownList ID="lstUsersDataset" runat="server" /></td></tr>
        <tr><td>Restricted:</td><td><asp:DropDownList ID="lstRestrictedProject" runat="server" /></td></tr>
        <tr><td>Draft Mode:</td><td><asp:DropDownList ID="lstDraftMode" runat="server" /></td></tr>
        <tr><td>Allow Scripts:</td><td><asp:DropDownList ID="lstAllowScripts" runat="server" /></td></tr>
        <tr><td>Default Comment Status:</td><td><asp:DropDownList ID="lstDefaultCommentStatus" runat="server" /></td></tr>
        <tr><td>Frames Browser Title:</td><td><asp:TextBox ID="txtFramesBrowserTitle" runat="server" Width="250" /></td></tr>
        <tr><td>Flat Browser Title:</td><td><asp:TextBox ID="txtFlatBrowserTitle" runat="server" Width="250" /></td></tr>
        <tr><td>Document Extensions:</td><td><asp:TextBox ID="txtDocumentExtensions" runat="server" Width="250" /></td></tr>
        <tr><td>SMTP Server:</td><td><asp:TextBox ID="txtSMTPServer" runat="server" Width="250" /></td></tr>
        <tr><td>SMTP Username:</td><td><asp:TextBox ID="txtSMTPUserName" runat="server" Width="250" /></td></tr>
        <tr><td>SMTP Password:</td><td><asp:TextBox ID="txtSMTPPassword" runat="server" TextMode="Password" Width="250" /></td></tr>
        <tr><td>SMTP Enable SSL:</td><td><asp:DropDownList ID="lstSMTPEnableSSL" runat="server" /></td></tr>
        <tr><td>SMTP Port:</td><td><asp:TextBox ID="txtSMTPPort" runat="server" Width="60" /></td></tr>
    </table>
    </form>
</body>
</html>
