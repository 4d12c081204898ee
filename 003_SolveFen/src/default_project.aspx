<%@ Page Inherits="SolveFen.default_project" AutoEventWireup="false" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title></title>
    <link id="linkappstyles" runat="server" href="../_engine/appstyles.css" rel="stylesheet" type="text/css" />
    <link id="linkpagestyles" runat="server" href="pagestyles.css" rel="stylesheet" type="text/css" />
    <script type="text/javascript" src="../_engine/engine.js"></script>
    <script type="text/javascript" src="../_engine/project.js"></script>
</head>
<body id="body" runat="server">
    <form id="Form1" runat="server">
    <input type="hidden" id="txteditid" runat="server" />
    <input type="hidden" id="txtactiveusername" runat="server" />
    <input type="hidden" id="txtactivepassword" runat="server" />
    <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
    <table id="tbltransparency" runat="server" class="Transparency" style="display:none">
        <tr><td id="tdtransparency" runat="server"></td></tr>
    </table>
    <span id="spanAdminToolbar" runat="server"></span>
    <table id="tblmain" runat="server" class="MainTable" cellpadding="0" cellspacing="0" style="visibility:hidden">
        <tr><td id="tdheader" runat="server" colspan="2"></td></tr>
        <tr>
            <td id="tdcontentswrapper" runat="server" class="ContentsWrapper">
                <table class="ContentsTable" cellpadding="0" cellspacing="0">
                    <tr><td id="tdcontentsheader" runat="server"></td></tr>
                    <tr><td id="tdcontents" runat="server">
                        <div id="divcontents" runat="server">
                            <div id="divSaveContents" runat="server" class="SaveContentsButton" style="display:none" onclick="document.getElementById('btnSaveContents').click();">Save Contents</div>
                            <div id="divproperties" runat="server"></div>
                            <telerik:RadAjaxPanel ID="RadAjaxPanel1" runat="server">
                                <table id="tblContentsTransparency" runat="server" class="Transparency" style="display:none"><tr><td></td></tr></table>
                                <img id="imgLockedContents" runat="server" src="../_engine/images/projectlock.png" alt="Contents locked" style="display:none" />
                                <asp:Button ID="btnSaveContents" runat="server" Text="Save" style="display:none" OnClientClick="HideSaveContents()" />
                                <asp:Button ID="btnReloadContents" runat="server" Text="Reload" style="display:none" OnClientClick="HideSaveContents()" />
                                <asp:Button ID="btnLockContents" runat="server" Text="Lock" style="display:none" />
                                <div id="divTreeContainer" runat="server" class="TreeContainer">
                                    <telerik:RadTreeView ID="RadTreeView1" runat="server" OnNodeDrop="RadTreeView1_HandleDrop">
                                        <ContextMenus>
                                            <telerik:RadTreeViewContextMenu ID="ContextMenu1" runat="server">
                                                <Items>
                                                    <telerik:RadMenuItem Text="Rename" Value="rename" />
                                                    <telerik:RadMenuItem Text="Add Page" Value="add" />
                                                    <telerik:RadMenuItem Text="Delete Page" Value="delete" />
                                                    <telerik:RadMenuItem Text="Page Properties" Value="properties" />
                                                </Items>
                                            </telerik:RadTreeViewContextMenu>
                                        </ContextMenus>
                                    </telerik:RadTreeView>
                                </div>
                            </telerik:RadAjaxPanel>
                            <div id="divindex" runat="server" style="display:none"></div>
                            <div id="divSearchTab" runat="server" style="display:none"></div>
                        </div>
                    </td></tr>
                    <tr><td id="tdcontentsfooter" runat="server"></td></tr>
                </table>
            </td>
            <td id="tdpagewrapper" runat="server" class="PageWrapper">
                <table class="PageTable" cellpadding="0" cellspacing="0">
                    <tr><td id="tdpageheader" runat="server" colspan="3"></td></tr>
                    <tr>
                        <td id="tdpageleft" runat="server"></td>
                        <td id="tdpage" runat="server">
                            <div id="divEditPageButton" runat="server" class="EditPageButton" style="display:none" onclick="EditPage()">Edit</div>
                            <div id="divPublishPageButton" runat="server" class="EditPageButton" style="display:none"><span id="spanPublishPage" runat="server" onclick="PublishPage()">Publish</span>
                                <span onclick="CompareDraft()">Compare</span> <span id="divDeleteDraft" runat="server" onclick="DeleteDraft()">Delete Draft</span></div>
                            <div id="divEditPageHeaderButton" runat="server" class="EditPageButton" style="display:none" onclick="EditPage()">Edit</div>
                            <table id="tblFixedTable" runat="server" class="FixedTable" cellpadding="0" cellspacing="0">
                                <tr><td>
                                    <div id="divpage" runat="server"></div>
                                    <div id="diveditor" runat="server" style="display:none">
                                        <img id="imgSavePage" runat="server" src="../_engine/images/save.png" alt="Save" title="Save" onclick="Save('live')" />
                                        <span id="spanQuickImageUpload" runat="server"></span>
                                        <telerik:RadEditor ID="editor1" runat="server" OnClientPasteHtml="PasteImages">
                                            <Tools>
                                                <telerik:EditorToolGroup>
                                                    <telerik:EditorTool Name="linkpage" Text="Insert Link" />
                                                    <telerik:EditorTool Name="InsertVariable" Text="Insert Variable" />
                                                    <telerik:EditorTool Name="InsertCondition" Text="Insert Condition" />
                                                    <telerik:EditorTool Name="InsertPageObject" Text="Insert Page Object" />
                                                </telerik:EditorToolGroup>
                                            </Tools>
                                        </telerik:RadEditor>
                                    </div>
                                </td></tr>
                            </table>
                        </td>
                        <td id="tdpageright" runat="server"></td>
                    </tr>
                    <tr><td id="tdpagefooter" runat="server" colspan="3"></td></tr>
                </table>
            </td>
        </tr>
        <tr><td id="tdfooter" runat="server" colspan="2"></td></tr>
    </table>
    <span id="spanPasteScript" runat="server"></span>
    <telerik:RadWindowManager ID="RadWindowManager" runat="server">
        <Windows>
            <telerik:RadWindow ID="WindowSavePrompt" runat="server" />
        </Windows>
    </telerik:RadWindowManager>
    </form>
</body>
</html>
