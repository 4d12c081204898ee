Imports System
Imports System.Configuration
Imports System.Linq
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebParts
Imports System.Web.UI.HtmlControls
Imports System.Xml
Imports System.Data.SqlServerCe
Imports System.IO
Imports HtmlAgilityPack
Imports Telerik.Web.UI


''' <summary>
''' Code-behind for a help project's main page. On a first load it syncs engine page files, then
''' opens the project database, signs the user in and picks a display format. It then fills the skin
''' regions, the contents tree, the optional rich text editor and the property windows. The methods
''' share state mostly through session keys prefixed with the project name, such as _username,
''' _format, _skin, _CurrentPageID and the _perm_ flags, so each method reads them again instead of
''' taking them as arguments.
''' </summary>
Public Class default_project
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on every request. File syncing happens only on the first GET. DisplayProject runs on
    ''' that first load and also on every postback while the format saved in session is FLAT.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The project path ends in a backslash, which joins such as "data\project.sdf" elsewhere
        ' in the class rely on; the project name is its last folder.
        Dim sProjectPath As String = ProjPath(Request)
        Dim sProjectName As String = ProjName(sProjectPath)

        If Not Page.IsPostBack Then
            'load new version contents and copy newer files from engine
            CopyNewerFiles()
            'no time setting for app domain restart when touching files
            FixAppDomainRestartWhenTouchingFiles()
        End If

        ' The session format is read here before DisplayProject stores it again, so on a postback
        ' it is the format from the previous render. FRAMES postbacks skip the rebuild and leave
        ' the controls as ASP.NET restored them.
        If UCase(Session(sProjectName & "_format")) = "FLAT" Or Not Page.IsPostBack Then DisplayProject()

    End Sub

    ''' <summary>
    ''' Load all elements of a project that are the same regardless of the page displayed (skin, contents, tree, editor properties)
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DisplayProject()

        ' Stays Nothing until the open below succeeds; it is closed before each redirect further
        ' down and again at the end.
        Dim cn As SqlCeConnection = Nothing
        Dim sProjectPath As String = ProjPath(Request)
        Dim sProjectName As String = ProjName(sProjectPath)
        Dim sLoadRichTexteditorScript As String = ""
        Dim sResizeScript As String = ""
        Dim sEnginePath As String = ""
        Dim sProjectsPath As String = ""
        Dim sVarArray(2, 1) As String
        Dim sErr As String

        ' "_engine" is the shared engine folder next to the projects, not a project, so a request
        ' that resolves to it is refused before any file or database work.
        If UCase(sProjectName) = "_ENGINE" Then
            Response.Write("Invalid Project")
            Exit Sub
        End If

        ' Strips the project folder and its trailing backslash: for "C:\site\projects\Manual\" and
        ' name "Manual", Len minus 6 minus 1 leaves "C:\site\projects\", and the engine path
        ' becomes "C:\site\projects\_engine\".
        sProjectsPath = Left(sProjectPath, Len(sProjectPath) - Len(sProjectName) - 1)
        sEnginePath = sProjectsPath & "_engine\"

        ' The marker file in the data folder shows the project is at the current format; without
        ' it the user is sent to the upgrade page, and Redirect ends the response there.
        If Not File.Exists(sProjectPath & "\data\solvefen6.txt") Then
            Response.Redirect("../_engine/UpgradeProject.aspx?projectname=" & sProjectName)
            Exit Sub
        End If

        ' Must run before LoadSession, because it copies a username, password and validated skin
        ' from the query string into the hidden login fields and the session that the login step
        ' reads.
        GetURLParms(sProjectName)

        'connect to the database
        Try
            ' The project database is a SQL Server Compact file in the project's data folder. This
            ' one connection is handed to the loaders below and closed at the end of this method.
            cn = New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
            cn.Open()
        Catch ex As Exception
            sErr = ex.Message
            ' A read-only folder is recognized only by matching the exception text, ignoring case.
            ' Any other open failure shows the raw message. Both branches stop rendering here.
            If InStr(sErr, "Access to the database file is not allowed", CompareMethod.Text) > 0 Then
                Response.Write("<br/><br/><div style=""width:700px; font-size:11pt;color:#555555; border:5px solid #444444; padding:20px""><img src=""../_engine/images/error2.png"" style=""float:left; padding:5px;""/><span style=""font-size:22pt"">Folder is Readonly</span><br/>" & sErr & "<br/><br/><a href=""http://www.productmanual.example/SolveFen%206/default.aspx?pageid=assigning_write_permissions"" target=""_top"">Click here</a> for instructions to assign write permissions.</div>")
            Else
                Response.Write("<br/><br/><div style=""width:700px; font-size:11pt;color:#555555; border:5px solid #444444; padding:20px""><img src=""../_engine/images/error2.png"" style=""float:left; padding:5px;""/><span style=""font-size:22pt"">Error</span><br/>" & sErr & "</div>")
            End If
            Exit Sub
        End Try

        'if session has a username from autologin variables and username in login textbox is not set, use login from other project
        If Session(sProjectName & "_autologin_username") <> "" And txtactiveusername.Value = "" Then
            txtactiveusername.Value = Session(sProjectName & "_autologin_username")
            txtactivepassword.Value = Session(sProjectName & "_autologin_password")
            Session(sProjectName & "_autologin_username") = ""
            Session(sProjectName & "_autologin_password") = ""
        End If

        'If not logged in and no username given, use the public user
        If Session(sProjectName & "_username") = "" And txtactiveusername.Value = "" Then txtactiveusername.Value = "public"

        'set session vars sytem run at appliction start
        LoadSession(Session, Application, sProjectsPath, sProjectName, Request, cn, txtactiveusername.Value, txtactivepassword.Value)

        'if language selected, record the selected username to fix translation turning querystring username to login name.
        txtactiveusername.Value = Session(sProjectName & "_username")
        ' After LoadSession the hidden fields are rewritten from the session, so a name taken from
        ' the query string or from autologin is replaced by the name LoadSession actually stored.
        txtactivepassword.Value = Session(sProjectName & "_password")

        ' An empty appedition shows only the key prompt. Otherwise only signed-in users other than
        ' public get a prompt window, and unset variable prompts take precedence over the import
        ' prompt.
        If Session("appedition") = "" Then
            DisplayKeyPrompt(sProjectName)
        ElseIf UCase(Session(sProjectName & "_username")) <> "PUBLIC" And Session(sProjectName & "_username") <> "" Then
            ' This modal can only be moved, not closed, so the user has to finish the variable
            ' prompts page before using the project.
            If DisplayVarPrompts(sProjectName, cn) = True Then 'if there is a var prompt that has not been set, display the prompt window
                Dim wnd As RadWindow
                wnd = New RadWindow
                wnd.NavigateUrl = "../_engine/VarPrompts.aspx?projectname=" & sProjectName
                wnd.Width = Unit.Pixel(500)
                wnd.Height = Unit.Pixel(700)
                wnd.VisibleOnPageLoad = True
                wnd.Behaviors = WindowBehaviors.Move
                wnd.Modal = True
                RadWindowManager.Windows.Add(wnd)
            ElseIf Not Directory.Exists(sProjectPath & "\import") = False Then
                Dim importDir As DirectoryInfo = New DirectoryInfo(sProjectPath & "\import")
                ' The import prompt appears only when the folder holds .htm or .html files or any
                ' subfolder. Unlike the variable prompt it can be closed.
                If importDir.GetFiles("*.htm").Length > 0 Or importDir.GetFiles("*.html").Length > 0 Or importDir.GetDirectories.Length > 0 Then
                    Dim wnd As RadWindow
                    wnd = New RadWindow
                    wnd.NavigateUrl = "../_engine/ImportPages.aspx?projectname=" & sProjectName & "&action=importprompt"
                    wnd.Width = Unit.Pixel(435)
                    wnd.Height = Unit.Pixel(190)
                    wnd.VisibleOnPageLoad = True
                    wnd.Behaviors = WindowBehaviors.Move Or WindowBehaviors.Close
                    wnd.Modal = True
                    RadWindowManager.Windows.Add(wnd)
                End If
            End If
        End If

        ' Read after GetURLParms and LoadSession, either of which may have stored the skin for
        ' this request.
        Dim sSkin As String = Session(sProjectName & "_skin")
        Dim sEditor As String = ""
        Dim sHelpFormat As String = ""

        'build help format variable depending on permissions
        sHelpFormat = ""

        ' Any of the four editing permissions forces FRAMES, so editors always get the framed
        ' layout. Only view-only users follow the project's HelpFormat property, which is
        ' uppercased so its case does not matter.
        If UCase(Session(sProjectName & "_perm_addpages")) = "TRUE" Or _
            UCase(Session(sProjectName & "_perm_deletepages")) = "TRUE" Or _
            UCase(Session(sProjectName & "_perm_editpageproperties")) = "TRUE" Or _
            UCase(Session(sProjectName & "_perm_editpages")) = "TRUE" Then

            sHelpFormat = "FRAMES"

        End If

        If sHelpFormat = "" Then sHelpFormat = UCase(Session(sProjectName & "_prop_HelpFormat"))
        ' The stored format is what Page_Load checks on the next postback and what LoadSkin and
        ' LoadContents branch on during this render.
        Session(sProjectName & "_format") = sHelpFormat

        Dim sPageMode As String = ""
        ' sPageMode starts empty, so the mode comes from the session and falls back to "live". It
        ' is written back so later requests keep the same mode.
        If sPageMode = "" Then sPageMode = Session(sProjectName & "_pagemode")
        If sPageMode = "" Then sPageMode = "live"
        Session(sProjectName & "_pagemode") = sPageMode

        If UCase(Session(sProjectName & "_format")) = "FRAMES" Then
            ' In the framed layout the page scrolls inside its iframe and window_resize sizes the
            ' panes, so the body's own scrollbar is turned off.
            body.Style("overflow") = "hidden"
        End If

        ' The page id is chosen in order from the pageid query value, then the page shown last in
        ' this session, then the project's start page.
        Dim sPageID As String = Request.QueryString("pageid")

        If sPageID = "" Then sPageID = Session(sProjectName & "_CurrentPageID")
        If sPageID = "" Then sPageID = Session(sProjectName & "_prop_startpageid")

        'use only page id, validate it and get page URL           
        sPageID = ValidatePageID(sProjectName, sProjectPath, sPageID, sSkin, Session, cn, sEditor)
        Session(sProjectName & "_CurrentPageID") = sPageID
        ' The URL is empty for ordinary pages. When it is set, LoadSkin loads that URL in the
        ' frame instead of page.aspx and the edit page button is hidden. The [project name] token
        ' is replaced without regard to case.
        Session(sProjectName & "_CurrentPageURL") = Replace(sEditor, "[project name]", sProjectName, 1, -1, CompareMethod.Text)

        If UCase(Session(sProjectName & "_format")) = "FRAMES" Then
            ' In frames, a request that carries only pageid is sent to bare default.aspx. The id
            ' was just stored in session, so the reload still opens that page. The connection is
            ' closed first because Redirect ends the request before the close at the end of this
            ' method.
            If Request.QueryString("pageid") <> "" And Request.QueryString.Count = 1 Then
                cn.Close()
                Response.Redirect("default.aspx")   'if pageid but no user or skin then root is too far, load default
            End If
        End If

        If UCase(Session(sProjectName & "_format")) = "FRAMES" Then
            If Request.QueryString("username") <> "" Then
                ' The query string username was already passed to LoadSession above, so reloading
                ' without it keeps the signed-in user.
                cn.Close()
                Response.Redirect("default.aspx")   'if username in querystring, redirect to default.aspx so it is only in the login page so when back button pressed the anonymous login page is loaded
            End If
        End If

        Dim bEditMode As Boolean = False

        ' Edit mode means add, delete or property permission, or page mode EDIT. Editing page text
        ' alone does not count here, and any edition other than Enterprise turns edit mode off
        ' again below.
        If UCase(Session(sProjectName & "_perm_addpages")) = "TRUE" Or _
        UCase(Session(sProjectName & "_perm_deletepages")) = "TRUE" Or _
        UCase(Session(sProjectName & "_perm_editpageproperties")) = "TRUE" Then

            bEditMode = True

        Else

            If UCase(sPageMode) = "EDIT" Then bEditMode = True

        End If

        If UCase(AppEdition(sProjectName, Session)) <> "ENTERPRISE EDITION" Then
            bEditMode = False
        End If

        ' The client Timer() is started on load only in edit mode. Frames add a window_resize call
        ' 100 ms after load and on every resize, so the two handlers can be combined in one onload
        ' string.
        If bEditMode = True Then sLoadRichTexteditorScript = "Timer();"

        If UCase(Session(sProjectName & "_format")) = "FRAMES" Then
            sLoadRichTexteditorScript = sLoadRichTexteditorScript & "setTimeout(""window_resize()"", 100);"
            sResizeScript = sResizeScript & "window_resize();"
        Else
            ' Clearing the visibility style lets the main table show at once in the flat layout;
            ' in frames this step is skipped.
            tblmain.Style("visibility") = ""
        End If

        If sLoadRichTexteditorScript <> "" Then body.Attributes("onload") = sLoadRichTexteditorScript
        If sResizeScript <> "" Then body.Attributes("onresize") = sResizeScript

        ' These drag handlers are attached on every render, whatever the user's permissions.
        body.Attributes("onMouseMove") = "startMoving(event);"
        body.Attributes("onMouseUp") = "stopMoving();"

        If UCase(Session(sProjectName & "_perm_editpages")) = "TRUE" Then

            'add edit page button functionality to title and contents heading if allowed
            divEditPageButton.Style("display") = ""
            divEditPageHeaderButton.Style("display") = ""

            ' A user who is not an author still sees the button, but clicking it only shows the
            ' alert. Pages with an external URL hide the button entirely.
            If UCase(Session(sProjectName & "_author")) = "FALSE" Then divEditPageButton.Attributes("onclick") = "alert('Cannot edit this page. This username is not defined as an Author. This can be changed in Tools > Users')"
            If Session(sProjectName & "_CurrentPageURL") <> "" Then divEditPageButton.Style("display") = "none"

        End If

        If UCase(Session(sProjectName & "_perm_editpages")) = "TRUE" Or _
            UCase(Session(sProjectName & "_perm_addpages")) = "TRUE" Then

            ' Users who may only add pages also get the editor. For them the edit buttons are
            ' hidden with visibility rather than display, so the layout keeps their space.
            LoadEditor() 'display rich text editor and make it work

            If UCase(Session(sProjectName & "_perm_editpages")) <> "TRUE" Then
                divEditPageButton.Style("visibility") = "hidden"
                divEditPageHeaderButton.Style("visibility") = "hidden"
            End If

        Else
            ' Without either permission the editor's markup is emptied so it is not sent to the
            ' browser.
            diveditor.InnerHtml = ""
        End If

        If UCase(AppEdition(sProjectName, Session)) = "ENTERPRISE EDITION" Then

            'pass querystring url parms set by the user and not included in iframe url as session variables
            For Each sParam As String In Request.QueryString.AllKeys
                ' Each query string parameter, including pageid and skin, is stored under
                ' _CustomVar_ plus its name. It is overwritten whenever a later request repeats it
                ' and kept otherwise.
                Session(sProjectName & "_CustomVar_" & sParam) = Request.QueryString.Item(sParam)
            Next

        End If

        ' The order matters. LoadEditor ran earlier because the admin toolbar built inside
        ' LoadSkin clears the editor's upload paths when hosted storage is over the limit.
        ' LoadContents runs before LoadPropertyWindows because that method reads the selected node
        ' from the tree LoadContents fills.
        LoadSkin(sSkin, cn) 'uses current page or url and session variables to load the appropriate skin htm file

        LoadContents(cn)

        If UCase(Session(sProjectName & "_perm_editpageproperties")) = "TRUE" Then LoadPropertyWindows(sProjectName, sEnginePath, sProjectsPath, cn)

        'add skin style links based on current skin
        If File.Exists(sProjectPath & "style_" & sSkin & ".css") = True Then
            ' Appended as the last header control, after the editor stylesheet and the other
            ' links, so the skin's rules come later and win ties in specificity.
            Header.Controls.AddAt(Header.Controls.Count, New LiteralControl("<link id=""linkskinstyles"" href=""style_" & sSkin & ".css"" rel=""stylesheet"" type=""text/css""/>"))
        End If

        ' Reached only when no redirect happened; the button handlers and SaveContents open their
        ' own connections.
        cn.Close()

    End Sub

    ''' <summary>
    ''' Load html for rich text editor, set properties and make it work.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub LoadEditor()

        Dim sProjectPath As String = ProjPath(Request)
        Dim sProjectName As String = ProjName(sProjectPath)
        Dim sAllow_Server_script As String
        Dim sUploadDir(0) As String
        Dim sDocExt As String
        Dim sEditorTheme As String
        Dim sSingleMediaFilter(0) As String

        ' Only the design and HTML views are offered, and the user cannot resize the editor.
        editor1.EditModes = EditModes.Design Or EditModes.Html
        editor1.EnableResize = False

        ' Added to the host page header, not to the editor document; the editor document links it
        ' separately in getInitialContent.
        Header.Controls.AddAt(Header.Controls.Count, New LiteralControl("<link href=""../_engine/EditorStyles.css"" type=""text/css"" rel=""stylesheet""/>"))

        ' Only LIGHT selects the default theme and a white background. Any other value, including
        ' an unset property, falls to the Black case.
        Select Case UCase(Session(sProjectName & "_prop_EditorTheme"))
            Case "LIGHT"
                sEditorTheme = "Default"
                diveditor.Style("background-color") = "white"
            Case Else
                sEditorTheme = "Black"
        End Select

        ' The editor starts with an empty document shell that links the same stylesheets as
        ' published pages, so styled content looks as it will on the page. The shell holds no page
        ' text.
        editor1.Content = getInitialContent(sProjectName)

        'turn on script tabs in rich text editor if required
        If UCase(Session(sProjectName & "_prop_AllowScripts")) = "TRUE" Then editor1.AllowScripts = True

        ' Finds the URL path between the application root and the project folder. Example:
        ' "/app/My%20Proj/default.aspx" in application "/app" becomes "/My%20Proj/default.aspx",
        ' and then "/".
        Dim sAppPath As String = Request.Url.AbsolutePath

        ' Root applications are left alone. Spaces in the application path are encoded as %20 so
        ' its length matches the encoded AbsolutePath.
        If Request.ApplicationPath <> "/" Then sAppPath = Mid(sAppPath, Len(Request.ApplicationPath.Replace(" ", "%20")) + 1)

        ' The project name is encoded the same way so it matches the URL. The replacement ignores
        ' case.
        sAppPath = Replace(sAppPath, sProjectName.Replace(" ", "%20") & "/default.aspx", "", 1, -1, CompareMethod.Text)

        ' Uses the unencoded project name. With the example above this gives "~/My Proj/docs".
        sUploadDir(0) = "~" & sAppPath & sProjectName & "/docs"

        Dim sSubFolder As String = "images"
        Dim sImageThumbnails(0) As String
        sImageThumbnails(0) = "~" & sAppPath & sProjectName & "/" & sSubFolder

        ' Images use their own folder for upload, view and delete. Flash, media and documents all
        ' share the docs folder.
        editor1.ImageManager.UploadPaths = sImageThumbnails
        editor1.ImageManager.ViewPaths = sImageThumbnails
        editor1.ImageManager.DeletePaths = sImageThumbnails

        editor1.ImageManager.EnableImageEditor = True
        editor1.FlashManager.UploadPaths = sUploadDir
        editor1.FlashManager.ViewPaths = sUploadDir
        editor1.FlashManager.DeletePaths = sUploadDir
        editor1.MediaManager.UploadPaths = sUploadDir
        editor1.MediaManager.ViewPaths = sUploadDir
        editor1.MediaManager.DeletePaths = sUploadDir
        editor1.DocumentManager.UploadPaths = sUploadDir
        editor1.DocumentManager.ViewPaths = sUploadDir
        editor1.DocumentManager.DeletePaths = sUploadDir

        'set document manager allowed file extensions
        sDocExt = Session(sProjectName & "_prop_DocumentExtensions")
        ' The document manager is limited only when the property is set and is not [AUTO];
        ' otherwise the editor keeps its own search patterns.
        If sDocExt <> "" And UCase(sDocExt) <> "[AUTO]" Then editor1.DocumentManager.SearchPatterns = getDocExtArray(sDocExt)

        ' The quick upload page loads in a small iframe inside the toolbar span, with the project
        ' name passed so it can find the project folder.
        spanQuickImageUpload.InnerHtml = "<iframe id=""frmQuickImageUpload"" name=""frmQuickImageUpload"" style=""width:35px;height:33px;overflow:hidden;"" src=""../_engine/QuickImageUpload.aspx?projectname=" & sProjectName & """ frameborder=""0"" scrolling=""no"" allowtransparency=""true""></iframe>"

        'get style names from skin page styles and website styles and display it

        BuildStyleList()

        'customize the editor
        If UCase(AppEdition(sProjectName, Session)) <> "ENTERPRISE EDITION" Then
            ' Tools are turned off by their editor tool names. Lite is also not Enterprise, so a
            ' Lite edition loses these four tools and the two below.
            editor1.FindTool("XhtmlValidator").Enabled = False
            editor1.FindTool("FormatCodeBlock").Enabled = False
            editor1.FindTool("TrackChangesDialog").Enabled = False
            editor1.FindTool("StyleBuilder").Enabled = False
        End If

        If UCase(AppEdition(sProjectName, Session)) = "LITE EDITION" Then
            editor1.FindTool("ImageMapDialog").Enabled = False
            editor1.FindTool("AjaxSpellCheck").Enabled = False
        End If

        ' In draft mode the save button saves a draft. A locked demo project replaces the handler
        ' with an alert, and this runs last, so it overrides draft mode.
        If UCase(Session(sProjectName & "_prop_DraftMode")) = "ON" Then imgSavePage.Attributes("onclick") = "Save('draft')"
        ' Without publish permission the publish button is only dimmed to 30% opacity here.
        If UCase(Session(sProjectName & "_perm_publishpages")) <> "TRUE" Then divPublishPageButton.Style("opacity") = ".3"
        If UCase(Session(sProjectName & "_locked")) = "TRUE" Then
            imgSavePage.Attributes("onclick") = "alert('This demo project cannot be modified.');"
        End If


    End Sub

    ''' <summary>
    ''' Get array of invidual document extensions from semi-colon delimited list and return array of individual extensions
    ''' </summary>
    ''' <param name="sDocExtensions"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getDocExtArray(ByVal sDocExtensions As String)
        ' Splits on commas, not semicolons. Example: "*.pdf, *.doc" becomes ",*.pdf, *.doc". The
        ' first item found is "*.pdf", between commas at 1 and 7; the second is " *.doc", which
        ' runs from 8 to the end.
        Dim iLoop As Integer = 0
        Dim iStartPos As Integer
        Dim iEndPos As Integer
        Dim sTemp As String
        Dim sDocExt(0) As String
        ' The leading comma makes the first item look like the others, so every item lies between
        ' a comma and the next comma or the end of the string.
        sDocExtensions = "," & sDocExtensions
        iStartPos = InStr(sDocExtensions, ",")
        Do While iStartPos <> 0
            iEndPos = InStr(iStartPos + 1, sDocExtensions, ",")
            ' With no further comma, the last item runs to the end of the string.
            If iEndPos = 0 Then iEndPos = Len(sDocExtensions) + 1
            sTemp = Mid(sDocExtensions, iStartPos + 1, iEndPos - iStartPos - 1)
            ' Empty or blank entries, such as those made by ",," or a trailing comma, are skipped.
            ' Kept items are not trimmed, so " *.doc" keeps its leading space.
            If Trim(sTemp) <> "" Then
                ' The array grows by one slot per kept item. If nothing is kept, the one unset
                ' slot remains, so the result holds a single Nothing.
                ReDim Preserve sDocExt(iLoop)
                sDocExt(iLoop) = sTemp
                iLoop = iLoop + 1
            End If
            iStartPos = InStr(iStartPos + 1, sDocExtensions, ",")
        Loop
        getDocExtArray = sDocExt
    End Function

    ''' <summary>
    ''' Load all style options from page and website style tables into style list in rich text editor so it can be used for paragraphs, text, tables and cells.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub BuildStyleList()

        Dim iPos As Integer
        Dim sStyleDesc As String
        Dim sStyleName As String
        Dim sCode As String

        Dim sProjectPath As String = ProjPath(Request)
        Dim sProjectName As String = ProjName(sProjectPath)
        Dim sProjectsPath As String = Left(sProjectPath, Len(sProjectPath) - Len(sProjectName) - 1)
        Dim sEnginePath As String = sProjectsPath & "_engine\"

        Dim sSkin As String = Session(sProjectName & "_skin")

        ' A blank first entry gives the editor a way to choose no class.
        editor1.CssClasses.Add("", "")

        ' pagestyles.css must exist in the project folder, and appstyles.css in the engine folder,
        ' because StreamReader throws when a file is missing. The skin stylesheet below is
        ' optional.
        Dim sr As StreamReader = New StreamReader(sProjectPath & "pagestyles.css")
        Do
            sCode = sr.ReadLine()
            If Not sCode Is Nothing Then
                iPos = InStr(sCode, "/*StyleList*/", CompareMethod.Text)
                If Left(sCode, 1) = "." And iPos > 0 Then
                    sStyleName = Trim(Left(sCode, iPos - 1))
                    sStyleDesc = Trim(Mid(sCode, 2, iPos - 2))
                    iPos = InStr(sStyleDesc, ":")
                    ' Cutting at the first colon drops a pseudo-class, so the menu label is just
                    ' the class name.
                    If iPos > 0 Then sStyleDesc = Left(sStyleDesc, iPos - 1)
                    editor1.CssClasses.Add(sStyleDesc, sStyleName)
                End If
            End If
        Loop Until sCode Is Nothing
        sr.Close()

        ' The engine stylesheet is parsed the same way. Entries are not deduplicated, so a class
        ' marked in two files appears twice.
        sr = New StreamReader(sEnginePath & "appstyles.css")
        Do
            sCode = sr.ReadLine()
            If Not sCode Is Nothing Then
                iPos = InStr(sCode, "/*StyleList*/", CompareMethod.Text)
                If Left(sCode, 1) = "." And iPos > 0 Then
                    sStyleName = Trim(Left(sCode, iPos - 1))
                    sStyleDesc = Trim(Mid(sCode, 2, iPos - 2))
                    iPos = InStr(sStyleDesc, ":")
                    If iPos > 0 Then sStyleDesc = Left(sStyleDesc, iPos - 1)
                    editor1.CssClasses.Add(sStyleDesc, sStyleName)
                End If
            End If
        Loop Until sCode Is Nothing
        sr.Close()

        ' Read only when a stylesheet for the current skin exists in the project folder.
        If File.Exists(sProjectPath & "style_" & sSkin & ".css") = True Then
            sr = New StreamReader(sProjectPath & "style_" & sSkin & ".css")
            Do
                sCode = sr.ReadLine()
                If Not sCode Is Nothing Then
                    iPos = InStr(sCode, "/*StyleList*/", CompareMethod.Text)
                    If Left(sCode, 1) = "." And iPos > 0 Then
                        sStyleName = Trim(Left(sCode, iPos - 1))
                        sStyleDesc = Trim(Mid(sCode, 2, iPos - 2))
                        iPos = InStr(sStyleDesc, ":")
                        If iPos > 0 Then sStyleDesc = Left(sStyleDesc, iPos - 1)
                        editor1.CssClasses.Add(sStyleDesc, sStyleName)
                    End If
                End If
            Loop Until sCode Is Nothing
            sr.Close()
        End If

    End Sub

    ''' <summary>
    ''' Create the initial HTML vode that is displayd in the rich text editor
    ''' </summary>
    ''' <param name="sProjectName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getInitialContent(sProjectName As String)

        Dim sText As String = ""
        Dim sSkin As String = Session(sProjectName & "_skin")

        ' Every link is relative, so each one resolves against the editor document's base. The
        ' skin stylesheet is linked even when no such file exists.
        sText = sText & "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">"
        sText = sText & "<html>"
        sText = sText & "<head>"
        sText = sText & "<link href=""../_engine/appstyles.css"" type=""text/css"" rel=""stylesheet""/>"
        sText = sText & "<link href=""pagestyles.css"" type=""text/css"" rel=""stylesheet""/>"
        sText = sText & "<link href=""../_engine/EditorStyles.css"" type=""text/css"" rel=""stylesheet""/>"
        sText = sText & "<link href=""style_" & sSkin & ".css"" type=""text/css"" rel=""stylesheet""/>"
        sText = sText & "</head>"
        sText = sText & "<body class=""page_body""></body>"
        sText = sText & "</html>"

        Return sText

    End Function

    ''' <summary>
    ''' Get contents xml from _contents table, get embedded projects and populate tree, set readonly contents for public user.
    ''' </summary>
    ''' <param name="cn"></param>
    ''' <remarks></remarks>
    Public Sub LoadContents(ByRef cn As SqlCeConnection)

        Dim sEmbeddedProjects As String()
        ReDim sEmbeddedProjects(0)

        Dim sVarArray(2, 1) As String
        Dim sProjectPath As String = ProjPath(Request)
        Dim sProjectName As String = ProjName(sProjectPath)
        Dim sProjectsPath As String = Left(sProjectPath, Len(sProjectPath) - Len(sProjectName) - 1)
        Dim sSkin As String = Session(sProjectName & "_skin")
        ' The contents XML is the tree definition stored in the database, with one Node element
        ' per page or folder.
        Dim sContentsXML As String = GetContentsXML(cn)
        Dim bEditContents As Boolean = False
        Dim bEditProperties As Boolean = False

        ' Looks for the Admin node with its attributes in this exact order. If it is missing, the
        ' project's contents are upgraded from the template project folder and the XML is read
        ' again.
        If InStr(sContentsXML, "<Node Text=""Admin"" Value=""=admin=""", CompareMethod.Text) = 0 Then
            'if no admin node, run contents upgrade process to ensure it is added
            UpgradeContents(sProjectsPath & "template_help system\", sProjectPath, cn)
            sContentsXML = GetContentsXML(cn)
        End If

        ' The same permissions that force FRAMES in DisplayProject.
        If UCase(Session(sProjectName & "_perm_addpages")) = "TRUE" Or _
            UCase(Session(sProjectName & "_perm_deletepages")) = "TRUE" Or _
            UCase(Session(sProjectName & "_perm_editpageproperties")) = "TRUE" Then bEditContents = True

        If UCase(Session(sProjectName & "_perm_editpageproperties")) = "TRUE" Then bEditProperties = True

        ' Only viewers get the merged embedded projects, the removal of nodes hidden for this
        ' skin, and variable values. Editors see the stored tree and keep an empty variable array,
        ' so their page names keep their [variable] tokens.
        If bEditContents = False Then
            'get embedded project contents and insert into contents xml
            sContentsXML = getEmbeddedProjects(sProjectPath, sProjectName, sContentsXML, sEmbeddedProjects, Session, False)

            sContentsXML = GetXML_noHidden(sContentsXML, sSkin)
            sVarArray = GetVariableValues(sContentsXML, sProjectPath, sSkin, Session, Application, True, True, "dynamic", False, cn, Request, "")
        End If

        ' In the flat format a page link is rewritten from page.aspx to default.aspx, so clicking
        ' a node reloads the whole page instead of only the frame.
        If UCase(Session(sProjectName & "_format")) = "FLAT" Then sContentsXML = Replace(sContentsXML, "','page.aspx?pageid=", "','default.aspx?pageid=", 1, -1, CompareMethod.Text)

        'get selected page from querystring and show in tree if not selected
        If Page.IsPostBack = True And Session(sProjectName & "_CurrentPageID") = "" Then Session(sProjectName & "_CurrentPageID") = RadTreeView1.SelectedNode.Value

        ' Everything below works on the nodes loaded here, so names, handlers, classes and icons
        ' are applied again each time this method runs.
        RadTreeView1.LoadXml(sContentsXML)

        ' Node texts are overwritten from the _HelpPages table, so that table, not the XML,
        ' supplies the page names shown.
        GetContentsPageNames(sVarArray, cn, sProjectName)

        ' Users with property permission get inline rename, drag and drop and the context menu,
        ' each wired to a client handler. Everyone else has those turned off and the first context
        ' menu hidden. Both branches keep onNodeClicking.
        If bEditProperties = True Then

            'allow drag and drop functionality
            RadTreeView1.AllowNodeEditing = True
            RadTreeView1.EnableDragAndDrop = True
            RadTreeView1.EnableDragAndDropBetweenNodes = True
            RadTreeView1.OnClientNodeDropping = "onNodeDropping"
            RadTreeView1.OnClientNodeEditing = "OnNodeEditing"
            RadTreeView1.OnClientContextMenuItemClicking = "contextMenuItemClicking"
            RadTreeView1.OnClientNodeClicking = "onNodeClicking"

        Else

            RadTreeView1.AllowNodeEditing = False
            RadTreeView1.OnClientNodeClicking = ""
            RadTreeView1.EnableDragAndDrop = False
            RadTreeView1.EnableDragAndDropBetweenNodes = False
            RadTreeView1.OnClientNodeDropping = ""
            RadTreeView1.OnClientNodeEditing = ""
            RadTreeView1.OnClientContextMenuItemClicking = ""
            RadTreeView1.OnClientNodeClicking = "onNodeClicking"
            RadTreeView1.ContextMenus(0).Visible = False

        End If

        'if user does not have permission to view a page grey out unavailable pages and folders and make them non clickable
        If bEditContents = True Then
            ' This runs after GetContentsPageNames, so for viewers it also clears the status
            ' classes that method set. For editors status classes stay, and a node with a status
            ' class is greyed only through a greyed parent.
            GrayHiddenNodes(RadTreeView1.Nodes, False, sSkin)
        Else
            RemoveNodeCSS(RadTreeView1.Nodes)
        End If

        RadTreeView1.Skin = "Metro"
        RadTreeView1.ShowLineImages = False

        ' Collapsed only on the first load, so postbacks keep the nodes the user opened.
        If Not (Page.IsPostBack) Then RadTreeView1.CollapseAllNodes()

        Dim node As RadTreeNode
        Dim bclosedfolder As Boolean = False
        Dim bopenfolder As Boolean = False
        Dim bpage As Boolean = False

        ' Icons in the skin's images_<skin> folder are used when present; otherwise the engine's
        ' default icons are used. Each file is checked once, before the loop.
        If File.Exists(sProjectPath & "images_" & sSkin & "\tree_page.png") = True Then bpage = True
        If File.Exists(sProjectPath & "images_" & sSkin & "\tree_openfolder.png") = True Then bopenfolder = True
        If File.Exists(sProjectPath & "images_" & sSkin & "\tree_closedfolder.png") = True Then bclosedfolder = True

        For Each node In RadTreeView1.GetAllNodes
            ' Only nodes with no icon, or with a generic folder. or file. icon, get new icons, so
            ' custom icons stay. Nodes with children get folder icons; leaves get the page icon.
            If node.ImageUrl = "" Or InStr(node.ImageUrl, "/folder.", CompareMethod.Binary) > 0 Or InStr(node.ImageUrl, "/file.", CompareMethod.Binary) > 0 Then
                If node.Nodes.Count > 0 Then
                    If bopenfolder = True Then
                        node.ExpandedImageUrl = "images_" & sSkin & "/tree_openfolder.png"
                    Else
                        node.ExpandedImageUrl = "../_engine/images/tree_openfolder.png"
                    End If
                    If bclosedfolder = True Then
                        node.ImageUrl = "images_" & sSkin & "/tree_closedfolder.png"
                    Else
                        node.ImageUrl = "../_engine/images/tree_closedfolder.png"
                    End If
                Else
                    If bpage = True Then
                        node.ImageUrl = "images_" & sSkin & "/tree_page.png"
                    Else
                        node.ImageUrl = "../_engine/images/tree_page.png"
                    End If
                End If
            End If
            ' The Admin node gets the admin icon for both states, overriding the choice above.
            If UCase(node.Value) = "=ADMIN=" Then
                'display admin icon
                node.ExpandedImageUrl = "../_engine/images/pageicon_admin.png"
                node.ImageUrl = "../_engine/images/pageicon_admin.png"
            End If
        Next

        'expand and select the tree to the current page
        If Session(sProjectName & "_CurrentPageID") <> "" Then
            Dim treenode As Object
            treenode = RadTreeView1.FindNodeByValue(Session(sProjectName & "_CurrentPageID"))
            If Not treenode Is Nothing Then
                If UCase(Request.QueryString("expand")) = "TRUE" Then treenode.Expanded = True
                treenode.selected = True 'needs to be selected to expand parent nodes
                treenode.ExpandParentNodes()
            End If

        End If

        ' Records when this session last loaded the contents. The application timestamp is set
        ' once here if missing and again by SaveContents on each save, so the two can be compared.
        Session(sProjectName & "_MyContentsLoaded") = Now

        If Not IsDate(Application(sProjectName & "_MasterContentsUpdated")) Then Application(sProjectName & "_MasterContentsUpdated") = Now

        ' In a locked demo project, saving the contents, publishing a page and deleting a draft
        ' show an alert instead of acting.
        If UCase(Session(sProjectName & "_locked")) = "TRUE" Then

            divSaveContents.Attributes("onclick") = "alert('This demo project cannot be modified.');"
            spanPublishPage.Attributes("onclick") = "alert('This demo project cannot be modified.');"
            divDeleteDraft.Attributes("onclick") = "alert('This demo project cannot be modified.');"

        End If


    End Sub

    ''' <summary>
    ''' Turn off contents for folders and pages that are not allowed to be viewed based on permissions and skin.
    ''' </summary>
    ''' <param name="nodes"></param>
    ''' <param name="bParentGrayedFlag"></param>
    ''' <remarks></remarks>
    Public Sub GrayHiddenNodes(ByRef nodes As RadTreeNodeCollection, ByVal bParentGrayedFlag As Boolean, ByVal sSkin As String)

        ' bGrayedFlag carries the grey to the children of the current node and is reset after each
        ' node, so siblings do not inherit it.
        Dim bGrayedFlag As Boolean
        Dim iLoop As Integer
        Dim sSkins As String

        For iLoop = 0 To nodes.Count - 1

            ' A greyed parent forces GrayedTreeNode on every descendant, overwriting any status
            ' class.
            If bParentGrayedFlag = True Then
                nodes(iLoop).CssClass = "GrayedTreeNode"
                bGrayedFlag = True
            End If

            sSkins = nodes(iLoop).Attributes("HiddenSkins")

            ' HiddenSkins is tested as a substring, ignoring case; for example, skin "PDF" matches
            ' "blue;pdf". A missing attribute gives 0. Nodes that already have a class are not
            ' greyed by this test.
            If InStr(sSkins, sSkin, CompareMethod.Text) > 0 And nodes(iLoop).CssClass = "" Then
                nodes(iLoop).CssClass = "GrayedTreeNode"
                bGrayedFlag = True
            End If

            ' Recurses depth first, passing whether this node ended up greyed.
            If nodes(iLoop).Nodes.Count > 0 Then GrayHiddenNodes(nodes(iLoop).Nodes, bGrayedFlag, sSkin)
            bGrayedFlag = False

        Next

    End Sub

    ''' <summary>
    ''' Turn off grayedtreenode css for all nodes. They appear grayed when readonly user interacts with contents tree.
    ''' </summary>
    ''' <param name="nodes"></param>
    ''' <remarks></remarks>
    Public Sub RemoveNodeCSS(ByRef nodes As RadTreeNodeCollection)

        Dim iLoop As Integer

        ' Clears the class on every node at every depth, including status and grey classes.
        For iLoop = 0 To nodes.Count - 1
            nodes(iLoop).CssClass = ""
            If nodes(iLoop).Nodes.Count > 0 Then RemoveNodeCSS(nodes(iLoop).Nodes)
        Next

    End Sub

    ''' <summary>
    ''' Load window for adding and editing page properties.
    ''' </summary>
    ''' <param name="sProjectName"></param>
    ''' <param name="sEnginePath"></param>
    ''' <param name="sProjectsPath"></param>
    ''' <param name="cn"></param>
    ''' <remarks></remarks>
    Public Sub LoadPropertyWindows(ByVal sProjectName As String, ByVal sEnginePath As String, ByVal sProjectsPath As String, ByRef cn As SqlCeConnection)

        Dim sr As StreamReader
        Dim sContent, sPageType, sBarColor, sStatus, sSkinList, sValueCode, sPageIcons, sLargeIcons As String
        Dim sPageID As String

        ' Reads the engine's template and fills its bracketed placeholders one by one before
        ' showing it.
        sr = New StreamReader(sEnginePath & "system_PageProperties.htm")
        sContent = sr.ReadToEnd()
        sr.Close()

        ' Only editions other than Lite and Standard get the skin list. The Replace in this branch
        ' uses the default binary compare, so [skinsvisible] must match case exactly there, while
        ' the later replacements ignore case.
        If UCase(Session("appedition")) <> "LITE EDITION" And UCase(Session("appedition")) <> "STANDARD EDITION" Then
            sSkinList = BuildPropertiesSkinList(sProjectName, sEnginePath, sProjectsPath)
            sContent = Replace(sContent, "[skinsvisible]", sSkinList)
        Else
            sContent = Replace(sContent, "[skinsvisible]", "= This feature is not available in the Lite or Standard editions =", 1, -1, CompareMethod.Text)
        End If

        Dim sClientURLAddress As String = Request.Url.AbsoluteUri
        sClientURLAddress = sClientURLAddress.Substring(0, sClientURLAddress.LastIndexOf("/"))
        sClientURLAddress = sClientURLAddress.Substring(0, sClientURLAddress.LastIndexOf("/"))

        ' The code is HTML-escaped so the template shows it as text that can be copied. The same
        ' HelpURL script is also added live to this page's header.
        sValueCode = "&lt;script type=""text/javascript"" src=""" & sClientURLAddress & "/_engine/HelpWindow.js""&gt;&lt;/script&gt;"
        sValueCode = sValueCode & "&lt;script&gt;var HelpURL=""" & sClientURLAddress & "/" & sProjectName & """&lt;/script&gt;"
        sContent = Replace(sContent, "[lightbox header code]", sValueCode, 1, -1, CompareMethod.Text)
        Header.Controls.AddAt(Header.Controls.Count, New LiteralControl("<script>var HelpURL=""" & sClientURLAddress & "/" & sProjectName & """</script>"))

        sPageID = RadTreeView1.SelectedValue

        'load page type select options
        sPageType = PopulatePropertiesTypeList(sProjectName, sProjectsPath, Session, cn)
        sContent = Replace(sContent, "[Properties_PageType]", sPageType, 1, -1, CompareMethod.Text)

        'load page status select options
        sStatus = PopulatePropertiesStatusList(sProjectName, sProjectsPath)
        sContent = Replace(sContent, "[Properties_PageStatus]", sStatus, 1, -1, CompareMethod.Text)

        'load icon images
        sPageIcons = BuildPageIconList(sProjectName, sProjectsPath)
        sContent = Replace(sContent, "[Properties_PageIcons]", sPageIcons, 1, -1, CompareMethod.Text)
        sLargeIcons = BuildLargeIconList(sProjectName, sProjectsPath)
        sContent = Replace(sContent, "[Properties_LargeIcons]", sLargeIcons, 1, -1, CompareMethod.Text)

        ' The finished template is injected as markup into the properties div.
        divproperties.InnerHtml = sContent

    End Sub

    ''' <summary>
    ''' Get the page names from the _pages table and replace variables with the current value found in the varible table. 
    ''' Used to update the page names in the table of contents so they have the current value.
    ''' </summary>
    ''' <param name="sVarArray"></param>
    ''' <param name="cn"></param>
    ''' <remarks></remarks>
    Public Sub GetContentsPageNames(ByVal sVarArray(,) As String, ByRef cn As SqlCeConnection, ByVal sProjectName As String)

        Dim cm As SqlCeCommand
        Dim dr As SqlCeDataReader
        Dim sQ, sPageID, sPageName, sStatus, sVarCode, sVarName, sVarValue, sKeywords, sType, sExternalUrl As String
        Dim x As Integer

        ' Reads every page row once. Tree nodes are looked up by the lowercased id, so node values
        ' must be lowercase; RenamePageIDs lowercases them when the contents are saved.
        sQ = "Select * from [_HelpPages]"
        cm = New SqlCeCommand(sQ, cn)
        dr = cm.ExecuteReader()

        Do While dr.Read = True

            sPageID = "" & dr("ID")
            sPageID = LCase(sPageID)
            sPageName = "" & dr("PageName")

            ' Substitution happens only when the name has a "[" and the permission is exactly
            ' FALSE; an unset permission skips it. Row 1 of the variable array holds names and row
            ' 2 holds values, with entries from column 1. Values are HTML-encoded, so "[product]"
            ' with the value "A&B" becomes "A&amp;B".
            If (InStr(sPageName, "[", CompareMethod.Binary) > 0 And UCase(Session(sProjectName & "_perm_editpageproperties")) = "FALSE") Then

                For x = 1 To UBound(sVarArray, 2)
                    If sVarArray(1, x) <> "" Then
                        sVarName = sVarArray(1, x)
                        sVarValue = sVarArray(2, x)
                        sVarValue = Server.HtmlEncode(sVarValue)
                        sPageName = Replace(sPageName, "[" & sVarName & "]", sVarValue, 1, -1, CompareMethod.Text)
                    End If
                Next
            End If

            ' For viewers of a flat project the name becomes a link to the node's external URL or
            ' to default.aspx?pageid=. This checks the HelpFormat property itself, not the format
            ' chosen in DisplayProject.
            If UCase(Session(sProjectName & "_prop_HelpFormat")) = "FLAT" And UCase(Session(sProjectName & "_perm_editpages")) <> "TRUE" Then
                If Not IsNothing(RadTreeView1.FindNodeByValue(sPageID)) Then sExternalUrl = RadTreeView1.FindNodeByValue(sPageID).Attributes("externalURL") & ""
                If sExternalUrl <> "" Then
                    sPageName = "<a style=""text-decoration:none;color:inherit"" href=""" & sExternalUrl & """>" & sPageName & "</a>"
                Else
                    sPageName = "<a style=""text-decoration:none;color:inherit"" href=""default.aspx?pageid=" & sPageID & """>" & sPageName & "</a>"
                End If
            End If

            ' Names that carry conditional markers are passed through InsertConditionalContent for
            ' the current skin and username.
            If InStr(sPageName, "conditional_start", CompareMethod.Text) > 0 Then
                sPageName = InsertConditionalContent(ProjPath(Request), sPageName, Session(sProjectName & "_skin"), Session(sProjectName & "_username"), cn)
            End If

            sStatus = "" & dr("Status")
            sKeywords = "" & dr("keywords")
            sType = "" & dr("type")

            ' Rows with no matching node in the tree are skipped, for example pages left out of
            ' the contents.
            If Not IsNothing(RadTreeView1.FindNodeByValue(sPageID)) Then
                RadTreeView1.FindNodeByValue(sPageID).Text = sPageName
                If sStatus <> "" Then
                    RadTreeView1.FindNodeByValue(sPageID).CssClass = "TreeNode_status_" & sStatus
                    ' Pages with no live version are hidden only when draft mode is on and the
                    ' user lacks edit permission.
                    If UCase(sStatus) = "NEWDRAFT" And UCase(Session(sProjectName & "_perm_editpages")) <> "TRUE" And UCase(Session(sProjectName & "_prop_DraftMode")) = "ON" Then

                        'hide pages with no live version (newdraft status) if user does not have permission to see draft pages

                        CType(RadTreeView1.FindNodeByValue(sPageID), RadTreeNode).Visible = False

                    End If
                End If

                If sType <> "" Then
                    RadTreeView1.FindNodeByValue(sPageID).Attributes("pagetype") = sType
                End If

                If sKeywords <> "" Then RadTreeView1.FindNodeByValue(sPageID).Attributes("keywords") = sKeywords
            End If

        Loop

        dr.Close()
        cm.Dispose()

    End Sub

    ''' <summary>
    ''' Copy system default_projecs.aspx file to replace, project default.aspx file if the engine file is newer.
    ''' This makes engine updates easier.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CopyNewerFiles()

        Dim bCopied As Boolean = False
        Dim sProjectPath As String = ProjPath(Request)
        Dim sProjectName As String = ProjName(sProjectPath)

        If UCase(sProjectName) = "_ENGINE" Then Exit Sub
        Dim sProjectsPath As String = Left(sProjectPath, Len(sProjectPath) - Len(sProjectName) - 1)
        Dim sEnginePath As String = sProjectsPath & "_engine\"
        Dim oNewFile As New FileInfo(sEnginePath & "default_project.aspx")
        Dim oCurrentFile As New FileInfo(sProjectPath & "default.aspx")

        ' This checks whether the times are equal, not which file is newer: any difference, or a
        ' missing project copy, overwrites the file. Copying keeps the source's last write time,
        ' so the times match afterwards and later requests skip the copy.
        If Not (oCurrentFile.Exists) Or Not (DateTime.Compare(oNewFile.LastWriteTime, oCurrentFile.LastWriteTime) = 0) Then
            'destination file does not exist or has a different modified date than source file(aka CF-Deploy pushed a new verion), aka It cannot be opened so we update it
            oNewFile.CopyTo(sProjectPath & "default.aspx", True) ' Copy over the top
            bCopied = True
        End If

        ' editor.aspx and page.aspx are synced the same way, but they do not trigger the reload
        ' below.
        oNewFile = New FileInfo(sEnginePath & "editor.aspx")
        oCurrentFile = New FileInfo(sProjectPath & "editor.aspx")

        If Not (oCurrentFile.Exists) Or Not (DateTime.Compare(oNewFile.LastWriteTime, oCurrentFile.LastWriteTime) = 0) Then
            'destination file does not exist or has a different modified date than source file(aka CF-Deploy pushed a new verion), aka It cannot be opened so we update it
            oNewFile.CopyTo(sProjectPath & "editor.aspx", True) ' Copy over the top
        End If

        oNewFile = New FileInfo(sEnginePath & "page.aspx")
        oCurrentFile = New FileInfo(sProjectPath & "page.aspx")

        If Not (oCurrentFile.Exists) Or Not (DateTime.Compare(oNewFile.LastWriteTime, oCurrentFile.LastWriteTime) = 0) Then
            'destination file does not exist or has a different modified date than source file(aka CF-Deploy pushed a new verion), aka It cannot be opened so we update it
            oNewFile.CopyTo(sProjectPath & "page.aspx", True) ' Copy over the top
        End If

        oNewFile = Nothing
        oCurrentFile = Nothing

        ' Only a new default.aspx forces a reload, because this request is running the old copy of
        ' that page. Redirect ends the request, so the later Page_Load steps run on the next
        ' request instead.
        If bCopied = True Then Response.Redirect(Request.Url.AbsoluteUri)

    End Sub

    ''' <summary>
    ''' Load current skin contents into skin placeholder and tag standard elements for customization.
    ''' </summary>
    ''' <param name="sSkin"></param>
    ''' <param name="cn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadSkin(ByVal sSkin As String, ByRef cn As SqlCeConnection)

        Dim sr As StreamReader
        Dim sContentsXML As String
        Dim sVarArray(2, 1) As String
        Dim sProjectPath As String = ProjPath(Request)
        Dim sProjectName As String = ProjName(sProjectPath)
        Dim sProjectsPath As String = Left(sProjectPath, Len(sProjectPath) - Len(sProjectName) - 1)
        Dim sEnginePath As String = sProjectsPath & "_engine\"

        Dim sFormat As String = Session(sProjectName & "_format")
        Dim sSkinText As String
        Dim sPageCode As String
        Dim sContents As String
        Dim sSkinHeader As String
        Dim bEditMode As Boolean
        Dim sContentsHeading As String
        Dim bContentsHeadingIn As Boolean
        Dim sTitle As String
        Dim sHost As String
        Dim sURLParams As String
        Dim sSkinViewName As String
        Dim sSkinViewValue As String
        Dim sWelcome As String = ""
        Dim sAppName As String
        Dim iID As Integer
        Dim sSearch_text As String
        Dim sSearch_type As String
        Dim iAllow_Dynamic As Integer
        Dim wnd As RadWindow
        Dim x As Integer

        ' The skin file skin_<skin>.htm must exist in the project folder.
        sr = New StreamReader(sProjectPath & "skin_" & sSkin & ".htm")
        sSkinText = sr.ReadToEnd()
        sr.Close()

        ' Here edit mode depends only on the editpages permission, unlike the edit mode worked out
        ' in DisplayProject.
        If UCase(Session(sProjectName & "_perm_editpages")) = "TRUE" Then
            bEditMode = True
        Else
            bEditMode = False
        End If

        If InStr(sSkinText, "[contents heading]", CompareMethod.Text) > 0 Then
            sContentsHeading = GetContentsHeading(sProjectName, sProjectPath, sSkin)
            bContentsHeadingIn = True
        Else
            sContentsHeading = GetContentsHeading(sProjectName, sProjectPath, sSkin)
            bContentsHeadingIn = False
        End If

        ' Flat renders the live page inline in divpage. Frames put an iframe there pointing at
        ' page.aspx or at the page's external URL.
        If UCase(sFormat) = "FLAT" Then

            sTitle = Session(sProjectName & "_prop_FlatBrowserTitle")
            ' AddHeaderContent moves the page's header content into this page's header. The body
            ' is wrapped in a full-width table with the page_body class.
            sPageCode = GetPage_Live(sProjectName, sProjectPath, Session(sProjectName & "_CurrentPageID"), sTitle, "FLAT", Request, Response, Session, Application, cn, Server)
            AddHeaderContent(sPageCode, Page.Header)
            sPageCode = "<table cellpadding=""0"" cellspacing=""0"" style=""width:100%""><tr><td class=""page_body"">" & sPageCode & "</td></tr></table>"
            divpage.InnerHtml = sPageCode

        Else

            sTitle = Session(sProjectName & "_prop_FramesBrowserTitle")

            If Session(sProjectName & "_CurrentPageURL") = "" Then
                If Request.QueryString("pageid") = "" Then
                    sURLParams = "?pageid=" & Session(sProjectName & "_CurrentPageID")
                Else
                    ' When a pageid is present, the whole query string is forwarded, so custom
                    ' parameters also reach page.aspx.
                    sURLParams = "?" & Request.QueryString.ToString()
                End If
                sHost = "page.aspx" & sURLParams
            Else
                sHost = Session(sProjectName & "_CurrentPageURL")
            End If

            sPageCode = "<iframe id=""frame_page"" name=""frame_page"" frameborder=""0"" allowtransparency=""true"" style=""width:100%;height:100%"" src=""" & sHost & """></iframe>"
            divpage.InnerHtml = sPageCode

        End If

        sSkinText = Replace(sSkinText, "[contents heading]", sContentsHeading, 1, -1, CompareMethod.Text)

        sSkinText = ReplaceTag(sSkinText, "img", "imghome", "[home]", True)

        'replace variables
        sVarArray = GetVariableValues(sSkinText, sProjectPath, sSkin, Session, Application, True, True, "dynamic", True, cn, Request, "")

        For x = 1 To UBound(sVarArray, 2)
            If sVarArray(1, x) <> "" Then
                sSkinViewName = sVarArray(1, x)
                sSkinViewValue = sVarArray(2, x)
                ' The welcome text is kept only when the skin has no [welcome user] placeholder;
                ' it is then added before the header region below. Each variable is also replaced
                ' in the contents heading and, in frames, in the browser title.
                If UCase(sSkinViewName) = "WELCOME USER" And InStr(sSkinText, "[welcome user]", CompareMethod.Text) = 0 Then sWelcome = sSkinViewValue
                sSkinText = Replace(sSkinText, "[" & sSkinViewName & "]", sSkinViewValue, 1, -1, CompareMethod.Text)
                sContentsHeading = Replace(sContentsHeading, "[" & sSkinViewName & "]", sSkinViewValue, 1, -1, CompareMethod.Text)
                If UCase(sFormat) = "FRAMES" Then sTitle = Replace(sTitle, "[" & sSkinViewName & "]", sSkinViewValue, 1, -1, CompareMethod.Text)
            End If
        Next

        ' Builds the admin toolbar now; it may clear the upload paths that LoadEditor set earlier.
        InsertAdminToolbar(cn)

        If InStr(sSkinText, "tblContentsTabs", CompareMethod.Text) > 0 Then
            divSearchTab.InnerHtml = GetVar_Search("flat", True, "dynamic")
        End If

        ' The title is set only when none exists yet; in flat mode the page's own header content
        ' may already have supplied one.
        If Page.Header.Title = "" Then Page.Header.Title = sTitle

        If InStr(sSkinText, "[page name]", CompareMethod.Text) > 0 Then
            sContents = GetContentsXML(cn)
            sURLParams = GetXMLPageName(Session(sProjectName & "_CurrentPageID"), sContents)
            ' The page name is wrapped in a span with the id VarPageName.
            sSkinText = Replace(sSkinText, "[page name]", "<span id=""VarPageName"">" & sURLParams & "</span>", 1, -1, CompareMethod.Text)
        End If

        ' The skin is parsed to pull out its regions. It is expected to contain elements with the
        ' ids tdheader, tdfooter, tdpageheader, tdpagefooter, tdcontentsheader and
        ' tdcontentsfooter.
        Dim doc As New HtmlDocument()
        doc.LoadHtml(sSkinText)

        sSkinHeader = doc.GetElementbyId("tdheader").InnerHtml

        If sWelcome <> "" Then sSkinHeader = sWelcome & sSkinHeader

        ' Editors get an Edit button that opens editor.aspx for this skin region in a 900 by 600
        ' window. Empty regions get no button. The footer and other regions below follow the same
        ' pattern.
        If bEditMode = True And sSkinHeader <> "" Then sSkinHeader = "<div class=""skin_header_button"" onclick=""openNewWindow('editor.aspx?skin=" & sSkin & "&skinregion=tdheader',900,600)"">Edit</div>" & sSkinHeader

        tdheader.InnerHtml = sSkinHeader

        sSkinHeader = doc.GetElementbyId("tdfooter").InnerHtml

        If bEditMode = True And sSkinHeader <> "" Then sSkinHeader = "<div class=""skin_footer_button"" onclick=""openNewWindow('editor.aspx?skin=" & sSkin & "&skinregion=tdfooter',900,600)"">Edit</div>" & sSkinHeader

        tdfooter.InnerHtml = sSkinHeader

        sSkinHeader = doc.GetElementbyId("tdpageheader").InnerHtml

        If bEditMode = True And sSkinHeader <> "" Then sSkinHeader = "<div class=""skin_pageheader_button"" onclick=""openNewWindow('editor.aspx?skin=" & sSkin & "&skinregion=tdpageheader',900,600)"">Edit</div>" & sSkinHeader

        tdpageheader.InnerHtml = sSkinHeader

        sSkinHeader = doc.GetElementbyId("tdpagefooter").InnerHtml

        If bEditMode = True And sSkinHeader <> "" Then sSkinHeader = "<div class=""skin_pagefooter_button"" onclick=""openNewWindow('editor.aspx?skin=" & sSkin & "&skinregion=tdpagefooter',900,600)"">Edit</div>" & sSkinHeader

        tdpagefooter.InnerHtml = sSkinHeader

        sSkinHeader = doc.GetElementbyId("tdcontentsheader").InnerHtml

        If bEditMode = True And sSkinHeader <> "" Then sSkinHeader = "<div class=""skin_contentsheader_button"" onclick=""openNewWindow('editor.aspx?skin=" & sSkin & "&skinregion=tdcontentsheader',900,600)"">Edit</div>" & sSkinHeader

        tdcontentsheader.InnerHtml = sSkinHeader

        ' When the skin has no [contents heading] placeholder, the heading replaces the contents
        ' header region and that cell is fixed at 27 px high.
        If bContentsHeadingIn = False Then
            tdcontentsheader.InnerHtml = sContentsHeading
            tdcontentsheader.Attributes("style") = "height:27px"
        End If

        sSkinHeader = doc.GetElementbyId("tdcontentsfooter").InnerHtml

        If bEditMode = True And sSkinHeader <> "" Then sSkinHeader = "<div class=""skin_contentsfooter_button"" onclick=""openNewWindow('editor.aspx?skin=" & sSkin & "&skinregion=tdcontentsfooter',900,600)"">Edit Contents Footer</div>" & sSkinHeader

        tdcontentsfooter.InnerHtml = sSkinHeader

        ' Applies only to the hosted deployment identified by Application("AppName"), and only for
        ' editors.
        If UCase(Application("AppName")) = "SOLVEFEN.COM" And bEditMode = True Then

            GetAccountInfo(sEnginePath, Session(sProjectName & "_prop_HostedAccountName"), iID, sSearch_text, sSearch_type)

            'ID set to 0 and ELT flagged for Enterprise accounts by GetAccountInfo
            If sSearch_text = "" And iID < 1 And UCase(Session("hosted_account")) <> "ADMIN" Then

                wnd = New RadWindow
                wnd.NavigateUrl = "../_engine/hosted_subscribe.aspx?accountname=" & Session(sProjectName & "_prop_HostedAccountName")
                wnd.Width = Unit.Pixel(435)
                wnd.Height = Unit.Pixel(280)
                wnd.VisibleOnPageLoad = True
                wnd.Behaviors = WindowBehaviors.Move
                wnd.Modal = True
                RadWindowManager.Windows.Add(wnd)

            End If

        End If

        'if readonly or no login display username prompt
        If UCase(Session(sProjectName & "_prop_Restricted")) = "TRUE" And Session(sProjectName & "_username") = "public" Then

            ' For a restricted project with the public user, exactly as written, the contents,
            ' page and footer are hidden and the header shows the login prompt template with a
            ' login iframe.
            sr = New StreamReader(sEnginePath & "System_RestrictedUserPrompt.htm")
            sContents = sr.ReadToEnd()
            sr.Close()

            tdcontentswrapper.Style("display") = "none"
            tdpagewrapper.Style("display") = "none"
            tdfooter.Style("display") = "none"

            sContents = Replace(sContents, "[login prompt]", "<iframe style=""width:385px;height:200px"" frameborder=""0"" src=""../_engine/login.aspx?projectname=" & sProjectName & """></iframe>", 1, -1, CompareMethod.Text)
            tdheader.InnerHtml = sContents

        End If

    End Function

    ''' <summary>
    ''' Display the project and tool buttons and allow users to add tags for customized contents.
    ''' </summary>
    ''' <param name="cn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InsertAdminToolbar(ByVal cn As SqlCeConnection)

        Dim sEnginePath As String
        Dim sProjectPath As String = ProjPath(Request)
        Dim sProjectName As String = ProjName(sProjectPath)
        Dim sProjectsPath As String = Left(sProjectPath, Len(sProjectPath) - Len(sProjectName) - 1)
        sEnginePath = sProjectsPath & "_engine\"
        Dim sUsername As String = Session(sProjectName & "_username")
        Dim sSkin As String = Session(sProjectName & "_skin")
        Dim sHTML As String
        Dim schunk As String
        Dim sURL As String
        Dim sName As String
        Dim sSkinList As String
        Dim dbAvailStorage As Double
        Dim iHostedEditionDaysLeft As Integer
        Dim dbUsedStorage As Double
        Dim iPercentFull As Integer
        Dim oDir As DirectoryInfo
        Dim oFile As FileInfo
        Dim sFileName As String

        ' Only users with the tools or publish permission get a toolbar; for everyone else
        ' spanAdminToolbar is left unchanged.
        If UCase(Session(sProjectName & "_perm_tools")) = "TRUE" Or _
            UCase(Session(sProjectName & "_perm_publish")) = "TRUE" Then

            ' The output arguments are positional: days left, then the subscription URL, then the
            ' name. An empty URL means an evaluation account that is not subscribed.
            GetAccountInfo(sEnginePath, Session(sProjectName & "_prop_HostedAccountName"), iHostedEditionDaysLeft, sURL, sName)

            If UCase(Application("appname")) = "SOLVEFEN.COM" Then
                schunk = "SolveFen.com"
            Else
                schunk = "SolveFen 6"
            End If

            sHTML = "<table id=""tblTopToolbar"" class=""TopToolbar"" cellspacing=""0"" cellpadding=""0""><tr>"
            sHTML = sHTML & "<td style=""width:37px;""><img src=""../_engine/images/AdminToolbarLogo.png"" style=""padding-left:7px; padding-top:2px""/></td>"

            sHTML = sHTML & "<td style=""width:180px""><a href=""http://www.vendor.example"" class=""ToolbarHeading"">" & schunk & "</a><div class=""ToolbarSubHeading"">" & Session("appedition") & "</div></td>"

            sHTML = sHTML & "<td>"
            sHTML = sHTML & "<table cellpadding=""0"" cellspacing=""0""><tr>"

            If UCase(Application("appname")) = "SOLVEFEN.COM" Then

                ' Evaluation accounts see the days left, an edition list that preselects the
                ' current edition (none if it is unknown), and a Subscribe button.
                If sURL = "" Then
                    sHTML = sHTML & "<td style=""color:#dddddd;font-size:10pt;"">" & iHostedEditionDaysLeft & " days left to evaluate&nbsp;&nbsp;</td>"
                    sHTML = sHTML & "<td><div class=""HostedEditionButton"">"
                    sHTML = sHTML & "<select id=""lstHostedEdition"" class=""HostedEditionList"" onchange=""SetHostedEdition()"">"

                    If UCase(Session("appedition")) = "LITE EDITION" Then
                        sHTML = sHTML & "<option selected value=""Lite Edition"">Lite Edition</option>"
                    Else
                        sHTML = sHTML & "<option value=""Lite Edition"">Lite Edition</option>"
                    End If

                    If UCase(Session("appedition")) = "STANDARD EDITION" Then
                        sHTML = sHTML & "<option selected value=""Standard Edition"">Standard Edition</option>"
                    Else
                        sHTML = sHTML & "<option value=""Standard Edition"">Standard Edition</option>"
                    End If

                    If UCase(Session("appedition")) = "PROFESSIONAL EDITION" Then
                        sHTML = sHTML & "<option selected value=""Professional Edition"">Professional Edition</option>"
                    Else
                        sHTML = sHTML & "<option value=""Professional Edition"">Professional Edition</option>"
                    End If

                    If UCase(Session("appedition")) = "ENTERPRISE EDITION" Then
                        sHTML = sHTML & "<option selected value=""Enterprise Edition"">Enterprise Edition</option>"
                    Else
                        sHTML = sHTML & "<option value=""Enterprise Edition"">Enterprise Edition</option>"
                    End If

                    sHTML = sHTML & "</select>"
                    sHTML = sHTML & "</div>"

                    sHTML = sHTML & "</td>"

                    sHTML = sHTML & "<td><div class=""ActivateButton"" onclick=""openNewWindow('../_engine/hosted_subscribe.aspx?accountname=" & Session(sProjectName & "_prop_HostedAccountName") & "',435,280)"">Subscribe</div></td>"

                Else

                    ' Storage is counted in bytes. For example, 52428800 used of 104857600 gives
                    ' 50% and shows "50.0 MB".
                    dbAvailStorage = GetHostedAllowedStorage(Session("appedition"))
                    dbUsedStorage = GetFolderSize(sProjectPath)

                    ' Usage exactly at the limit still counts as within it.
                    If dbUsedStorage <= dbAvailStorage Then

                        iPercentFull = CInt(dbUsedStorage / dbAvailStorage * 100)
                        sHTML = sHTML & "<td style=""width:130px;color:#cccccc"" align=""left"">Disk Space Used:&nbsp;" & Format(dbUsedStorage / 1048576, "0.0") & " MB<table style=""width:130px;height:8px;border:1px solid #CCCCCC"" cellpadding=""0"" cellspacing=""0"" title=""Storage Used: " & Format(dbUsedStorage / 1048576, "0.0") & "megs of " & Format(dbAvailStorage / 1048576, "0") & "megs""><tr><td style=""background-color:#CCCCCC;width:" & iPercentFull & "%""></td><td style=""font-size:2pt"">&nbsp;</td></tr></table></td>"

                    Else

                        sHTML = sHTML & "<td style=""color:orange; font-size:8pt;width:180px;padding-right:15px;""><img src=""../_engine/images/warning_icon.png"" style=""width:14px;height:14px"" align=""center""/>&nbsp;Upload functions will be disabled until disk space used is reduced.&nbsp;&nbsp;&nbsp;</td><td style=""width:250px; color:#cccccc"" align=""left"">Disk Space Used:&nbsp;" & Format(dbUsedStorage / 1048576, "0.0") & " MB<table title=""Storage Used: " & Format(dbUsedStorage / 1048576, "0.0") & "megs of " & Format(dbAvailStorage / 1048576, "0") & "megs"" cellpadding=""0"" cellspacing=""0""><tr><td style=""width:130px;height:8px;background-color:#bf4343;""></td><td style=""font-size:6pt"">&nbsp;over by " & Format((dbUsedStorage - dbAvailStorage) / 1048576, "0.0") & " megs</td></tr></table></td>"

                        ' Over the limit, uploads are cut off for all four managers by clearing
                        ' their upload paths. This works only because LoadEditor set those paths
                        ' earlier in the request.
                        editor1.ImageManager.UploadPaths = Nothing
                        editor1.MediaManager.UploadPaths = Nothing
                        editor1.DocumentManager.UploadPaths = Nothing
                        editor1.FlashManager.UploadPaths = Nothing

                    End If

                End If

            End If

            sHTML = sHTML & "</tr></table>"

            ' Item counts go in their own cell after the inner table.
            Dim sAdminItems As String = GetAdminItemCounts(cn, sEnginePath)
            sHTML = sHTML & "<td>" & sAdminItems & "</td>"
            sHTML = sHTML & "</td>"

            sHTML = sHTML & "<td align=""right"">"
            sHTML = sHTML & "<table class=""ToolButtonContainer"" cellspacing=""0"" cellpadding=""0""><tr>"

            'add help and manage project buttons here
            If UCase(Session(sProjectName & "_perm_tools")) = "TRUE" Then

                sHTML = sHTML & "<td><a href=""../_engine/default.aspx"" title=""Load Manage Projects screen""><img src=""../_engine/images/manageprojects.png"" class=""ManageProjectsIcon"" border=""0""/></a></td>"

                Dim sHelpURL As String = Session(sProjectName & "_prop_HelpURL")

                If sHelpURL = "" Then sHelpURL = "http://www.producthelp.example/solvefen%206/"

                sHTML = sHTML & "<td><a href=""#"" onclick=""window.open('" & sHelpURL & "', '_blank','location=0,status=0,resizable=1,width=1024,height=675');return false;"" title=""Display SolveFen Help System"" target=""_blank""><img src=""../_engine/images/help.png"" class=""HelpIcon"" border=""0""/></a></td>"

                ' The skin picker appears only when no _perm_skin value is set for this user.
                If Session(sProjectName & "_perm_skin") = "" Then

                    sHTML = sHTML & "<td style=""width:3px""></td>"

                    sSkinList = "<select id=""LstSkins"" name=""LstSkins"" class=""SkinList"" onchange=""changeskin('" & sSkin & "')"">"
                    sSkinList = sSkinList & "<option></option>"
                    oDir = New DirectoryInfo(sProjectPath)
                    ' Names come from the skin files: "skin_blue.htm" loses four characters from
                    ' the end and five from the start, giving "blue". This assumes a
                    ' four-character extension such as .htm.
                    Dim alFiles As FileInfo() = oDir.GetFiles("skin_*")
                    For Each oFile In alFiles
                        sFileName = oFile.Name
                        sFileName = Left(sFileName, Len(sFileName) - 4)
                        sFileName = Right(sFileName, Len(sFileName) - 5)
                        If UCase(sFileName) = UCase(sSkin) Then
                            sSkinList = sSkinList & "<option selected=""selected"" value=""" & sFileName & """>" & sFileName & "</option>"
                        Else
                            sSkinList = sSkinList & "<option value=""" & sFileName & """>" & sFileName & "</option>"
                        End If
                    Next
                    ' The extra "More Skins..." option is passed to changeskin like any other
                    ' choice.
                    sSkinList = sSkinList & "<option value=""More Skins..."">More Skins...</option>"
                    sSkinList = sSkinList & "</select>"

                    sHTML = sHTML & "<td><div class=""SkinListButton"">Skin:" & sSkinList & "</div></td>"

                End If

                sHTML = sHTML & "<td><div class=""ToolsButton"" title=""Display Tools Menu"" onclick=""ShowTools('" & sProjectName & "')"">Tools</div></td>"

            End If

            ' The Publish button is left out when the current skin is PDF.
            If UCase(Session(sProjectName & "_perm_publish")) = "TRUE" And UCase(sSkin) <> "PDF" Then
                sHTML = sHTML & "<td><div class=""ToolsButton"" title=""Display Publish Menu"" onclick=""ShowPublish('" & sProjectName & "')"">Publish</div></td>"
            End If

            sHTML = sHTML & "</tr></table>"
            sHTML = sHTML & "</td></tr></table>"
            spanAdminToolbar.InnerHtml = sHTML

        End If

    End Function

    ''' <summary>
    ''' Each line of the engine file has the form "caption~query", split at the first tilde. The
    ''' query must return a RecordCount column. Failing queries count as zero, zero counts are left
    ''' out, and [count] in the caption becomes a badge.
    ''' </summary>
    Public Function GetAdminItemCounts(ByVal cn As SqlCeConnection, ByVal sEnginePath As String) As String

        Dim sText As String
        Dim sr As StreamReader
        Dim sLine As String
        Dim sCaption As String
        Dim sQuery As String
        Dim cm As SqlCeCommand
        Dim dr As SqlCeDataReader
        Dim iPos As Integer
        Dim iCount As Integer
        sr = New StreamReader(sEnginePath & "System_AdminItemCounts.txt")

        ' Peek returns -1 at the end of the file, so every line is read, including a last line
        ' with no line break.
        Do While sr.Peek() >= 0
            sLine = sr.ReadLine()
            iPos = InStr(sLine, "~", CompareMethod.Binary)
            If iPos > 0 Then
                sCaption = Mid(sLine, 1, iPos - 1)
                sQuery = Mid(sLine, iPos + 1)

                'get existing records
                Try
                    cm = New SqlCeCommand(sQuery, cn)
                    dr = cm.ExecuteReader()
                    If dr.Read() Then
                        iCount = dr.Item("RecordCount")
                    End If
                Catch ex As Exception
                    iCount = 0
                Finally
                    If Not dr Is Nothing Then dr.Close()
                    If Not cm Is Nothing Then cm.Dispose()
                    dr = Nothing
                    cm = Nothing
                End Try

                If iCount > 0 Then
                    sText = sText & Replace(sCaption, "[count]", "<div class=""AdminToolbarItemCount"">" & iCount & "</div>", 1, -1, CompareMethod.Text) & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
                End If

            End If
        Loop

        sr.Close()

        Return sText


    End Function

    ''' <summary>
    ''' Builds the contents pane heading. Its labels use [translation:...] tokens, and only the
    ''' Contents label is visible at first; the Index and Search labels start hidden.
    ''' </summary>
    Public Function GetContentsHeading(ByVal sProjectName As String, ByVal sProjectPath As String, ByVal sSkin As String) As String

        Dim sHTML As String
        Dim sAdd As String
        Dim sDelete As String
        Dim sProperties As String
        Dim sKeywords As String
        Dim sVisibility As String
        Dim sPreview As String
        Dim sViewDetails As String

        sHTML = "<table style=""width:100%"" cellpadding=""0"" cellspacing=""0"" border=""0"">"
        sHTML = sHTML & "<tr>"

        sHTML = sHTML & "<td id=""tdcontentslabel"" class=""ContentsLabel"">[translation:Contents]</td>"
        sHTML = sHTML & "<td id=""tdindexlabel"" class=""IndexLabel"" style=""display:none"">[translation:Index]</td>"
        sHTML = sHTML & "<td id=""tdsearchtablabel"" class=""SearchTabLabel"" style=""display:none"">[translation:Search]</td>"

        sHTML = sHTML & "<td id=""tdCloseContentsWindow"" align=""right"" style=""display:none""><img style=""CURSOR:pointer"" onclick=""DisplayContents()"" src=""../_engine/images/form_cancel.gif"" alt=""Close""/></td>"

        sHTML = sHTML & "<td id=""tdcontentscontrols"" align=""right"">"

        ' The move arrows appear only for users with property permission, matching the drag and
        ' drop rights set in LoadContents.
        If UCase(Session(sProjectName & "_perm_editpageproperties")) = "TRUE" Then

            sHTML = sHTML & "<IMG id=""imgMoveLeft"" style=""CURSOR:pointer;width:14px;height:14px;padding-bottom:1px"" onclick=""MoveNode('left');"" hspace=""2"" title=""Move Left"" alt=""Move Left"" src=""../_engine/images/toc_moveleft.png"" />"
            sHTML = sHTML & "<IMG id=""imgMoveRight"" style=""CURSOR:pointer;width:14px;height:14px;padding-bottom:1px"" onclick=""MoveNode('right');"" hspace=""2"" title=""Move Right"" alt=""Move Right"" src=""../_engine/images/toc_moveright.png"" />"
            sHTML = sHTML & "<IMG id=""imgMoveUp"" style=""CURSOR:pointer;width:14px;height:14px;padding-bottom:1px"" onclick=""MoveNode('up');"" hspace=""2"" title=""Move Up"" alt=""Move Up"" src=""../_engine/images/toc_moveup.png"" />"
            sHTML = sHTML & "<IMG id=""imgMoveDown"" style=""CURSOR:pointer;width:14px;height:14px;padding-right:9px;padding-bottom:1px"" onclick=""MoveNode('down');"" hspace=""2"" title=""Move Down"" alt=""Move Down"" src=""../_engine/images/toc_movedown.png"" />"

        End If

        ' In a locked demo project every change action becomes an alert. The mobile preview item
        ' is built separately and still works.
        If UCase(Session(sProjectName & "_locked")) = "TRUE" Then

            sAdd = "alert('This demo project cannot be modified');"
            sDelete = "alert('This demo project cannot be modified');"
            sProperties = "alert('This demo project cannot be modified');"
            sKeywords = "alert('This demo project cannot be modified');"
            sVisibility = "alert('This demo project cannot be modified');"
            sPreview = "alert('This demo project cannot be modified');"

        Else

            sAdd = "ShowAddForm()"
            sDelete = "DeleteSelectedPage()"
            sProperties = "ShowPageProperties('Page Properties');"
            sKeywords = "ShowPageProperties('Page Keywords');"
            sVisibility = "ShowPageProperties('Page Visibility');"
            sPreview = "ShowPageProperties('Lightbox Preview');"

        End If


        If UCase(Session(sProjectName & "_perm_addpages")) = "TRUE" Then sHTML = sHTML & "<IMG id=""imgAddPage"" style=""CURSOR:pointer;width:16px;height:16px;padding-left:4px"" onclick=""" & sAdd & """ title=""Add Page"" alt=""Add Page"" src=""../_engine/images/toc_add.png"" />"

        If UCase(Session(sProjectName & "_perm_deletepages")) = "TRUE" Then sHTML = sHTML & "<img id=""imgDeletePage"" style=""CURSOR:pointer;width:16px;height:16px;padding-left:4px"" onclick=""" & sDelete & """ title=""Delete Page"" alt=""Delete Page"" src=""../_engine/images/toc_delete.png"" />"

        ' The properties icon opens a focusable menu div that hides itself when it loses focus.
        If UCase(Session(sProjectName & "_perm_editpageproperties")) = "TRUE" Then sHTML = sHTML & "<img style=""CURSOR:pointer;width:16px;height:16px;padding-left:4px"" onclick=""document.getElementById('prop_menu').style.display='inline-block';document.getElementById('prop_menu').focus()"" src=""../_engine/images/toc_properties.png"" />"


        sViewDetails = "window.open('../_engine/MobilePreview.aspx?projectname=" & sProjectName & "&skin=" & sSkin & "&username=" & Session(sProjectName & "_username") & "','_self')"


        sHTML = sHTML & "<div id=""prop_menu"" tabindex=""0"" class=""prop_menu"" style=""display:none"" onblur=""document.getElementById('prop_menu').style.display='none';"">"
        sHTML = sHTML & "<div class=""PropMenuItem"" onclick=""" & sProperties & """>Page Properties</div>"
        sHTML = sHTML & "<div class=""PropMenuItem"" onclick=""" & sKeywords & """>Page Keywords</div>"
        sHTML = sHTML & "<div class=""PropMenuItem"" onclick=""" & sVisibility & """>Page Visibility</div>"
        sHTML = sHTML & "<div class=""PropMenuItem"" onclick=""" & sViewDetails & """>Preview For Mobile Device</div>"
        sHTML = sHTML & "<div class=""PropMenuItem"" onclick=""" & sPreview & """>Lightbox Code & Preview</div>"
        sHTML = sHTML & "</div>"

        sHTML = sHTML & "</td>"

        sHTML = sHTML & "</tr></table>"

        Return sHTML

    End Function

    ''' <summary>
    ''' Opens its own connection because the one from DisplayProject is closed. Renaming runs first
    ''' so node values are final before the updates below, which are keyed on item.Value.
    ''' </summary>
    Public Sub SaveContents()

        Dim sProjectPath As String = ProjPath(Request)
        Dim sProjectName As String = ProjName(sProjectPath)
        Dim cn As New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        cn.Open()
        Dim cd As SqlCeCommand
        Dim sContents As String
        Dim sTitle As String
        Dim sOldTitle As String
        Dim sStatus As String
        Dim sKeywords As String
        Dim sPageType As String
        Dim q As String

        'get node ids
        RenamePageIDs(RadTreeView1.Nodes, cn)

        ' Client-side edits arrive as node attributes. A value of "none" means the field should be
        ' cleared, because an empty attribute means nothing changed.
        For Each item As RadTreeNode In RadTreeView1.GetAllNodes

            sTitle = item.Text
            sOldTitle = item.Attributes("RenamedFrom")
            sStatus = item.Attributes("NewStatus")
            sKeywords = item.Attributes("NewKeywords")
            sPageType = item.Attributes("NewPageType")

            'update status
            If sStatus <> "" Then
                If sStatus = "none" Then sStatus = ""
                q = "UPDATE [_HelpPages] SET [status] = @status WHERE [id] = @id"
                cd = New SqlCeCommand(q, cn)
                cd.Parameters.AddWithValue("@status", sStatus)
                cd.Parameters.AddWithValue("@id", item.Value)
                cd.ExecuteNonQuery()
                cd.Dispose()
                cd = Nothing
            End If

            'update keywords
            If sKeywords <> "" Then
                If sKeywords = "none" Then sKeywords = ""
                q = "UPDATE [_HelpPages] SET [keywords] = @keywords WHERE [id] = @id"
                cd = New SqlCeCommand(q, cn)
                cd.Parameters.AddWithValue("@keywords", sKeywords)
                cd.Parameters.AddWithValue("@id", item.Value)
                cd.ExecuteNonQuery()
                cd.Dispose()
                cd = Nothing
            End If

            'update page type
            If sPageType <> "" Then
                If sPageType = "none" Then sPageType = ""
                q = "UPDATE [_HelpPages] SET [type] = @type WHERE [id] = @id"
                cd = New SqlCeCommand(q, cn)
                cd.Parameters.AddWithValue("@type", sPageType)
                cd.Parameters.AddWithValue("@id", item.Value)
                cd.ExecuteNonQuery()
                cd.Dispose()
                cd = Nothing
            End If


            'update page name if it was renamed
            If sTitle <> sOldTitle And Not IsNothing(sOldTitle) Then

                ' Runs only when a RenamedFrom attribute exists and differs from the current text.
                q = "UPDATE [_HelpPages] SET "
                q = q & "[PageName] = @pagename"
                q = q & " WHERE [id] = @id"

                cd = New SqlCeCommand(q, cn)
                cd.Parameters.AddWithValue("@pagename", sTitle)
                cd.Parameters.AddWithValue("@id", item.Value)
                cd.ExecuteNonQuery()
                cd.Dispose()
                cd = Nothing


            End If

            'remove page type if system_report
            If UCase(item.Attributes("type")) = "SYSTEM_REPORT" Then item.Remove()

            'remove all custom keyword and status attributes
            If Not IsNothing(item.Attributes("keywords")) Then item.Attributes.Remove("keywords")
            ' Temporary attributes are removed before the tree is serialized, so they are not
            ' stored in the contents XML.
            If Not IsNothing(item.Attributes("NewStatus")) Then item.Attributes.Remove("NewStatus")
            If Not IsNothing(item.Attributes("NewKeywords")) Then item.Attributes.Remove("NewKeywords")
            If Not IsNothing(item.Attributes("RenamedFrom")) Then item.Attributes.Remove("RenamedFrom")
            If Not IsNothing(item.Attributes("ClientSideCommand")) Then item.Attributes.Remove("ClientSideCommand")
            If Not IsNothing(item.Attributes("Value_old")) Then item.Attributes.Remove("Value_old")

            'remove default folder and page images if they have not changed
            If InStr(item.ImageUrl, "tree_page.png", CompareMethod.Text) > 0 Then item.ImageUrl = ""
            ' Default icons are cleared so the stored XML keeps no icon and LoadContents applies
            ' the skin's icons again; custom icons stay.
            If InStr(item.ImageUrl, "tree_page.gif", CompareMethod.Text) > 0 Then item.ImageUrl = ""
            If InStr(item.ImageUrl, "tree_closedfolder.png", CompareMethod.Text) > 0 Then item.ImageUrl = ""
            If InStr(item.ExpandedImageUrl, "tree_openfolder.png", CompareMethod.Text) > 0 Then item.ExpandedImageUrl = ""

        Next

        ' System report nodes were removed in the loop and are added back under Reports, so they
        ' are rebuilt the same way on each save.
        sContents = RadTreeView1.GetXml().ToString()

        sContents = InsertSystemReports(sContents)

        'quotes need to be replace by two quotes in sql statement or they truncate the text
        sContents = Replace(sContents, "'", "''")

        'replace visible=false attributes with empty "" so they are visible in app contents xml
        sContents = Replace(sContents, "visible=""false""", "", 1, -1, CompareMethod.Text)

        'save contents to database    
        q = "UPDATE [_contents] SET "
        ' Single quotes were doubled above, so the XML stays inside the SQL string literal.
        ' visible="false" was removed, so nodes hidden in the tree are stored visible.
        q = q & "[contents xml] = '" & sContents & "'"
        q = q & " WHERE [name] = 'help contents'"

        cd = New SqlCeCommand(q, cn)
        cd.ExecuteNonQuery()
        cd.Dispose()
        cd = Nothing

        ' Reloads the tree from the saved XML, then stamps the application timestamp that
        ' LoadContents compares against.
        LoadContents(cn)
        cn.Close()

        ' Hides the contents overlay now that the save has finished.
        tblContentsTransparency.Style("display") = "none"

        Application(sProjectName & "_MasterContentsUpdated") = Now()

        'show skin page with new contents without changing URL
        ScriptManager.RegisterStartupScript(Me.Page, Page.GetType(), "customControlScript", "window_resize()", True)

    End Sub

    ''' <summary>
    ''' Inserts the system report nodes right after the opening tag of the Reports node, which is
    ''' found without regard to case. If there is no Reports node, the XML is returned unchanged.
    ''' </summary>
    Public Function InsertSystemReports(ByVal sContentsXML As String) As String

        Dim sNew As String
        Dim iPos As Integer
        Dim iEndPos As Integer

        sNew = sContentsXML

        'add all reports under the reports menu. These are reports with type = system_report
        Dim sReports As String = ""

        sReports = sReports & "<Node Text=""Unused Images"" Value=""admin_unused_images"" ImageUrl=""../_engine/images/pageicon_piechart.png"" ExpandedImageUrl=""../_engine/images/pageicon_piechart.png"" externalURL=""../_engine/reports_unusedimages.aspx?projectname=[project name]"" type=""system_report""/>"
        sReports = sReports & "<Node Text=""Pending Comments"" Value=""admin_pending_comments"" ImageUrl=""../_engine/images/pageicon_piechart.png"" ExpandedImageUrl=""../_engine/images/pageicon_piechart.png"" externalURL=""../_engine/reports_pendingcomments.aspx?projectname=[project name]"" type=""system_report""/>"
        sReports = sReports & "<Node Text=""Orphaned Pages"" Value=""admin_orphaned_pages"" ImageUrl=""../_engine/images/pageicon_piechart.png"" ExpandedImageUrl=""../_engine/images/pageicon_piechart.png"" externalURL=""../_engine/reports_orphanedpages.aspx?projectname=[project name]"" type=""system_report""/>"

        iPos = InStr(sContentsXML, "<Node Text=""Reports"" Value=""admin__reports""", CompareMethod.Text)

        If iPos > 0 Then
            'insert system reports after the reports node tag
            iEndPos = InStr(iPos, sContentsXML, ">", CompareMethod.Binary)
            ' A self-closed Reports node is opened first. For '...reports"/>' the "/" is removed
            ' and "</Node>" goes after ">", giving '...reports"></Node>'. The 1-based iEndPos then
            ' equals the 0-based index just after ">", where the reports are inserted.
            If iEndPos > 1 AndAlso Mid(sContentsXML, iEndPos - 1, 1) = "/" Then
                'a reports node with no other pages is written self-closed: open it so the reports go inside
                iEndPos = iEndPos - 1
                sContentsXML = sContentsXML.Remove(iEndPos - 1, 1).Insert(iEndPos, "</Node>")
            End If
            ' In the usual case iEndPos is the 1-based position of ">", which as a 0-based index
            ' is just after it.
            If iEndPos > 0 Then sNew = sContentsXML.Insert(iEndPos, sReports)
        End If


        Return sNew

    End Function

    ''' <summary>
    ''' Walks the tree and applies client-requested page id changes (the renameid attribute) to the
    ''' data folder, the _HelpPages and _comments rows, the action log and the current page in
    ''' session.
    ''' </summary>
    Sub RenamePageIDs(ByRef nodes As RadTreeNodeCollection, ByRef cn As SqlCeConnection)

        Dim iLoop As Integer
        Dim sRenameID As String
        Dim cd As SqlCeCommand
        Dim q As String
        Dim sOldPageID As String

        Dim sProjectPath As String = ProjPath(Request)
        Dim sProjectName As String = ProjName(sProjectPath)

        ' Goes backwards and handles children first, so their ids are settled before the parent is
        ' changed.
        For iLoop = nodes.Count - 1 To 0 Step -1

            'do children first in case node is removed and child ids are lost
            If nodes(iLoop).Nodes.Count > 0 Then RenamePageIDs(CType(nodes(iLoop).Nodes, RadTreeNodeCollection), cn)

            ' Attributes are read late-bound; a missing renameid gives Nothing, which the next
            ' test skips.
            sRenameID = CType(nodes(iLoop), Object).attributes.item("renameid")

            If Not IsNothing(sRenameID) And sRenameID <> "" Then

                ' A new id that differs from the current one is cleaned and made unique. A change
                ' of letter case only is kept as given.
                If UCase(sRenameID) <> UCase(nodes(iLoop).Value) Then sRenameID = GetValidPageID(sRenameID)
                sOldPageID = nodes(iLoop).Value

                'rename page folder in data area if it exists or next page edit will not find the data
                If UCase(sOldPageID) <> UCase(sRenameID) AndAlso Directory.Exists(sProjectPath & "data\" & sOldPageID & "\") Then
                    Try
                        Directory.Move(sProjectPath & "data\" & sOldPageID, sProjectPath & "data\" & sRenameID)
                    Catch ex As Exception
                        CType(nodes(iLoop), Object).attributes.Remove("renameid")
                        Continue For
                    End Try
                End If

                'rename page in help pages and comments database using old page id
                q = "UPDATE [_HelpPages] SET "
                ' The row keeps its content and only its id, editor and modified date change.
                q = q & "[ID] = @newid, "
                q = q & "[modified by] = @modifiedby, "
                q = q & "[modified date] = GETDATE() "
                q = q & "WHERE [ID]=@oldid"
                cd = New SqlCeCommand(q, cn)
                cd.Parameters.AddWithValue("@newid", sRenameID)
                cd.Parameters.AddWithValue("@modifiedby", "" & Session(sProjectName & "_username"))
                cd.Parameters.AddWithValue("@oldid", sOldPageID)
                cd.ExecuteNonQuery()

                ' Comments follow the page to its new id.
                q = "UPDATE [_comments] SET "
                q = q & "[pageid] = @newid "
                q = q & "WHERE [pageid]=@oldid"
                cd = New SqlCeCommand(q, cn)
                cd.Parameters.AddWithValue("@newid", sRenameID)
                cd.Parameters.AddWithValue("@oldid", sOldPageID)
                cd.ExecuteNonQuery()

                cd.Dispose()
                cd = Nothing

                'remove rename attribute so it uses the new page id
                CType(nodes(iLoop), Object).attributes.Remove("renameid")
                ' The node takes the new value so the later updates in SaveContents hit the
                ' renamed row.
                nodes(iLoop).Value = sRenameID

                RecordAction(sProjectName, cn, sOldPageID, "Rename Pageid", "Changed page id from '" & sOldPageID & "' to '" & sRenameID & "'", Session, Request)

                ' If the page being viewed was renamed, the session follows it so the next load
                ' still finds the page.
                If UCase(sOldPageID) = UCase(Session(sProjectName & "_CurrentPageID")) Then Session(sProjectName & "_CurrentPageID") = sRenameID

            End If

            ' Every value is stored lowercase, which the lookups in GetContentsPageNames rely on.
            If nodes(iLoop).Value <> LCase(nodes(iLoop).Value) Then nodes(iLoop).Value = LCase(nodes(iLoop).Value)

        Next

    End Sub

    ''' <summary>
    ''' Turns a page name into a page id. Spaces and characters that are not allowed in file names
    ''' or URLs become underscores, as does every character above code 127.
    ''' </summary>
    Function GetValidPageID(sPageName As String) As String

        Dim iLoop As Integer
        Dim sPageID As String
        Dim sTempPageID As String
        Dim sTitle As String

        'change page name to page id
        sPageName = Replace(sPageName, " ", "_")
        sPageName = Replace(sPageName, "&", "_")
        sPageName = Replace(sPageName, "\", "_")
        sPageName = Replace(sPageName, "/", "_")
        sPageName = Replace(sPageName, ":", "_")
        sPageName = Replace(sPageName, "*", "_")
        sPageName = Replace(sPageName, "?", "_")
        sPageName = Replace(sPageName, "<", "_")
        sPageName = Replace(sPageName, ">", "_")
        sPageName = Replace(sPageName, "|", "_")
        sPageName = Replace(sPageName, ".", "_")
        sPageName = Replace(sPageName, "&", "_")
        sPageName = Replace(sPageName, "#", "_")
        sPageName = Replace(sPageName, "+", "_")
        sPageName = Replace(sPageName, "'", "_")
        sPageName = Replace(sPageName, "[", "_")
        sPageName = Replace(sPageName, "]", "_")
        sPageName = Replace(sPageName, """", "_")

        ' Each replacement swaps one character for one underscore, so the length, and the loop
        ' bound computed once, stay correct.
        For iLoop = 1 To Len(sPageName)
            If AscW(Mid(sPageName, iLoop, 1)) > 127 Then
                sPageName = Replace(sPageName, Mid(sPageName, iLoop, 1), "_")
            End If
        Next

        sTitle = RadTreeView1.GetXml()
        sTempPageID = sPageName
        iLoop = 0

        ' Adds a counter until no node value matches, ignoring case. "My Page" becomes "My_Page",
        ' then "My_Page_1" or "My_Page_2" if those are taken.
        Do Until InStr(sTitle, "value=""" & sTempPageID & """", CompareMethod.Text) = 0
            iLoop = iLoop + 1
            sTempPageID = sPageName & "_" & iLoop
        Loop

        GetValidPageID = sTempPageID

    End Function

    Protected Sub btnSaveContents_Click(sender As Object, e As System.EventArgs) Handles btnSaveContents.Click
        SaveContents()
    End Sub

    ''' <summary>
    ''' Copies URL login values and a skin into the page, and drives the translation round trip.
    ''' </summary>
    Public Sub GetURLParms(sProjectName As String)

        'listen for usernames passed by the URL and set the login textbox value to this username
        If Request.QueryString("username") <> "" Then txtactiveusername.Value = Request.QueryString("username")
        ' These fill the same hidden fields that DisplayProject passes to LoadSession.
        If Request.QueryString("password") <> "" Then txtactivepassword.Value = Request.QueryString("password")
        Dim sQuerySkin As String = Request.QueryString("skin")
        If sQuerySkin <> "" Then
            ' A skin value is accepted only when it has no characters invalid in a file name and a
            ' matching skin file exists, so it cannot point outside the project folder.
            If sQuerySkin.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 AndAlso File.Exists(ProjPath(Request) & "skin_" & sQuerySkin & ".htm") Then
                Session(sProjectName & "_skin") = sQuerySkin
            End If
        End If

        ' Translation is refused in the framed format and reported with an alert.
        If Request.QueryString("translate") <> "" And UCase(Request.QueryString("translate")) <> "ACTIVE" And UCase(Session(sProjectName & "_prop_HelpFormat")) <> "FLAT" Then

            spanPasteScript.InnerHtml = "<script type='text/javascript'>alert('The help format must be set to flat to allow translation. This is set in project properties.');</script>"

        ElseIf Request.QueryString("translate") <> "" And UCase(Request.QueryString("translate")) <> "ACTIVE" Then

            Dim sTarget As String = Request.QueryString("translate")
            ' Everything after the last "?" is dropped, and the page is sent to the Google
            ' Translate page with this URL plus translate=active and the requested target
            ' language.
            Dim sTranslateURL As String = Request.Url.AbsoluteUri.Substring(0, Request.Url.AbsoluteUri.LastIndexOf("?"))

            sTranslateURL = sTranslateURL & "?translate=active"
            Dim sTransPage As String = "http://translate.google.ca/translate"
            Response.Redirect(sTransPage & "?hl=en&ie=UTF-8&sl=en&tl=" & sTarget & "&u=" & sTranslateURL & "&rurl=translate.google.ca&twu=1")

        ElseIf UCase(Request.QueryString("translate")) = "ACTIVE" Then

            ' Back from translation, the session is marked and the page breaks out of any
            ' enclosing frame by replacing the top window.
            Session(sProjectName & "_translate") = "active"
            spanPasteScript.InnerHtml = "<script type='text/javascript'>if (window.top !== window.self) {window.top.location = window.self.location;} </script>"

        End If

    End Sub

    Protected Sub btnReloadContents_Click(sender As Object, e As System.EventArgs) Handles btnReloadContents.Click

        Dim sProjectPath As String = ProjPath(Request)
        Dim sProjectName As String = ProjName(sProjectPath)
        Dim cn As New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        cn.Open()
        LoadContents(cn)
        cn.Close()
        ' A reload clears the locked icon, and the tree's permissions come back from LoadContents.
        imgLockedContents.Attributes("style") = "display:none"

    End Sub

    Protected Sub btnLockContents_Click(sender As Object, e As System.EventArgs) Handles btnLockContents.Click

        Dim sProjectPath As String = ProjPath(Request)
        Dim sProjectName As String = ProjName(sProjectPath)
        Dim cn As New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        cn.Open()
        LoadContents(cn)
        cn.Close()


        ' Reloads the tree, then shows the lock icon and turns off editing and drag and drop,
        ' whatever the user's permissions.
        imgLockedContents.Style("display") = ""
        RadTreeView1.AllowNodeEditing = False
        RadTreeView1.EnableDragAndDrop = False
        RadTreeView1.EnableDragAndDropBetweenNodes = False
        RadTreeView1.OnClientNodeDropping = ""
        RadTreeView1.OnClientNodeEditing = ""

    End Sub

    ''' <summary>
    ''' Moves a dragged node, or every selected node when several are selected, under the drop
    ''' target.
    ''' </summary>
    Protected Sub RadTreeView1_HandleDrop(ByVal sender As Object, ByVal e As RadTreeNodeDragDropEventArgs)

        Dim sourceNode As RadTreeNode = e.SourceDragNode
        Dim destNode As RadTreeNode = e.DestDragNode

        If sourceNode.TreeView.SelectedNodes.Count <= 1 Then

            ' A node is not moved into its own subtree, which would put it inside itself.
            If sourceNode.IsAncestorOf(destNode) = False Then
                sourceNode.Owner.Nodes.Remove(sourceNode)
                destNode.Nodes.Add(sourceNode)
            End If

        ElseIf sourceNode.TreeView.SelectedNodes.Count > 1 Then

            For Each selectedNode As RadTreeNode In RadTreeView1.SelectedNodes
                If selectedNode.IsAncestorOf(destNode) = False Then
                    selectedNode.Owner.Nodes.Remove(selectedNode)
                    destNode.Nodes.Add(selectedNode)
                End If
            Next

        End If

        ' The target is opened to show the moved nodes, and ShowSaveContents is registered because
        ' the move is not saved until the contents are saved.
        destNode.Expanded = True
        sourceNode.TreeView.UnselectAllNodes()
        ClientScript.RegisterStartupScript(GetType(String), "dropScript", "ShowSaveContents();", True)


    End Sub

    ''' <summary>
    ''' Display Key purchase prompt if AppEdition is not set
    ''' </summary>
    ''' <param name="sProjectName"></param>
    ''' <remarks></remarks>
    Sub DisplayKeyPrompt(ByVal sProjectName As String)

        ' Works out the project name again from the request, replacing the argument.
        Dim sProjectPath As String = ProjPath(Request)
        sProjectName = ProjName(sProjectPath)

        Dim wnd As RadWindow

        wnd = New RadWindow
        wnd.NavigateUrl = "../_engine/keyprompt.aspx?projectname=" & sProjectName
        wnd.Width = Unit.Pixel(435)
        wnd.Height = Unit.Pixel(300)
        wnd.VisibleOnPageLoad = True
        ' The key prompt can only be moved, not closed.
        wnd.Behaviors = WindowBehaviors.Move
        wnd.Modal = True
        RadWindowManager.Windows.Add(wnd)

    End Sub
    ''' <summary>
    ''' Returns True if there are Prompt variables that have not been assigned a value. Called when the project is loaded.
    ''' </summary>
    ''' <param name="sProjectName"></param>
    ''' <param name="cn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function DisplayVarPrompts(ByVal sProjectName As String, ByRef cn As SqlCeConnection) As Boolean

        Dim prv As String
        Dim cd As SqlCeCommand
        Dim dr As SqlCeDataReader
        Dim bVarNotSet As Boolean

        prv = Nothing
        ' Any variable whose value begins with "prompt:" still needs a value; reading one row is
        ' enough to know.
        Dim q As String = "Select * from [_variables] WHERE [Variable Value] Like 'prompt:%'"
        cd = New SqlCeCommand(q, cn)
        dr = cd.ExecuteReader()

        If dr.Read() = True Then
            bVarNotSet = True
        Else
            bVarNotSet = False
        End If

        dr.Close()
        cd.Dispose()

        Return bVarNotSet

    End Function


End Class
