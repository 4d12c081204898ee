Option Strict On
Option Explicit On


Partial Public Class default_project

    '''<summary>
    '''linkpagestyles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents linkpagestyles As Global.System.Web.UI.HtmlControls.HtmlLink

    '''<summary>
    '''linkappstyles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents linkappstyles As Global.System.Web.UI.HtmlControls.HtmlLink

    '''<summary>
    '''body control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents body As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''Form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''txteditid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txteditid As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtactiveusername control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtactiveusername As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtactivepassword control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtactivepassword As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''RadScriptManager1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RadScriptManager1 As Global.Telerik.Web.UI.RadScriptManager

    '''<summary>
    '''tbltransparency control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tbltransparency As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''tdtransparency control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdtransparency As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''spanAdminToolbar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanAdminToolbar As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''tblmain control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblmain As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''tdheader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdheader As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''tdcontentswrapper control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdcontentswrapper As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''tdcontentsheader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdcontentsheader As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''tdcontents control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdcontents As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''divcontents control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divcontents As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divSaveContents control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divSaveContents As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divproperties control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divproperties As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''RadAjaxPanel1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RadAjaxPanel1 As Global.Telerik.Web.UI.RadAjaxPanel

    '''<summary>
    '''tblContentsTransparency control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblContentsTransparency As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''imgLockedContents control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgLockedContents As Global.System.Web.UI.HtmlControls.HtmlImage

    '''<summary>
    '''btnSaveContents control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnSaveContents As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnReloadContents control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnReloadContents As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''btnLockContents control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnLockContents As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''divTreeContainer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divTreeContainer As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''RadTreeView1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RadTreeView1 As Global.Telerik.Web.UI.RadTreeView

    '''<summary>
    '''ContextMenu1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ContextMenu1 As Global.Telerik.Web.UI.RadTreeViewContextMenu

    '''<summary>
    '''divindex control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divindex As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divSearchTab control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divSearchTab As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''tdcontentsfooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdcontentsfooter As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''tdpagewrapper control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdpagewrapper As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''tdpageheader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdpageheader As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''tdpageleft control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdpageleft As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''tdpage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdpage As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''divEditPageButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divEditPageButton As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divPublishPageButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divPublishPageButton As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''spanPublishPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanPublishPage As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divDeleteDraft control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divDeleteDraft As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divEditPageHeaderButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divEditPageHeaderButton As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''tblFixedTable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblFixedTable As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''divpage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divpage As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''diveditor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents diveditor As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''imgSavePage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgSavePage As Global.System.Web.UI.HtmlControls.HtmlImage

    '''<summary>
    '''spanQuickImageUpload control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanQuickImageUpload As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''editor1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents editor1 As Global.Telerik.Web.UI.RadEditor

    '''<summary>
    '''tdpageright control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdpageright As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''tdpagefooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdpagefooter As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''tdfooter control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdfooter As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''spanPasteScript control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanPasteScript As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''RadWindowManager control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RadWindowManager As Global.Telerik.Web.UI.RadWindowManager

    '''<summary>
    '''WindowSavePrompt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WindowSavePrompt As Global.Telerik.Web.UI.RadWindow
End Class
