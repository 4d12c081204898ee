Option Strict On
Option Explicit On


Partial Public Class keyprompt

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
    '''trActivateMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trActivateMessage As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''spanDaysRemaining control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanDaysRemaining As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''txtActivationKey control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtActivationKey As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''btnActivateNow control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnActivateNow As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''spanProductKeyMsg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanProductKeyMsg As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''trNamedUsersKey control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trNamedUsersKey As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''txtNamedUsersKey control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtNamedUsersKey As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''spanNamedUserskeyMsg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanNamedUserskeyMsg As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''trAuthorsKey control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trAuthorsKey As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''txtAuthorsKey control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtAuthorsKey As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''spanAuthorsKeyMsg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents spanAuthorsKeyMsg As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''trEditionList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trEditionList As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lstEvalEdition control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstEvalEdition As Global.System.Web.UI.HtmlControls.HtmlSelect

    '''<summary>
    '''btnEvaluate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnEvaluate As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''tdMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdMessage As Global.System.Web.UI.HtmlControls.HtmlTableCell
End Class
