Option Strict On
Option Explicit On

Partial Public Class publish

    '''<summary>
    '''Head1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''tblwrapper control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblwrapper As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''trPublishStatic control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trPublishStatic As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''btnPublishStatic control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnPublishStatic As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''txtPublishFolder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtPublishFolder As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lstHelpFormat control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstHelpFormat As Global.System.Web.UI.HtmlControls.HtmlSelect

    '''<summary>
    '''chkPublishSelected control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkPublishSelected As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''spanSelectedNode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanSelectedNode As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divStaticOptions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divStaticOptions As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''trPublishPDF control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trPublishPDF As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''btnPublishPDF control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnPublishPDF As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''txtPDFTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtPDFTitle As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''chkPublishSelected_PDF control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkPublishSelected_PDF As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''spanSelectedNode_PDF control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanSelectedNode_PDF As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''chkTopicOnNewPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkTopicOnNewPage As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''divPDFOptions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divPDFOptions As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''trPublishWord control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trPublishWord As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''btnPublishWord control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnPublishWord As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''chkPublishSelected_Word control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkPublishSelected_Word As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''span1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents span1 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''divWordOptions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divWordOptions As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''trStaticAnimation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trStaticAnimation As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''tdMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdMessage As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''trPDFAnimation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trPDFAnimation As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''divProgressMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divProgressMessage As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
