<%@ Page Inherits="SolveFen.tools_skins" AutoEventWireup="false" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Skins</title>
    <link href="appstyles.css" rel="stylesheet" type="text/css" />
    <style type="text/css">
        .rgSelectedRow { background: #cde6fa; }
        .rgRow, .rgAltRow { cursor: pointer; }
        .SkinsCover { position: fixed; left: 0; top: 0; right: 0; bottom: 0; background: rgba(0,0,0,.3); z-index: 10; }
        .SkinsDialog { position: fixed; left: 50%; top: 80px; width: 320px; margin-left: -160px; background: #ffffff; border: 1px solid #888888; z-index: 11; }
    </style>
    <script type="text/javascript" src="tools_skins.js"></script>
</head>
<body style="margin:10px;">
    <form id="Form1" runat="server">
    <telerik:RadScriptManager ID="RadScriptManager" runat="server" />
    <input id="txtSelectedRowID" runat="server" type="hidden" />
    <table id="tblwrapper" runat="server" style="width:100%;" cellpadding="3">
        <tr id="trheading" runat="server"><td><span id="spanheading" runat="server" style="font-size:14pt;">Skins</span></td></tr>
        <tr id="trMsg" runat="server" style="display:NONE;"><td id="tdMsg" runat="server"></td></tr>
        <tr id="trSkinCollection" runat="server" style="display:NONE;"><td id="tdSkinCollection" runat="server"></td></tr>
        <tr id="trSkinList" runat="server"><td>
            <table style="width:100%;"><tr>
                <td valign="top">
                    <telerik:RadGrid ID="grid_skins" runat="server">
                        <MasterTableView>
                            <Columns>
                                <telerik:GridBoundColumn DataField="skinname" UniqueName="skinname" HeaderText="Skin" />
                                <telerik:GridBoundColumn DataField="previewImage" UniqueName="previewImage" HeaderText="Preview" />
                            </Columns>
                        </MasterTableView>
                    </telerik:RadGrid>
                    <span id="spanSkinPreview" runat="server"></span>
                </td>
                <td valign="top" style="width:130px;">
                    <telerik:RadButton ID="btnEdit" runat="server" Text="Edit" /><br />
                    <telerik:RadButton ID="btnShowCopyForm" runat="server" Text="Copy" /><br />
                    <telerik:RadButton ID="btnShowRenameForm" runat="server" Text="Rename" /><br />
                    <telerik:RadButton ID="btnShowDeleteForm" runat="server" Text="Delete" /><br />
                    <telerik:RadButton ID="btnSkinPreview" runat="server" Text="Preview" /><br />
                    <telerik:RadButton ID="btnShowSkinList" runat="server" Text="Skin Collection" /><br />
                    <asp:Button ID="btnCompileSkins" runat="server" Text="Compile Skins" />
                </td>
            </tr></table>
        </td></tr>
    </table>
    <div id="divtransparency" runat="server" class="SkinsCover" style="display:NONE;"></div>
    <table id="tblCopyDialog" runat="server" class="SkinsDialog" style="display:NONE;" cellpadding="6">
        <tr><td>Copy the skin to: <input id="txtCopySkinName" runat="server" type="text" /></td></tr>
        <tr><td><div id="divCopyMessage" runat="server"></div></td></tr>
        <tr><td><asp:Button ID="btnCopySkin1" runat="server" Text="Copy" /></td></tr>
    </table>
    <table id="tblRenameDialog" runat="server" class="SkinsDialog" style="display:NONE;" cellpadding="6">
        <tr><td>Rename the skin to: <input id="txtRenameSkinName" runat="server" type="text" /></td></tr>
        <tr><td><div id="divRenameMessage" runat="server"></div></td></tr>
        <tr><td><asp:Button ID="btnRenameSkin1" runat="server" Text="Rename" /></td></tr>
    </table>
    <table id="tblDeleteDialog" runat="server" class="SkinsDialog" style="display:NONE;" cellpadding="6">
        <tr><td>Delete the skin '<span id="spanConfirmDelete" runat="server"></span>'?</td></tr>
        <tr><td><div id="divDeleteSkinMessage" runat="server"></div></td></tr>
        <tr><td><asp:Button ID="btnDeleteSkin" runat="server" Text="Delete" /></td></tr>
    </table>
    </form>
</body>
</html>
