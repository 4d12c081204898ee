Option Strict On
Option Explicit On


Partial Public Class Properties_DatasetSummary

    '''<summary>
    '''body control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents body As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''txtSelectedSummaryID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSelectedSummaryID As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''divDataSourceList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divDataSourceList As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''tr_AllowAdd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tr_AllowAdd As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''prop_chkAllowAdd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents prop_chkAllowAdd As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''tr_AllowDelete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tr_AllowDelete As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''prop_chkAllowDelete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents prop_chkAllowDelete As Global.System.Web.UI.HtmlControls.HtmlInputCheckBox

    '''<summary>
    '''tr_OpenPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tr_OpenPage As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''prop_lstOpenPage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents prop_lstOpenPage As Global.System.Web.UI.HtmlControls.HtmlSelect
End Class
