Option Strict On
Option Explicit On


Partial Public Class ProjectInfo

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''trAccountNameLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trAccountNameLabel As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''lstHostedAccount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lstHostedAccount As Global.System.Web.UI.HtmlControls.HtmlSelect

    '''<summary>
    '''chkWebConfigEnabled control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkWebConfigEnabled As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''chkLocked control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents chkLocked As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''btnChangeProjectInfo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnChangeProjectInfo As Global.System.Web.UI.WebControls.Button
End Class
