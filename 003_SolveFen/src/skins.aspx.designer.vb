Option Strict On
Option Explicit On

Imports System.Web.UI.WebControls

Partial Public Class tools_skins

    '''<summary>
    '''Head1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead

    '''<summary>
    '''Form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''RadScriptManager control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RadScriptManager As Global.Telerik.Web.UI.RadScriptManager

    '''<summary>
    '''txtSelectedRowID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSelectedRowID As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''tblwrapper control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblwrapper As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''trheading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trheading As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''spanheading control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanheading As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''trMsg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trMsg As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''tdMsg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdMsg As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''trSkinCollection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trSkinCollection As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''tdSkinCollection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdSkinCollection As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''trSkinList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trSkinList As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''grid_skins control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents grid_skins As Global.Telerik.Web.UI.RadGrid

    '''<summary>
    '''btnShowCopyForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnShowCopyForm As Global.Telerik.Web.UI.RadButton

    '''<summary>
    '''btnEdit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnEdit As Global.Telerik.Web.UI.RadButton

    '''<summary>
    '''btnShowDeleteForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnShowDeleteForm As Global.Telerik.Web.UI.RadButton

    '''<summary>
    '''btnShowRenameForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnShowRenameForm As Global.Telerik.Web.UI.RadButton

    '''<summary>
    '''btnSkinPreview control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnSkinPreview As Global.Telerik.Web.UI.RadButton

    '''<summary>
    '''btnShowSkinList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnShowSkinList As Global.Telerik.Web.UI.RadButton

    '''<summary>
    '''btnCompileSkins control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnCompileSkins As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''spanSkinPreview control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanSkinPreview As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divtransparency control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divtransparency As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''tblCopyDialog control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblCopyDialog As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''txtCopySkinName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtCopySkinName As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''divCopyMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divCopyMessage As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''btnCopySkin1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnCopySkin1 As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''tblDeleteDialog control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblDeleteDialog As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''spanConfirmDelete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanConfirmDelete As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divDeleteSkinMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divDeleteSkinMessage As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''btnDeleteSkin control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnDeleteSkin As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''tblRenameDialog control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblRenameDialog As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''txtRenameSkinName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtRenameSkinName As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''divRenameMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divRenameMessage As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''btnRenameSkin1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnRenameSkin1 As Global.System.Web.UI.WebControls.Button
End Class
