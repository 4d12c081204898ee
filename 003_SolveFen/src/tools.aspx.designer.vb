Option Strict On
Option Explicit On


Partial Public Class tools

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
    '''tdlinks control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tdlinks As Global.System.Web.UI.HtmlControls.HtmlTableCell

    '''<summary>
    '''trToolsBackup control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trToolsBackup As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''imgbackup control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgbackup As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''LinkBackup control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LinkBackup As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''trToolsUsers control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trToolsUsers As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''imgusers control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgusers As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''LinkUsers control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LinkUsers As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''trToolsVariables control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trToolsVariables As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''imgvariables control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgvariables As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''linkVariables control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents linkVariables As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''trToolsPageTemplates control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trToolsPageTemplates As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''imgPageTemplates control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgPageTemplates As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''LinkPageTemplates control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LinkPageTemplates As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''trToolsTranslation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trToolsTranslation As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''ImgTranslation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ImgTranslation As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''linkTranslation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents linkTranslation As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''trToolsMoreTools control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trToolsMoreTools As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''ImgMoreTools control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ImgMoreTools As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''LinkMoreTools control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LinkMoreTools As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''trToolsProperties control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trToolsProperties As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''imgProperties control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgProperties As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''linkProperties control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents linkProperties As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''trToolsSecurityGroups control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trToolsSecurityGroups As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''imgSecurityGroups control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgSecurityGroups As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''LinkSecurityGroups control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LinkSecurityGroups As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''trToolsSkins control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trToolsSkins As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''imgSkins control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgSkins As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''linkSkins control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents linkSkins As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''trToolsStyles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trToolsStyles As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''imgStyles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgStyles As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''linkStyles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents linkStyles As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''trToolsAbout control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents trToolsAbout As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''ImgAbout control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ImgAbout As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''linkAbout control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents linkAbout As Global.System.Web.UI.WebControls.LinkButton
End Class
