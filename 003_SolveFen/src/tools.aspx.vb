' Serves a tools menu whose rows and buttons are shown, hidden or greyed out according to session
' and application values for the project named in the query string. Page_Load first requires at
' least five session entries; with fewer, it hides the content and queues a client script that
' calls ReloadSessionandPage with a return URL to this page. It then requires a non-empty project
' name and a "_perm_tools" flag of TRUE. Next it greys out edition-restricted buttons through
' DisableImage and DisableLink, and hides each row whose per-project permission flag is not TRUE.
' The click handlers come in image-and-link pairs, and each pair redirects to a sibling tools
' page, passing the project name on.
Partial Public Class tools
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' ProjectName may be Nothing when the parameter is absent; every session key below is this
        ' name plus a suffix, so project "P1" reads "P1_perm_tools", "P1_perm_manageusers" and so
        ' on.
        Dim ProjectName As String = Request.QueryString("projectname")
        Dim TemplateName As String = Session(ProjectName & "_prop_TemplateName")

        ' With fewer than five items in the session, no permission is checked at all: the table is
        ' hidden and only the startup script runs.
        If Session.Contents.Count < 5 Then
            Dim strCodeBlock As String = "<SCRIPT type='text/javascript'>"
            ' Both values go inside double-quoted JavaScript literals, so both are
            ' JavaScript-string encoded. The URL value is first escaped with EscapeDataString,
            ' with Nothing treated as empty, so a name "a b" is sent as a%20b.
            strCodeBlock &= "ReloadSessionandPage(""" & System.Web.HttpUtility.JavaScriptStringEncode(ProjectName) & """, ""../_engine/tools.aspx?projectname=" & System.Web.HttpUtility.JavaScriptStringEncode(Uri.EscapeDataString(If(ProjectName, ""))) & """);"
            strCodeBlock &= "</Script>"
            ' The type and key pair identifies the script, so a second registration under
            ' GetType(String) and "ServerGenCode" in the same request is ignored.
            ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", strCodeBlock)
            tblwrapper.Style.Add("display", "none")
        Else

            ' A VB string comparison with "" treats Nothing as empty, so a missing projectname
            ' parameter also takes this branch.
            If ProjectName = "" Then
                Response.Write("You do not have permission to view this form.")
                tblwrapper.Style.Add("display", "none")
            Else
                ' A missing session value never equals "TRUE", so an absent flag denies access.
                ' UCase makes the test case-insensitive, so "true" also passes.
                If UCase(Session(ProjectName & "_perm_tools")) <> "TRUE" Then
                    Response.Write("You do not have permission to view this form.")
                    tblwrapper.Style.Add("display", "none")
                Else

                    ' The edition is matched ignoring case. Lite greys out five pairs:
                    ' translation, page templates, skins, security groups and styles. Standard
                    ' greys out only the first three, and any other edition value greys out none.
                    If UCase(Session("appedition")) = "LITE EDITION" Then
                        'disable these links and images
                        DisableImage(ImgTranslation)
                        DisableLink(linkTranslation)

                        DisableImage(imgPageTemplates)
                        DisableLink(LinkPageTemplates)

                        DisableImage(imgSkins)
                        DisableLink(linkSkins)

                        DisableImage(imgSecurityGroups)
                        DisableLink(LinkSecurityGroups)

                        DisableImage(imgStyles)
                        DisableLink(linkStyles)
                    ElseIf UCase(Session("appedition")) = "STANDARD EDITION" Then
                        'disable these links and images
                        DisableImage(ImgTranslation)
                        DisableLink(linkTranslation)

                        DisableImage(imgPageTemplates)
                        DisableLink(LinkPageTemplates)

                        DisableImage(imgSkins)
                        DisableLink(linkSkins)
                    End If

                    ' This is an application-wide value, not a per-session one, so the About row
                    ' is hidden the same way for every user.
                    If UCase(Application("AppName")) = "SOLVEFEN.COM" Then
                        trToolsAbout.Style.Add("display", "none")
                    End If

                    ' Each row check below is independent of the edition block above, so a row can
                    ' stay visible yet be greyed out. For example, a user with a TRUE manageskins
                    ' flag on the standard edition sees the skins row, but its buttons are
                    ' disabled. Nothing in this method touches the backup or more-tools rows.
                    If UCase(Session(ProjectName & "_perm_manageusers")) <> "TRUE" Then
                        trToolsUsers.Style.Add("display", "none")
                    End If


                    If UCase(Session(ProjectName & "_perm_managesecuritygroups")) <> "TRUE" Then
                        trToolsSecurityGroups.Style.Add("display", "none")
                    End If

                    If UCase(Session(ProjectName & "_perm_managevariables")) <> "TRUE" Then
                        trToolsVariables.Style.Add("display", "none")
                    End If

                    If UCase(Session(ProjectName & "_perm_managepagetemplates")) <> "TRUE" Then
                        trToolsPageTemplates.Style.Add("display", "none")
                    End If

                    If UCase(Session(ProjectName & "_perm_managetranslations")) <> "TRUE" Then
                        trToolsTranslation.Style.Add("display", "none")
                    End If

                    If UCase(Session(ProjectName & "_perm_manageproperties")) <> "TRUE" Then
                        trToolsProperties.Style.Add("display", "none")
                    End If

                    If UCase(Session(ProjectName & "_perm_manageskins")) <> "TRUE" Then
                        trToolsSkins.Style.Add("display", "none")
                    End If

                    If UCase(Session(ProjectName & "_perm_managestyles")) <> "TRUE" Then
                        trToolsStyles.Style.Add("display", "none")
                    End If

                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' The three opacity styles express the same 30% transparency in an older IE filter, an old
    ''' Mozilla-prefixed property and standard CSS. Setting Enabled to False renders the button
    ''' disabled. The tooltip appends the raw session edition text, giving for example "This
    ''' function is disabled for the Lite Edition".
    ''' </summary>
    Sub DisableImage(ByVal img As System.Web.UI.WebControls.ImageButton)
        img.Style.Add("filter", "progid:DXImageTransform.Microsoft.Alpha(opacity=30)")
        img.Style.Add("-moz-opacity", "0.30")
        img.Style.Add("opacity", ".3")
        img.Enabled = False
        img.ToolTip = "This function is disabled for the " & Session("appedition")
    End Sub
    ''' <summary>
    ''' This is the link counterpart of DisableImage: a grey text colour replaces the opacity
    ''' styles, with the same disabled state and tooltip.
    ''' </summary>
    Sub DisableLink(ByVal lnk As System.Web.UI.WebControls.LinkButton)
        lnk.Style.Add("color", "#8e8c8c")
        lnk.Enabled = False
        lnk.ToolTip = "This function is disabled for the " & Session("appedition")
    End Sub
    ''' <summary>
    ''' Each handler rereads projectname from the current request. If(...,"") turns a missing value
    ''' into an empty parameter, and EscapeDataString keeps a name such as "a&amp;b" as one
    ''' parameter (a%26b). A single-argument Redirect ends the current response.
    ''' </summary>
    Protected Sub imgbackup_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles imgbackup.Click
        Response.Redirect("tools_backup.aspx?projectname=" & Uri.EscapeDataString(If(Request.QueryString("projectname"), "")))
    End Sub
    ''' <summary>
    ''' The image and the link for security groups lead to the same page. Both are disabled only in
    ''' the lite edition, and the row is hidden without the managesecuritygroups flag.
    ''' </summary>
    Protected Sub imgSecurityGroups_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles imgSecurityGroups.Click
        Response.Redirect("tools_SecurityGrouplist.aspx?projectname=" & Uri.EscapeDataString(If(Request.QueryString("projectname"), "")))
    End Sub

    Protected Sub LinkSecurityGroups_Click(sender As Object, e As System.EventArgs) Handles LinkSecurityGroups.Click
        Response.Redirect("tools_SecurityGrouplist.aspx?projectname=" & Uri.EscapeDataString(If(Request.QueryString("projectname"), "")))
    End Sub

    ''' <summary>
    ''' Despite its name, this handler is wired to imgusers and pairs with LinkPermissions_Click on
    ''' LinkUsers. Both go to the users page, whose row depends on the manageusers flag.
    ''' </summary>
    Protected Sub imgPermissions_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles imgusers.Click
        Response.Redirect("tools_users.aspx?projectname=" & Uri.EscapeDataString(If(Request.QueryString("projectname"), "")))
    End Sub
    Protected Sub LinkPermissions_Click(sender As Object, e As System.EventArgs) Handles LinkUsers.Click
        Response.Redirect("tools_users.aspx?projectname=" & Uri.EscapeDataString(If(Request.QueryString("projectname"), "")))
    End Sub

    Protected Sub linkVariables_Click(sender As Object, e As System.EventArgs) Handles linkVariables.Click
        Response.Redirect("tools_variables.aspx?projectname=" & Uri.EscapeDataString(If(Request.QueryString("projectname"), "")))
    End Sub
    Protected Sub imgvariables_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles imgvariables.Click
        Response.Redirect("tools_variables.aspx?projectname=" & Uri.EscapeDataString(If(Request.QueryString("projectname"), "")))
    End Sub
    ''' <summary>
    ''' Skins and properties handlers are Private, unlike most others. The Handles clause wires them
    ''' regardless of access level.
    ''' </summary>
    Private Sub imgSkins_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles imgSkins.Click
        Response.Redirect("tools_skins.aspx?projectname=" & Uri.EscapeDataString(If(Request.QueryString("projectname"), "")))
    End Sub

    Private Sub linkSkins_Click(sender As Object, e As System.EventArgs) Handles linkSkins.Click
        Response.Redirect("tools_skins.aspx?projectname=" & Uri.EscapeDataString(If(Request.QueryString("projectname"), "")))
    End Sub

    Private Sub imgProperties_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles imgProperties.Click
        Response.Redirect("tools_Properties.aspx?projectname=" & Uri.EscapeDataString(If(Request.QueryString("projectname"), "")))
    End Sub

    Private Sub linkProperties_Click(sender As Object, e As System.EventArgs) Handles linkProperties.Click
        Response.Redirect("tools_Properties.aspx?projectname=" & Uri.EscapeDataString(If(Request.QueryString("projectname"), "")))
    End Sub
    Protected Sub linkStyles_Click(sender As Object, e As System.EventArgs) Handles linkStyles.Click
        Response.Redirect("tools_Styles.aspx?projectname=" & Uri.EscapeDataString(If(Request.QueryString("projectname"), "")))
    End Sub
    Protected Sub imgStyles_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles imgStyles.Click
        Response.Redirect("tools_Styles.aspx?projectname=" & Uri.EscapeDataString(If(Request.QueryString("projectname"), "")))
    End Sub
    ''' <summary>
    ''' Page templates are disabled in both the lite and standard editions and are also hidden
    ''' without the managepagetemplates flag.
    ''' </summary>
    Protected Sub LinkPageTemplates_Click(sender As Object, e As System.EventArgs) Handles LinkPageTemplates.Click
        Response.Redirect("tools_PageTemplates.aspx?projectname=" & Uri.EscapeDataString(If(Request.QueryString("projectname"), "")))
    End Sub
    Protected Sub imgPageTemplates_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles imgPageTemplates.Click
        Response.Redirect("tools_PageTemplates.aspx?projectname=" & Uri.EscapeDataString(If(Request.QueryString("projectname"), "")))
    End Sub
    Protected Sub LinkBackup_Click(sender As Object, e As System.EventArgs) Handles LinkBackup.Click
        Response.Redirect("tools_backup.aspx?projectname=" & Uri.EscapeDataString(If(Request.QueryString("projectname"), "")))
    End Sub
    ''' <summary>
    ''' Translations follow the same rule as page templates: disabled in lite and standard, and
    ''' hidden without managetranslations.
    ''' </summary>
    Protected Sub linkTranslation_Click(sender As Object, e As System.EventArgs) Handles linkTranslation.Click
        Response.Redirect("tools_translations.aspx?projectname=" & Uri.EscapeDataString(If(Request.QueryString("projectname"), "")))
    End Sub
    Protected Sub ImgTranslation_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles ImgTranslation.Click
        Response.Redirect("tools_translations.aspx?projectname=" & Uri.EscapeDataString(If(Request.QueryString("projectname"), "")))
    End Sub

    ''' <summary>
    ''' These handlers stay wired even when Page_Load hides the About row because of the application
    ''' name.
    ''' </summary>
    Private Sub ImgAbout_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles ImgAbout.Click
        Response.Redirect("tools_about.aspx?projectname=" & Uri.EscapeDataString(If(Request.QueryString("projectname"), "")))
    End Sub

    Private Sub linkAbout_Click(sender As Object, e As System.EventArgs) Handles linkAbout.Click
        Response.Redirect("tools_about.aspx?projectname=" & Uri.EscapeDataString(If(Request.QueryString("projectname"), "")))
    End Sub
    ''' <summary>
    ''' No edition or permission check in Page_Load affects this pair, so it behaves like the backup
    ''' pair.
    ''' </summary>
    Protected Sub LinkMoreTools_Click(sender As Object, e As System.EventArgs) Handles LinkMoreTools.Click
        Response.Redirect("tools_more.aspx?projectname=" & Uri.EscapeDataString(If(Request.QueryString("projectname"), "")))
    End Sub

    Protected Sub ImgMoreTools_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles ImgMoreTools.Click
        Response.Redirect("tools_more.aspx?projectname=" & Uri.EscapeDataString(If(Request.QueryString("projectname"), "")))
    End Sub
End Class
