Imports System
Imports System.Data
Imports System.Reflection
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.IO.Directory
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Web.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Mail
Imports System.Diagnostics
Imports System.Text
Imports System.Web.HttpServerUtility
Imports System.Web.Security
Imports Telerik.Web.UI

Partial Public Class _default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' On a first GET, the application database at config\Application.sdf beside this page is
    ''' opened and closed to prove it can be reached. Only then does
    ''' FixAppDomainRestartWhenTouchingFiles run and the form get built. On postbacks the handler
    ''' checks that application state survived, applies the form password again and clears the
    ''' message areas, so the control event that runs next starts with nothing shown.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not Page.IsPostBack Then

            'Check if the database file path exists
            Dim objDb As SqlCeConnection = Nothing

            ' The engine folder is the physical page path cut just after its last backslash.
            ' Forward slashes are turned into backslashes first so LastIndexOf finds the real last
            ' separator, and the +1 keeps the trailing backslash. For example,
            ' C:\site\_engine\default.aspx gives C:\site\_engine\.
            Dim sEnginePath As String = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)

            Dim strProjectsPath As String = GetProjectsPath(Request)

            Try

                'Verify that the repository exists
                objDb = New SqlCeConnection("Data Source = " & sEnginePath & "config\Application.sdf")

                ' Opening and at once closing the connection only tests that the SQL Server
                ' Compact file can be used. A missing file, a read-only folder or an engine that
                ' can't load all surface here as an exception.
                objDb.Open()
                objDb.Close()

            Catch ex As Exception
                ' The exception text picks the explanation shown. The checks are case-insensitive
                ' substring searches in order, so they depend on the exact wording the engine
                ' reports; anything unmatched gets the generic title.
                Dim sErrorTitle As String, sErrorDetail As String

                If InStr(ex.Message, "Access to the database file is not allowed", CompareMethod.Text) > 0 Then
                    sErrorTitle = "Folder is Readonly"

                    sErrorDetail = ex.Message & "<br/><br/><a href=""http://www.docs.example/SolveFen%206/default.aspx?pageid=assigning_write_permissions"" target=""_top"">Click here</a> for instructions to assign write permissions."
                ElseIf (InStr(ex.Message, "Could not load file or assembly 'sqlcese40'", CompareMethod.Text) > 0) Or (InStr(ex.Message, "is not a valid Win32 application", CompareMethod.Text) > 0) Then
                    ' A failure to load the native SQL Server Compact assembly, or a bad image
                    ' format, is treated as a 32/64-bit mismatch. The detail then walks through
                    ' the IIS steps to allow 32-bit applications in the pool.
                    sErrorTitle = "'Enable 32-Bit Applications' is False"
                    sErrorDetail = ex.Message & "<br/><br/>This error will occur on 64bit Windows where the IIS setting 'Enable 32-Bit Applications' is set to False. Do the following to fix it:<br/><br/>"
                    sErrorDetail = sErrorDetail & "1. Click 'Start > Control Panel > System and Security > Administrative Tools > Internet Information Services (IIS) Manager'<br/>"
                    sErrorDetail = sErrorDetail & "2. Expand the left pane & click 'Application Pools’<br/>"
                    sErrorDetail = sErrorDetail & "3. Select ‘DefaultAppPool’ and click ‘Advanced Settings’<br/>"
                    sErrorDetail = sErrorDetail & "4. Ensure that ‘Enable 32-Bit Applications’ is set to ‘True’<br/>"
                Else
                    sErrorTitle = "Error"
                    sErrorDetail = "Cannot open application database. " & ex.Message
                End If
                ' The title and detail go into the box as raw HTML, which is what lets the detail
                ' carry the link and line breaks built above.
                divMessage.InnerHtml = "<br/><br/><div style=""width:700px; font-size:11pt;color:#555555; border:5px solid #444444; padding:20px""><img src=""images/error2.png"" style=""float:left; padding:5px;""/><span style=""font-size:22pt"">" & sErrorTitle & "</span><br/>" & sErrorDetail & "</div>"
                ' Leaving here skips FixAppDomainRestartWhenTouchingFiles and LoadStartupForm, so
                ' the page shows only the error box and no project panels.
                Exit Sub

            End Try

            FixAppDomainRestartWhenTouchingFiles()

            LoadStartupForm()

        Else

            'Detect that the application has expired and cleared the Apps() collection
            If Application.Count = 0 Then
                ' An empty Application collection means the values the rest of the page reads,
                ' such as AppName, are gone. The postback can't be processed, so the content is
                ' hidden and a plain notice is written straight into the response.
                divContent.Style("display") = "none"
                Response.Write("<div style=""padding-left:300px"">Session has timed out, please refresh your browser to continue</div>")
                Exit Sub
            End If

            'The form's password guards each post as it does the first load: without it, the page reloads to its prompt
            If "" & Session("AppPasswordEntered") <> GetManageProjectsPassword(GetProjectsPath(Request) & "_engine\") And Request.Form(btnPasswordOK.UniqueID) Is Nothing Then
                Response.Redirect(Request.RawUrl)
            End If

            ' Messages and the overlay left from the previous round trip are cleared before the
            ' control's event handler runs, so only what this request sets is shown.
            divMessage.InnerHtml = ""
            divLoadMsg.InnerHtml = ""
            spanSubscribeMsg.InnerHtml = ""
            divtransparency.Style("display") = "none"

        End If

    End Sub
    ''' <summary>
    ''' Builds the whole start page and is called again by many handlers to redraw after a change.
    ''' In order it caches the form password and stops at the prompt if it isn't satisfied, then
    ''' loads application settings, sets the title and restores a hosted sign-in from its cookie.
    ''' Next it checks licence keys and, in hosted mode, picks the visible panels from the signup
    ''' query, the sign-in state and the admin state. It ends by building the project list when the
    ''' grid is visible and by showing either the test-server banner or the password link.
    ''' </summary>
    Public Sub LoadStartupForm()

        Dim sExpiredProjects As Integer
        Dim sEnginePath As String = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        Dim sAccountExpiry As String
        Dim sAccountMessage As String, sAccountEdit As String
        Dim strProjectsPath As String = GetProjectsPath(Request)

        ' The password is read again from the database on every build, so a change takes effect at
        ' once. ShowPasswordLink reads this session value to choose its wording.
        Session("ManageProjectsPassword") = GetManageProjectsPassword(sEnginePath)

        'See if a password needs to be filled before the form loads
        If "" & Session("AppPasswordEntered") <> Session("ManageProjectsPassword") Then 'Display password prompt
            DisplayPasswordPrompt()
            Exit Sub
        End If

        ' Everything after this reads Application values such as AppName, appversion and key, so
        ' this call has to come first.
        Set_App_Variables(sEnginePath, Application)

        ' The starting tab is chosen only on a first load. On postbacks the tab stays as the
        ' handler that runs sets it through SelectTab.
        If Not Page.IsPostBack Then

            ' Hosted mode opens on the Open tab. Local installs open on Recent, which
            ' DisplayProjectList limits to five rows.
            If UCase(Application("AppName")) = "SOLVEFEN.COM" Then
                SelectTab("open")
            Else
                SelectTab("recent")
            End If

        End If

        Me.Page.Header.Title = Application("appname") & " " & Application("appversion") & " SP" & Application("AppServicePack")

        spanServicePack.InnerHtml = Application("AppServicePack")

        ' The cookie is consulted only when the session has no account yet. GetHostedLoginName
        ' returns an empty string for a cookie that can't be decrypted or has expired, which
        ' leaves the visitor signed out. The name is HTML-encoded before it is stored because it
        ' is later written into the welcome span as HTML.
        If Not Request.Cookies("HostedLogin") Is Nothing And Session("hosted_account") = "" Then
            Session("hosted_account") = Server.HtmlEncode(GetHostedLoginName(Request.Cookies("HostedLogin").Value))
        End If

        ' The three key checks run only while the session's appedition is empty, and each one is
        ' given the session. The test that follows looks at appedition again to decide whether the
        ' key prompt is needed.
        If Session("appedition") = "" Then
            ValidateKey(sAccountMessage, Application("key"), Session)

            ' The "" prefix turns a missing Application entry into an empty string before it is
            ' passed.
            ValidateKey(sAccountMessage, "" & Application("NamedUserskey"), Session)

            ValidateKey(sAccountMessage, "" & Application("Authorskey"), Session)
        End If

        'Display prompt for keys
        If Session("appedition") = "" Then

            ' When no key produced an edition, a movable, non-modal Telerik RadWindow showing
            ' keyprompt.aspx is added to the window manager and opens as the page loads.
            Dim o_RadWindow As New RadWindow

            o_RadWindow.NavigateUrl = "../_engine/keyprompt.aspx"
            o_RadWindow.Width = Unit.Pixel(435)
            o_RadWindow.Height = Unit.Pixel(300)
            o_RadWindow.Modal = False
            o_RadWindow.VisibleOnPageLoad = True
            o_RadWindow.Behaviors = WindowBehaviors.Move
            RadWindowManager.Windows.Add(o_RadWindow)

        End If

        ' Hosted mode, where AppName matches the hosted site name, chooses one of three layouts:
        ' signup, signed out or signed in. The form-password link is always hidden here.
        If UCase(Application("AppName")) = "SOLVEFEN.COM" Then

            lnkPasswordProtect.Style("display") = "none"

            ' A first GET with page=SIGNUP hides every other panel and shows only divHosted_Msg,
            ' the same panel lnkCreateHostedAccount_Click reveals. Postbacks from that view fall
            ' through to the branches below.
            If UCase(Request.QueryString("page")) = "SIGNUP" And Not Page.IsPostBack Then

                divSignIn.Style("display") = "none"
                divHosted_Msg.Style("display") = ""
                grid_projects.Style("display") = "none"
                divWelcome.Style("display") = "none"
                divChangeHostedPassword.Style("display") = "none"
                lnkRemoveExpiredProjects.Style("display") = "none"
                divButtonContainer.Style("display") = "none"
                lnkNew.Style("display") = "none"
                lnkOpen.Style("display") = "none"
                lnkRecent.Style("display") = "none"
                lnkShowMoreDetail.Style("display") = "none"
                divTabHeading.Style("display") = "none"
                divCreateList.Style("display") = "none"
                divProjectList.Style("display") = "none"

            ElseIf Session("hosted_account") = "" Then

                grid_projects.Style("display") = "none"

                divWelcome.Style("display") = "none"

                divSignIn.Style("display") = ""

                divChangeHostedPassword.Style("display") = "none"
                lnkRemoveExpiredProjects.Style("display") = "none"

                divButtonContainer.Style("display") = "none"
                lnkNew.Style("display") = "none"
                lnkOpen.Style("display") = "none"
                lnkRecent.Style("display") = "none"
                lnkShowMoreDetail.Style("display") = "none"
                divTabHeading.Style("display") = "none"
                divCreateList.Style("display") = "none"
                divProjectList.Style("display") = "none"

                divShowHostedAccounts.Style("display") = "none"

            Else

                ' Signed in: the grid, welcome text, password change and action links show. The
                ' Recent tab link stays hidden in hosted mode.
                grid_projects.Style("display") = ""

                spanWelcomeUsername.InnerHtml = Session("hosted_account")
                divWelcome.Style("display") = ""

                divSignIn.Style("display") = "none"
                divHosted_Msg.Style("display") = "none"

                divChangeHostedPassword.Style("display") = ""
                divButtonContainer.Style("display") = ""

                lnkNew.Style("display") = ""
                lnkOpen.Style("display") = ""
                lnkRecent.Style("display") = "none"
                lnkShowMoreDetail.Style("display") = ""
                divTabHeading.Style("display") = "none"

                ' Only the account named admin, in any case, gets the expired-project cleanup link
                ' and the project info button.
                If UCase(Session("hosted_account")) = "ADMIN" Then
                    lnkRemoveExpiredProjects.Style("display") = ""
                    btnProjectInfo.Style("display") = ""
                Else
                    lnkRemoveExpiredProjects.Style("display") = "none"
                    btnProjectInfo.Style("display") = "none"
                End If

            End If

            ' For ordinary signed-in accounts, GetAccountInfo fills a day count and an expiry
            ' string through ByRef arguments. An empty expiry with a count below 1 opens the
            ' subscribe window. An empty expiry with a positive count shows a days-left notice
            ' with a Subscribe link; for example, 4 gives "4 days left to evaluate." A non-empty
            ' expiry shows neither.
            If Session("hosted_account") <> "" And UCase(Session("hosted_account")) <> "ADMIN" Then

                GetAccountInfo(sEnginePath, Session("hosted_account"), sExpiredProjects, sAccountExpiry, sAccountEdit)

                If sAccountExpiry = "" And sExpiredProjects < 1 Then

                    Dim o_RadWindow As New RadWindow

                    o_RadWindow.NavigateUrl = "../_engine/hosted_subscribe.aspx?accountname=" & Session("hosted_account")
                    o_RadWindow.Width = Unit.Pixel(435)
                    o_RadWindow.Height = Unit.Pixel(280)

                    o_RadWindow.VisibleOnPageLoad = True
                    o_RadWindow.Behaviors = WindowBehaviors.Move
                    o_RadWindow.Modal = False
                    RadWindowManager.Windows.Add(o_RadWindow)

                ElseIf sAccountExpiry = "" Then


                    spanSubscribeMsg.InnerHtml = sExpiredProjects & " days left to evaluate.&nbsp;&nbsp;<span style=""color:#49a4ea;cursor:pointer"" onclick=""openNewWindow('../_engine/hosted_subscribe.aspx?accountname=" & Session("hosted_account") & "',435,280)"">Subscribe</span>"

                End If

            End If

        End If

        ' Mobile browsers lose the upload cell and the tab heading. The button container's inline
        ' style and the button table's alignment are cleared so the buttons flow naturally.
        If isMobileBrowser() Then

            tdUploadButton.Style("display") = "none"

            divButtonContainer.Attributes("style") = ""

            divTabHeading.Style("display") = "none"

            tblbuttons.Attributes("align") = ""

        End If

        ' The grid's display style acts as the switch for building the list. In hosted mode the
        ' branches above set it; otherwise it keeps whatever value the markup or an earlier
        ' request left.
        If grid_projects.Style("display") = "" Then

            DisplayProjectList()

        End If

        ' The presence of testserver.txt in the projects path's _engine folder replaces the
        ' password link with a test-server banner, so the link is then never set up.
        If System.IO.File.Exists(strProjectsPath & "_engine\testserver.txt") Then

            divtestserver.InnerHtml = "<br/><span style=""font-size:24pt;font-weight:bold;color:#AAAAAA"">Test Server</span><br/><span style=""color:#777777"">Note: This server is intended for testing only. Projects are cleared off every couple of days.</span><br/><img style=""padding-left:24px;padding-top:5px"" src=""images/computer.gif""/>"

        Else
            ShowPasswordLink()
        End If

    End Sub

    ''' <summary>
    ''' New shows the template list. Open and Recent both rebuild the project grid and differ only
    ''' in Recent hiding rows past the fifth.
    ''' </summary>
    Protected Sub lnkNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkNew.Click

        SelectTab("new")

        DisplayCreateList()

    End Sub
    Protected Sub lnkOpen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkOpen.Click

        SelectTab("open")

        DisplayProjectList()

    End Sub
    Protected Sub lnkRecent_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkRecent.Click

        SelectTab("recent")

        DisplayProjectList()

    End Sub
    ''' <summary>
    ''' Any value other than new or open falls through to recent. The choice is kept in
    ''' Session("StartupTab"), which DisplayProjectList reads to decide whether to cap the list at
    ''' five rows.
    ''' </summary>
    Public Sub SelectTab(ByVal sTab As String)

        If sTab = "new" Then

            lnkNew.CssClass = "Selected"
            lnkOpen.CssClass = "NotSelected"
            lnkRecent.CssClass = "NotSelected"
            divTabHeading.InnerHtml = "New"
            Session("StartupTab") = "new"

        ElseIf sTab = "open" Then

            lnkNew.CssClass = "NotSelected"
            lnkOpen.CssClass = "Selected"
            lnkRecent.CssClass = "NotSelected"
            divTabHeading.InnerHtml = "Open"
            Session("StartupTab") = "open"

        Else

            lnkNew.CssClass = "NotSelected"
            lnkOpen.CssClass = "NotSelected"
            lnkRecent.CssClass = "Selected"
            divTabHeading.InnerHtml = "Recent"
            Session("StartupTab") = "recent"

        End If

    End Sub
    ''' <summary>
    ''' Builds the New tab. It counts existing projects for the edition limits, gathers template
    ''' folders with the two fixed templates first, and renders one clickable table row per template
    ''' into divCreateList as HTML. Desktop browsers also get a preview image pane.
    ''' </summary>
    Public Sub DisplayCreateList()

        Dim _sProjectCount, sHTML, sEnginePath As String
        Dim strProjectsPath As String
        Dim sMouseOver, sOnClickAction As String, sOpacity As String = ""

        Dim iProjectTotal As Integer = 0

        ' Slot 0 is never filled. Templates go from index 1 upward, which is why the render loop
        ' starts at 1, and each ReDim Preserve grows the array by one.
        Dim sProjects(0) As String
        Dim sUBound As Integer

        Dim sPath, sPicture As String, sProject As String

        Dim obj_StreamMeta As System.IO.StreamReader

        Dim sDescription As String


        sEnginePath = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        strProjectsPath = GetProjectsPath(Request)

        Dim di As DirectoryInfo = New DirectoryInfo(strProjectsPath)
        Dim subdirs() As DirectoryInfo

        Dim dir As DirectoryInfo

        ' Only folders that aren't templates and hold data\project.sdf are counted. Older projects
        ' that have only project.dat don't count toward the edition limit here, although
        ' DisplayProjectList lists them.
        subdirs = di.GetDirectories
        For Each dir In subdirs
            _sProjectCount = dir.Name
            If UCase(Microsoft.VisualBasic.Left(_sProjectCount, 9)) <> "TEMPLATE_" Then
                If System.IO.File.Exists(strProjectsPath & _sProjectCount & "\data\project.sdf") Then
                    iProjectTotal = iProjectTotal + 1
                End If
            End If
        Next

        ' The help system and knowledgebase templates, when present, are added first so they head
        ' the list. The wildcard loop below skips them so they don't appear twice.
        If System.IO.Directory.Exists(strProjectsPath & "template_help system") Then
            sUBound = UBound(sProjects, 1) + 1
            ReDim Preserve sProjects(sUBound)
            sProjects(sUBound) = "template_help system"
        End If

        If System.IO.Directory.Exists(strProjectsPath & "template_knowledgebase") Then
            sUBound = UBound(sProjects, 1) + 1
            ReDim Preserve sProjects(sUBound)
            sProjects(sUBound) = "template_knowledgebase"
        End If

        di = New DirectoryInfo(strProjectsPath)

        For Each dir In di.GetDirectories("template_*")
            ' Right(name, Len - 9) drops the nine-character template_ prefix. For example,
            ' template_faq has length 12, and Right keeps the last 3 characters, giving faq.
            sProject = Microsoft.VisualBasic.Right(dir.Name, Len(dir.Name) - 9)

            If UCase(sProject) <> "HELP SYSTEM" And UCase(sProject) <> "KNOWLEDGEBASE" Then
                sUBound = UBound(sProjects, 1) + 1
                ReDim Preserve sProjects(sUBound)
                sProjects(sUBound) = dir.Name
            End If
        Next

        di = Nothing

        dir = Nothing

        ' The preview pane floats right of the table. The rows' mouseover handlers swap its image
        ' to each template's images/preview.png and back to a blank dot on mouseout. sHTML starts
        ' as Nothing, which concatenation treats as empty.
        If Not isMobileBrowser() Then
            sHTML = sHTML & "<div style=""float:right;padding-left:40px;width:440px;height:265px""><img id=""imgCreateProjectPreview"" src=""images/dot.gif"" style=""border:1px solid #dddddd;width:400px;height:265px""/></div>"
        End If
        sHTML = sHTML & "<table cellpadding=""0"" cellspacing=""0"">"

        For i As Integer = 1 To UBound(sProjects, 1)
            sPath = sProjects(i)
            sProject = Microsoft.VisualBasic.Right(sPath, Len(sPath) - 9)
            ' The URL starts with ../ because this page sits one folder below the project and
            ' template folders.
            sPicture = "../" & sPath & "/images/ProjectIcon.png"

            ' Outside hosted mode, a click either shows an edition-limit alert or calls the client
            ' ShowAddForm with the template folder and a title. Lite and Standard stop at 5
            ' non-template projects and Professional at 10; any other edition, including none, has
            ' no limit here. For example, Standard with 5 projects gets the alert, while 4 opens
            ' the form.
            If UCase(Application("AppName")) <> "SOLVEFEN.COM" Then
                If UCase("" & Session("appedition")) = "LITE EDITION" And iProjectTotal >= 5 Then
                    sOnClickAction = "onclick=""alert('The Lite edition allows up to 5 active projects. Please delete or archive a project before adding a new project.')"""
                ElseIf UCase("" & Session("appedition")) = "STANDARD EDITION" And iProjectTotal >= 5 Then
                    sOnClickAction = "onclick=""alert('The Standard edition allows up to 5 active projects. Please delete or archive a project before adding a new project.')"""
                ElseIf UCase("" & Session("appedition")) = "PROFESSIONAL EDITION" And iProjectTotal >= 10 Then
                    sOnClickAction = "onclick=""alert('The Professional edition allows up to 10 active projects. Please delete or archive a project before adding a new project.')"""
                Else
                    sOnClickAction = "onclick=""ShowAddForm('" & sPath & "','" & "Create " & sProject & "')"""
                End If
            Else

                'SOLVEFEN.COM
                If Session("hosted_account") = "" Then
                    sOpacity = "filter:progid:DXImageTransform.Microsoft.Alpha(opacity=50);-moz-opacity:0.50;opacity:.5;"
                    ' A signed-out hosted visitor gets an alert in place of the create form.
                    sOnClickAction = "onclick=""alert('You must be signed in to create a new project.')"""
                Else

                    sOnClickAction = "onclick=""ShowAddForm('" & sPath & "','" & "Create " & sProject & "')"""

                End If
            End If

            If Not isMobileBrowser() Then
                ' On mobile sMouseOver is never assigned, so it stays Nothing and adds nothing to
                ' the cell markup.
                sMouseOver = " onmouseover=""document.getElementById('imgCreateProjectPreview').src='../" & sPath & "/images/preview.png'"" onmouseout=""document.getElementById('imgCreateProjectPreview').src='images/dot.gif'"" "
            End If

            ' Each template must have the metadata text file in its data folder. Its whole text is
            ' inserted unescaped as the row summary, and a template without it stops this method
            ' with the reader's exception.
            obj_StreamMeta = New System.IO.StreamReader(strProjectsPath & sPath & "\data\solvefen6.txt")
            sDescription = obj_StreamMeta.ReadToEnd()
            obj_StreamMeta.Close()

            sHTML = sHTML & "<tr class=""trProjectRow"">"
            sHTML = sHTML & "<td style=""width:52px;border-bottom:1px solid #e3e3e3;padding-left:10px""><img src=""" & sPicture & """ style=""width:36px;height:36px;""></td>"
            sHTML = sHTML & "<td valign=""top"" style=""border-bottom:1px solid #e3e3e3;padding-top:10px;padding-bottom:10px;padding-right:10px"" " & sOnClickAction & sMouseOver & "><div class=""CreateProjectRow"">Create " & sProject & "</div><div class=""CreateProjectRowSummary"">" & sDescription & "</div></td>"
            sHTML = sHTML & "</tr>"
        Next

        sHTML = sHTML & "</table>"

        divCreateList.InnerHtml = sHTML

        ' Showing the create list and hiding the project list makes the two panels act as one
        ' tabbed area.
        divCreateList.Style("display") = ""

        divProjectList.Style("display") = "none"

    End Sub
    ''' <summary>
    ''' The link offers to set a password when none is stored and to remove it otherwise. Each
    ''' choice wires a different client function.
    ''' </summary>
    Public Sub ShowPasswordLink()
        If Session("ManageProjectsPassword") = "" Then
            lnkPasswordProtect.InnerHtml = "Password Protect this Form"
            lnkPasswordProtect.Attributes("onclick") = "ShowAppPasswordPrompt()"
        Else
            lnkPasswordProtect.InnerHtml = "Remove Form Password"
            lnkPasswordProtect.Attributes("onclick") = "RemoveFormPassword()"
        End If

    End Sub
    ''' <summary>
    ''' The prompt and the main content swap visibility. btnPasswordOK_Click swaps them back before
    ''' rebuilding.
    ''' </summary>
    Public Sub DisplayPasswordPrompt()

        divPasswordPromptHTML.Style("display") = ""
        divContent.Style("display") = "none"

    End Sub
    ''' <summary>
    ''' Scans each folder under the projects path, decides whether the current user may see it, and
    ''' loads one row per project into a DataTable bound to the Telerik grid, newest first. In
    ''' hosted mode one application-database connection is opened up front, shared with
    ''' GetHostedProjectInfo for every folder and closed after the loop. The method also refreshes
    ''' each listed project's default.aspx, reselects the chosen row, caps the Recent tab and falls
    ''' back to the New tab when nothing is listed.
    ''' </summary>
    Public Sub DisplayProjectList()

        Dim objDb As SqlCeConnection = Nothing
        Dim objDT As New System.Data.DataSet, objTable As New DataTable, dtCreated, dtModified As DateTime
        Dim bHosted As Boolean = False, sProjectSize, sPageCount As String
        Dim strProject, strStatus As String
        Dim sIcon, sHostedEmail As String, sSourceTemplate As String
        Dim sStorageBar As String
        Dim sEnginePath As String
        Dim strProjectsPath As String

        Dim iProjectCount As Integer

        ' sRow holds nine cells to match the nine table columns.
        Dim sRow(8) As String

        Dim bExists As Boolean, sLockIcon As String
        sSourceTemplate = ""
        objDb = Nothing

        sEnginePath = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        strProjectsPath = GetProjectsPath(Request)

        If UCase(Application("AppName")) = "SOLVEFEN.COM" Then
            ' Opened only in hosted mode, since only GetHostedProjectInfo uses it. The Close after
            ' the loop is guarded by the same test.
            objDb = New SqlCeConnection("Data Source = " & sEnginePath & "config\Application.sdf")
            objDb.Open()
        End If

        Dim di As DirectoryInfo = New DirectoryInfo(strProjectsPath)
        Dim subdirs() As DirectoryInfo

        Dim dir As DirectoryInfo

        ' Instantiate the DataTable.
        objTable.Columns.Add("icon")
        ' Rows are added from an array by position, so this column order must match the dirStrings
        ' indexes. The grid code below also looks columns up by these names.
        objTable.Columns.Add("projects")
        objTable.Columns.Add("project_size")
        objTable.Columns.Add("page_count")
        ' Typing the date columns as DateTime lets the grid sort by date. The string values placed
        ' in dirStrings are converted back when each row is added.
        objTable.Columns.Add("date_created", System.Type.GetType("System.DateTime"))
        objTable.Columns.Add("date_modified", System.Type.GetType("System.DateTime"))
        objTable.Columns.Add("status")
        objTable.Columns.Add("hostedemail")
        objTable.Columns.Add("hostedstatus")

        subdirs = di.GetDirectories
        For Each dir In subdirs
            strProject = dir.Name
            bExists = False

            ' A non-template folder with data\project.sdf is listed, except that in hosted mode it
            ' is listed only when GetHostedProjectInfo says it belongs to this account or the user
            ' is admin. A folder with only data\project.dat is always listed locally. In hosted
            ' mode it is listed only when the first line of data\projectAccount.txt names the
            ' signed-in account, compared without case.
            If UCase(Microsoft.VisualBasic.Left(strProject, 9)) <> "TEMPLATE_" Then
                If System.IO.File.Exists(strProjectsPath & strProject & "\data\project.sdf") Then
                    bExists = True
                    Try
                        If UCase(Application("AppName")) = "SOLVEFEN.COM" Then

                            GetHostedProjectInfo(strProjectsPath & strProject & "\", bHosted, strStatus, sHostedEmail, sStorageBar, sSourceTemplate, objDb)
                            bExists = bHosted
                        Else

                            ' The file's last-write time is saved before GetProjectInfo reads the
                            ' database and restored afterward, so listing a project leaves its
                            ' Modified column and its place in the newest-first sort unchanged.
                            dtModified = System.IO.File.GetLastWriteTime(strProjectsPath & strProject & "\data\project.sdf")
                            GetProjectInfo(strProjectsPath & strProject & "\", sSourceTemplate)
                            System.IO.File.SetLastWriteTime(strProjectsPath & strProject & "\data\project.sdf", dtModified)

                        End If

                    Catch ex As Exception
                        ' A project whose information can't be read is dropped from the list
                        ' instead of failing the whole page.
                        bExists = False

                    End Try
                Else

                    If System.IO.File.Exists(strProjectsPath & strProject & "\data\project.dat") Then
                        If UCase(Application("AppName")) = "SOLVEFEN.COM" Then

                            If System.IO.File.Exists(strProjectsPath & strProject & "\data\projectAccount.txt") Then

                                Dim obj_Stream As New System.IO.StreamReader(strProjectsPath & strProject & "\data\projectAccount.txt")

                                Dim accountname As String

                                accountname = obj_Stream.ReadLine()
                                obj_Stream.Close()

                                If UCase(accountname) = UCase(Session("hosted_account")) Then
                                    bExists = True
                                End If
                            End If
                        Else
                            bExists = True
                        End If
                    End If
                End If
            End If

            If bExists Then

                iProjectCount = iProjectCount + 1

                'Get project details
                sProjectSize = ""
                sPageCount = ""

                ' Fills the created and modified times, plus size and page count in detailed view,
                ' through ByRef arguments.
                GetProjectDetails(strProject, strProjectsPath & strProject & "\", sProjectSize, sPageCount, dtCreated, dtModified)

                ' From here on bExists is reused to mean the project holds data\locked.txt, which
                ' shows as a lock icon.
                bExists = System.IO.File.Exists(strProjectsPath & dir.Name & "\data\locked.txt")

                If System.IO.File.Exists(strProjectsPath & strProject & "\images\ProjectIcon.png") Then
                    sIcon = "<img src=""../" & strProject & "/images/ProjectIcon.png"" style=""width:32px;height:32px"" />"
                Else
                    sIcon = "<img src=""images/ProjectIcon.png"" style=""width:32px;height:32px"" />"
                End If

                ' A project without the metadata text file that DisplayCreateList reads as a
                ' template summary gets the upgrade icon in place of its own.
                If Not System.IO.File.Exists(strProjectsPath & strProject & "\data\solvefen6.txt") Then
                    'Check if upgrade is required
                    sIcon = "<img src=""images/upgrade_icon.png"" style=""width:32px;height:32px"" />"
                End If

                If bExists Then
                    sLockIcon = "<img src=""images/projectlock.png""/>"
                Else
                    sLockIcon = ""
                End If

                ' The index order matches the table columns: icon, name, size, page count,
                ' created, modified, lock icon in the status column, owning account, hosted
                ' status. Assigning the array to sRow only points sRow at it.
                Dim dirStrings(8) As String

                dirStrings(0) = sIcon
                dirStrings(1) = strProject
                dirStrings(2) = sProjectSize
                dirStrings(3) = sPageCount
                dirStrings(4) = dtCreated
                dirStrings(5) = dtModified
                dirStrings(6) = sLockIcon
                dirStrings(7) = sHostedEmail
                dirStrings(8) = strStatus

                sRow = dirStrings

                ' Insert the relevant items.
                objTable.Rows.Add(sRow)

                'Copy default_project into the project.
                Dim fiFile1 As New System.IO.FileInfo(sEnginePath & "default_project.aspx")
                Dim fiFile2 As New System.IO.FileInfo(strProjectsPath & dir.Name & "\default.aspx")

                ' The engine's default_project.aspx is copied over the project's default.aspx
                ' whenever their write times differ in either direction. A missing target reports
                ' a placeholder time that differs, so the file is created.
                If Not (fiFile1.LastWriteTime = fiFile2.LastWriteTime) Then

                    fiFile1.CopyTo((strProjectsPath & dir.Name & "\default.aspx"), True)

                End If
            End If

        Next

        di = Nothing
        dir = Nothing

        ' Add the tables to the collection.
        objDT.Tables.Add(objTable)

        ' Only admin sees the hosted-accounts panel. The shared connection closes here, after
        ' every folder has been read.
        If UCase(Application("AppName")) = "SOLVEFEN.COM" Then
            If UCase(Session("hosted_account")) = "ADMIN" Then
                divShowHostedAccounts.Style("display") = ""
            Else
                divShowHostedAccounts.Style("display") = "none"
            End If

            objDb.Close()
        End If

        ' The link text doubles as the detail state. While it offers Show More Detail, the grid is
        ' compact: size, page count and dates are hidden, the hosted status shows in hosted mode,
        ' and the account column shows only for admin. In detailed view the four data columns show
        ' and both hosted columns are hidden.
        If lnkShowMoreDetail.Text = "Show More Detail" Then

            grid_projects.MasterTableView.GetColumn("project_size").Visible = False
            grid_projects.MasterTableView.GetColumn("page_count").Visible = False
            grid_projects.MasterTableView.GetColumn("date_created").Visible = False
            grid_projects.MasterTableView.GetColumn("date_modified").Visible = False
            If UCase(Application("AppName")) = "SOLVEFEN.COM" Then

                If UCase(Session("hosted_account")) = "ADMIN" Then
                    grid_projects.MasterTableView.GetColumn("hostedemail").Visible = True
                    grid_projects.MasterTableView.GetColumn("hostedstatus").Visible = True

                Else
                    grid_projects.MasterTableView.GetColumn("hostedemail").Visible = False
                    grid_projects.MasterTableView.GetColumn("hostedstatus").Visible = True
                End If
            Else
                grid_projects.MasterTableView.GetColumn("hostedemail").Visible = False
                grid_projects.MasterTableView.GetColumn("hostedstatus").Visible = False

            End If
        Else
            grid_projects.MasterTableView.GetColumn("project_size").Visible = True
            grid_projects.MasterTableView.GetColumn("page_count").Visible = True
            grid_projects.MasterTableView.GetColumn("date_created").Visible = True
            grid_projects.MasterTableView.GetColumn("date_modified").Visible = True
            grid_projects.MasterTableView.GetColumn("hostedemail").Visible = False
            grid_projects.MasterTableView.GetColumn("hostedstatus").Visible = False

        End If

        grid_projects.DataSource = objDT

        ' Add sort expression
        Dim sortExpr As GridSortExpression = New GridSortExpression()
        ' A descending sort on date_modified, added before Rebind, lists the most recently changed
        ' project first.
        sortExpr.FieldName = "date_modified"
        sortExpr.SortOrder = GridSortOrder.Descending
        grid_projects.MasterTableView.SortExpressions.AddSortExpression(sortExpr)

        grid_projects.Rebind()

        Dim item As GridDataItem

        For Each item In grid_projects.MasterTableView.Items

            ' After Rebind each item's DataItem is a row of the table, so index 1 is the project
            ' name. The row matching Session("SelectedStartupProject"), which create, copy, rename
            ' and upload set, is selected, compared without case.
            If UCase(item.DataItem(1)) = UCase(Session("SelectedStartupProject")) Then

                item.Selected = True

            End If

        Next

        lnkShowMoreProjects.Style("display") = "none"

        Dim x As Integer

        For x = 0 To grid_projects.MasterTableView.Items.Count - 1

            ' On the Recent tab, rows from index 5 on are hidden in sorted order and the Show More
            ' Projects link appears. For example, with 8 projects rows 0 to 4 show and 5 to 7 are
            ' hidden.
            If x >= 5 And Session("StartupTab") = "recent" Then
                grid_projects.MasterTableView.Items(x).Visible = False
                lnkShowMoreProjects.Style("display") = ""
            End If

        Next


        ' An empty list on a first load, when the sign-in panel isn't showing, switches to the New
        ' tab with a welcome message. Otherwise the project list panel shows and the create list
        ' is hidden.
        If grid_projects.MasterTableView.Items.Count = 0 And divSignIn.Style("display") <> "" And Not Page.IsPostBack Then

            SelectTab("new")

            DisplayCreateList()

            divMessage.InnerHtml = "<br/><br/><span style=""color:#555555;font-size:16pt"">Welcome to SolveFen</span><br/><span style=""font-size:11pt;color:#555555"">Please use the links below to create a new help project.</span><br/><br/>"

        Else

            divCreateList.Style("display") = "none"

            divProjectList.Style("display") = ""

        End If

    End Sub
    ''' <summary>
    ''' Dates come from the file system's creation and last-write times of project.sdf, or of
    ''' project.dat when there is no .sdf. Size and page count are filled only in detailed view,
    ''' when the link reads Show Less Detail; otherwise those ByRef strings keep the empty values
    ''' DisplayProjectList passes in.
    ''' </summary>
    Public Sub GetProjectDetails(ByVal sProjectName As String, ByVal sProjectPath As String, ByRef sProjectSize As String, ByRef sPageCount As String, ByRef dtProjectCreated As DateTime, ByRef dtProjectModified As DateTime)

        If System.IO.File.Exists(sProjectPath & "data\project.sdf") Then
            dtProjectModified = System.IO.File.GetLastWriteTime(sProjectPath & "data\project.sdf")
            dtProjectCreated = System.IO.File.GetCreationTime(sProjectPath & "data\project.sdf")
        Else
            dtProjectModified = System.IO.File.GetLastWriteTime(sProjectPath & "data\project.dat")
            dtProjectCreated = System.IO.File.GetCreationTime(sProjectPath & "data\project.dat")
        End If

        If lnkShowMoreDetail.Text = "Show Less Detail" Then

            Dim dTotalFiles As Double

            dTotalFiles = GetFolderSize(sProjectPath)
            sProjectSize = dTotalFiles.ToString

            ' The page count is the number of rows in _HelpPages, and projects with only
            ' project.dat keep an empty count. The write time is captured before the query and
            ' restored after it, so counting pages doesn't make the project look recently edited.
            If System.IO.File.Exists(sProjectPath & "data\project.sdf") Then

                Dim dtFileModified As DateTime = System.IO.File.GetLastWriteTime(sProjectPath & "data\project.sdf")

                Dim objDb As SqlCeConnection = New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
                Dim strSQL As String, objCommand As SqlCeCommand, dataReader As SqlCeDataReader

                objDb.Open()

                strSQL = "SELECT Count(ID) AS pagecount FROM _HelpPages"
                objCommand = New SqlCeCommand(strSQL, objDb)
                dataReader = objCommand.ExecuteReader()
                ' COUNT always returns a single row, so one Read is enough.
                dataReader.Read()
                sPageCount = dataReader("pagecount")
                dataReader.Close()
                objCommand.Dispose()
                objDb.Close()

                System.IO.File.SetLastWriteTime(sProjectPath & "data\project.sdf", dtFileModified)

            End If

        End If

    End Sub
    ''' <summary>
    ''' Handles .dhc.zip uploads, in any case; other files are ignored by the empty Then branch. The
    ''' archive is saved in the root above _engine, a folder is chosen by _Misc.GetProjectName and
    ''' created, and the archive is extracted into it. The engine pages are copied in, the hosted
    ''' owner is recorded, the data file is touched so it sorts first, and the list is rebuilt with
    ''' the new project selected.
    ''' </summary>
    Protected Sub AsyncUpload1_FileUploaded(sender As Object, e As Telerik.Web.UI.FileUploadedEventArgs) Handles AsyncUpload1.FileUploaded

        Dim sPath As String

        Dim sEnginePath As String = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        ' The root is the engine path minus its last eight characters, the length of _engine\.
        ' This depends on the page living in a folder of that name; for example, C:\site\_engine\
        ' gives C:\site\.
        Dim sRootPath As String = Microsoft.VisualBasic.Left(sEnginePath, Len(sEnginePath) - Len("_engine\"))

        Dim sProjectArchive As String = e.File.GetName()

        If UCase(Microsoft.VisualBasic.Right(sProjectArchive, 8)) <> ".DHC.ZIP" Then

        Else

            sPath = sRootPath & sProjectArchive

            Try

                e.File.SaveAs(sPath)

                Dim sFolderPath As String = _Misc.GetProjectName(sPath)

                ' LastIndexOf is zero-based and Mid is one-based, so +2 starts just past the last
                ' backslash. For example, C:\site\MyProj has its last backslash at index 7, so Mid
                ' starts at 9 and returns MyProj.
                Dim strDefaultProjectName As String = Mid(sFolderPath, sFolderPath.LastIndexOf("\") + 2)

                System.IO.Directory.CreateDirectory(sFolderPath)

                'Extract the zip archive
                _Misc.ExtractArchive(sPath, sFolderPath)

                'Copy default_project into the project.
                System.IO.File.Copy(sEnginePath & "default_project.aspx", sFolderPath & "\default.aspx", True)

                'Copy the page.aspx file to the new project
                System.IO.File.Copy(sEnginePath & "page.aspx", sFolderPath & "\page.aspx", True)

                ' A project with project.sdf records its owner through RecordProjectEmail. An
                ' older project.dat project instead gets projectAccount.txt, whose first line
                ' DisplayProjectList reads back to decide who sees it.
                If UCase(Application("AppName")) = "SOLVEFEN.COM" And Session("hosted_account") <> "" Then

                    If System.IO.File.Exists(sFolderPath & "\data\project.sdf") Then
                        RecordProjectEmail(sFolderPath & "\", Session("hosted_account"))
                    Else

                        Dim objWriter As New System.IO.StreamWriter(sFolderPath & "\data\projectAccount.txt", False, System.Text.Encoding.UTF8)

                        objWriter.WriteLine(Session("hosted_account"))
                        objWriter.Close()

                    End If

                End If


                ' Setting the data file's time to now puts the upload at the top of the
                ' newest-first list. If neither data file exists, the call throws and the Catch
                ' shows the message.
                If System.IO.File.Exists(sFolderPath & "\data\project.dat") Then
                    System.IO.File.SetLastWriteTime(sFolderPath & "\data\project.dat", Now)
                Else
                    System.IO.File.SetLastWriteTime(sFolderPath & "\data\project.sdf", Now)

                End If

                Session("SelectedStartupProject") = strDefaultProjectName

                DisplayProjectList()

            Catch x As Exception
                ' Any failure only reports its message. The saved archive and anything already
                ' extracted stay on disk.
                divMessage.InnerHtml = "Error: " & x.Message

            End Try
        End If

    End Sub
    Private Sub btnDeleteProject_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDeleteProject.Click

        ' Without a selected row, nothing happens.
        If grid_projects.SelectedItems.Count > 0 Then DeleteProject()

    End Sub
    Public Sub DeleteProject()
        Dim sErr As String
        ' The project name is read from the cell at index 3 of the first selected row, so this
        ' depends on the grid's column layout.
        Dim sProjectName As String = grid_projects.SelectedItems.Item(0).Cells(3).Text
        Dim strProjectsPath As String = GetProjectsPath(Request)

        sErr = Nothing

        ' sErr starts as Nothing, which compares equal to "". If the folder is missing, nothing is
        ' deleted and the form is simply rebuilt.
        If sErr = "" And System.IO.Directory.Exists(strProjectsPath & sProjectName) = True Then
            Try
                If System.IO.File.Exists(strProjectsPath & sProjectName & "\data\project.sdf") Then
                    ' The database file is removed first, then the whole folder recursively. Any
                    ' exception, such as a file still held open, becomes the overlay message.
                    System.IO.File.Delete(strProjectsPath & sProjectName & "\data\project.sdf")
                End If
                System.IO.Directory.Delete(strProjectsPath & sProjectName, True)

            Catch Ex As Exception
                sErr = "<font size=3>Error: Cannot delete folder '" & sProjectName & "'.</font><br><br>Error: " & Ex.Message

            End Try
        End If

        If sErr <> "" Then
            ' The overlay's OK button only hides it on the client, and no postback follows.
            divLoadMsg.InnerHtml = sErr & "<br/><br/><input type=""button"" style=""width:80px;height:30px"" value=""OK"" onclick=""document.getElementById('divtransparency').style.display='none'""/>"
            divtransparency.Style("display") = ""
        Else
            LoadStartupForm()
        End If
    End Sub
    ''' <summary>
    ''' Checks the new name, refuses when the project's database can't be opened exclusively, then
    ''' moves the folder. Errors show in the overlay. On success the new name becomes the selected
    ''' project and the list is rebuilt.
    ''' </summary>
    Public Sub RenameProject(ByVal sProject_From As String, ByVal sProject_To As String)
        Dim sErr As String

        Dim sEnginePath As String = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        Dim sRootPath As String = Microsoft.VisualBasic.Left(sEnginePath, Len(sEnginePath) - Len("_engine\"))

        sErr = ValidateProjectName(sProject_To, sRootPath & sProject_To)

        ' This message replaces any validation message, and because it is still non-empty the move
        ' is skipped.
        If FileInUse(sRootPath & sProject_From & "\data\project.sdf") Then sErr = "Error - Database file in use: " & sRootPath & sProject_From & "\data\project.sdf"

        If sErr = "" Then
            Try
                My.Computer.FileSystem.MoveDirectory(sRootPath & sProject_From, sRootPath & sProject_To)

            Catch Ex As Exception
                sErr = "Error: Cannot rename the project '" & sProject_From & "'.<br><br>Error: " & Ex.Message

            End Try
        End If

        If sErr <> "" Then
            divLoadMsg.InnerHtml = sErr & "<br/><br/><input type=""button"" style=""width:80px;height:30px"" value=""OK"" onclick=""document.getElementById('divtransparency').style.display='none'""/>"
            divtransparency.Style("display") = ""

        Else
            Session("SelectedStartupProject") = sProject_To
            DisplayProjectList()
        End If

    End Sub
    ''' <summary>
    ''' Tries to open the file for read and write with FileShare.None, and any exception counts as
    ''' in use. The Using block releases the handle at once. A missing file leaves the default
    ''' False, so projects without project.sdf pass.
    ''' </summary>
    Public Function FileInUse(ByVal sFile As String) As Boolean
        Dim bInUse As Boolean = False

        If System.IO.File.Exists(sFile) Then
            Try
                Using objStream As New FileStream(sFile, FileMode.Open, _
                        FileAccess.ReadWrite, FileShare.None)
                    FileInUse = False
                End Using
            Catch
                FileInUse = True ' file is open or locked by another process
            End Try
        End If

    End Function
    ''' <summary>
    ''' Serves both New and Copy: sProject_From is a template folder or an existing project, both
    ''' under the root. After name validation and, in hosted mode, the subscription limit, the
    ''' source is copied when it exists, the engine pages are added and the data file is touched.
    ''' The hosted owner is recorded, then a copy rebuilds the list while a new project opens in the
    ''' whole window.
    ''' </summary>
    Public Sub CreateProject(ByVal sProject_From As String, ByVal sProject_To As String, ByVal bNew As Boolean)
        Dim sErr As String

        Dim sEnginePath As String = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)

        Dim sRootPath As String = Microsoft.VisualBasic.Left(sEnginePath, Len(sEnginePath) - Len("_engine\"))

        sErr = ValidateProjectName(sProject_To, sRootPath & sProject_To)

        If UCase(Application("AppName")) = "SOLVEFEN.COM" And sErr = "" Then
            sErr = CheckHostedProjectLimit()
        End If

        If sErr <> "" Then
            divLoadMsg.InnerHtml = sErr & "<br/><br/><input type=""button"" style=""width:80px;height:30px"" value=""OK"" onclick=""document.getElementById('divtransparency').style.display='none'""/>"
            divtransparency.Style("display") = ""
        Else

            'Check if source folder exists
            Dim di_Folder As New IO.DirectoryInfo(sRootPath & sProject_From)

            If di_Folder.Exists Then

                CopyDirectory(sRootPath & sProject_From, sRootPath & sProject_To)

            End If

            'Copy default_project into the project.
            System.IO.File.Copy(sEnginePath & "default_project.aspx", sRootPath & sProject_To & "\default.aspx", True)

            'Copy the page.aspx file to the new project
            System.IO.File.Copy(sEnginePath & "page.aspx", sRootPath & sProject_To & "\page.aspx", True)

            ' Touching project.sdf sorts the new project first. This requires the copied folder to
            ' contain data\project.sdf.
            System.IO.File.SetLastWriteTime(sRootPath & sProject_To & "\data\project.sdf", DateTime.Now)

            ' Hosted mode returns to Open and local installs to Recent, the same tabs
            ' LoadStartupForm starts on.
            If UCase(Application("AppName")) = "SOLVEFEN.COM" Then
                RecordProjectEmail(sRootPath & sProject_To & "\", Session("hosted_account"))

                SelectTab("open")
            Else
                SelectTab("recent")
            End If

            Session("SelectedStartupProject") = sProject_To

            If Not bNew Then

                DisplayProjectList()

            Else
                'Open the project
                divtransparency.Style("display") = ""

                ' The startup script sets a wait cursor, shows the overlay and opens the project's
                ' default.aspx with username=admin in the top window. The fixed key means a second
                ' registration in the same request is ignored.
                Dim s As String = "<SCRIPT type='text/javascript'>"
                s = s & "document.body.style.cursor = 'wait';"
                s = s & "document.getElementById('divtransparency').style.display='';"
                s = s & "window.open(""../" & sProject_To & "/default.aspx?username=admin"", ""_top"");"
                s = s & "</Script>"
                ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", s)

            End If

        End If

    End Sub
    ''' <summary>
    ''' Returns Nothing when another project is allowed, which callers treat as "", or a message
    ''' naming the limit. Limits by hosted edition are Enterprise 10, Professional 5, Standard 2,
    ''' Lite 2 and anything else 10. Admin and signed-out users are never limited here. The count is
    ''' the number of items the grid holds at this point; for example, Professional with 5 items is
    ''' refused.
    ''' </summary>
    Public Function CheckHostedProjectLimit() As String
        Dim iLimit As Integer
        Dim sEnginePath As String = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        Dim iExpiredProjects As Integer
        Dim sAccountExpiry As String
        Dim sAccountEdit As String

        GetAccountInfo(sEnginePath, Session("hosted_account"), iExpiredProjects, sAccountExpiry, sAccountEdit)

        If UCase(sAccountEdit) = "ENTERPRISE EDITION" Then
            iLimit = 10
        ElseIf UCase(sAccountEdit) = "PROFESSIONAL EDITION" Then
            iLimit = 5
        ElseIf UCase(sAccountEdit) = "STANDARD EDITION" Then
            iLimit = 2
        ElseIf UCase(sAccountEdit) = "LITE EDITION" Then
            iLimit = 2
        Else
            iLimit = 10
        End If

        If UCase(Session("hosted_account")) <> "ADMIN" And Session("hosted_account") <> "" Then

            If grid_projects.MasterTableView.Items.Count >= iLimit Then
                CheckHostedProjectLimit = "Your subscription allows " & iLimit & " projects."
            End If
        End If

    End Function
    Private Sub btnCreateProject_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCreateProject.Click

        Dim sCreate_To As String = txtCreateProjectName.Text

        ' txtTemplate carries the template folder the client chose, and passing True opens the
        ' project after it is created.
        Dim sCreate_From As String = txtTemplate.Value

        CreateProject(sCreate_From, sCreate_To, True)

    End Sub
    Protected Sub btnRenameProject_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRenameProject.Click

        If grid_projects.SelectedItems.Count > 0 Then
            ' The source name comes from the selected row's cell at index 3, as in DeleteProject.
            Dim sProject_From As String = grid_projects.SelectedItems.Item(0).Cells(3).Text

            Dim sProject_To As String = txtRenameTo.Text

            RenameProject(sProject_From, sProject_To)
        End If
    End Sub
    Private Sub btnCopyProject_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCopyProject.Click

        Dim sEnginePath As String = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        Dim strProjectsPath As String = GetProjectsPath(Request)
        If grid_projects.SelectedItems.Count = 0 Then Exit Sub

        ' Copying reuses CreateProject with bNew False, so the list is rebuilt instead of the
        ' project opening.
        Dim sCopy_From As String = grid_projects.SelectedItems.Item(0).Cells(3).Text

        Dim sCopy_To As String = txtCopyTo.Text

        CreateProject(sCopy_From, sCopy_To, False)

    End Sub
    ''' <summary>
    ''' Returns an error message, or Nothing when the name is accepted. The checks run in order and
    ''' the first match sets the message. The final loop over character codes 127 to 255 runs
    ''' regardless and overrides any earlier message when such a character appears. Hosted names are
    ''' capped at 40 characters and others at 200, so a 41-character hosted name gets the 40
    ''' message. A folder that already exists at sProjectPath is refused.
    ''' </summary>
    Public Function ValidateProjectName(ByVal sProjectName As String, ByVal sProjectPath As String) As String
        Dim i As Integer

        ' Blank names and the exact text template_, trimmed and in any case, are refused.
        If Trim(sProjectName) = "" Or Trim(UCase(sProjectName)) = "TEMPLATE_" Then
            ValidateProjectName = "The project name '" & sProjectName & "' is not valid."
        ElseIf InStr(sProjectName, "<", CompareMethod.Text) > 0 Then
            ValidateProjectName = "The project name cannot contain the < character."
        ElseIf InStr(sProjectName, ">", CompareMethod.Text) > 0 Then
            ValidateProjectName = "The project name cannot contain the > character."
        ElseIf InStr(sProjectName, "?", CompareMethod.Text) > 0 Then
            ValidateProjectName = "The project name cannot contain the ? character."
        ElseIf InStr(sProjectName, ".", CompareMethod.Text) > 0 Then
            ValidateProjectName = "The project name cannot contain the . character."
        ElseIf InStr(sProjectName, "/", CompareMethod.Text) > 0 Then
            ValidateProjectName = "The project name cannot contain the / character."
        ElseIf InStr(sProjectName, "`", CompareMethod.Text) > 0 Then
            ValidateProjectName = "The project name cannot contain the ` character."
        ElseIf InStr(sProjectName, "#", CompareMethod.Text) > 0 Then
            ValidateProjectName = "The project name cannot contain the # character."
        ElseIf InStr(sProjectName, "%", CompareMethod.Text) > 0 Then
            ValidateProjectName = "The project name cannot contain the % character."
        ElseIf InStr(sProjectName, "^", CompareMethod.Text) > 0 Then
            ValidateProjectName = "The project name cannot contain the ^ character."
        ElseIf InStr(sProjectName, "&", CompareMethod.Text) > 0 Then
            ValidateProjectName = "The project name cannot contain the & character."
        ElseIf InStr(sProjectName, "*", CompareMethod.Text) > 0 Then
            ValidateProjectName = "The project name cannot contain the * character."
        ElseIf InStr(sProjectName, "+", CompareMethod.Text) > 0 Then
            ValidateProjectName = "The project name cannot contain the + character."
        ElseIf InStr(sProjectName, "{", CompareMethod.Text) > 0 Then
            ValidateProjectName = "The project name cannot contain the { character."
        ElseIf InStr(sProjectName, "}", CompareMethod.Text) > 0 Then
            ValidateProjectName = "The project name cannot contain the } character."
        ElseIf InStr(sProjectName, "[", CompareMethod.Text) > 0 Then
            ValidateProjectName = "The project name cannot contain the [ character."
        ElseIf InStr(sProjectName, "]", CompareMethod.Text) > 0 Then
            ValidateProjectName = "The project name cannot contain the ] character."
        ElseIf InStr(sProjectName, "\", CompareMethod.Text) > 0 Then
            ValidateProjectName = "The project name cannot contain the \\ character."
        ElseIf InStr(sProjectName, "|", CompareMethod.Text) > 0 Then
            ValidateProjectName = "The project name cannot contain the | character."
        ElseIf InStr(sProjectName, "'", CompareMethod.Text) > 0 Then
            ValidateProjectName = "The project name cannot contain the ' character."
        ElseIf InStr(sProjectName, ":", CompareMethod.Text) > 0 Then
            ValidateProjectName = "The project name cannot contain the : character."
        ElseIf InStr(sProjectName, ";", CompareMethod.Text) > 0 Then
            ValidateProjectName = "The project name cannot contain the ; character."
        ElseIf InStr(sProjectName, Chr(34), CompareMethod.Text) > 0 Then
            ValidateProjectName = "The project name cannot contain double quotes."
        ElseIf sProjectName.Length > 40 And UCase(Application("AppName")) = "SOLVEFEN.COM" Then
            ValidateProjectName = "The project name cannot be longer than 40 characters."
        ElseIf sProjectName.Length > 200 Then
            ValidateProjectName = "The project name cannot be longer than 200 characters."
        ElseIf System.IO.Directory.Exists(sProjectPath) Then
            ValidateProjectName = "The project '" & sProjectName & "' exists. Please choose another name."
        End If

        For i = 127 To 255
            If InStr(sProjectName, Chr(i), CompareMethod.Binary) > 0 Then ValidateProjectName = "The project name cannot contain the character: " & Chr(i)
        Next

    End Function
    ''' <summary>
    ''' Reads the value of the Manage Projects Password row in _ApplicationProperties. With no row,
    ''' or a null value, it returns "", which the page treats as no password. A fresh connection is
    ''' opened on each call.
    ''' </summary>
    Public Function GetManageProjectsPassword(ByVal sEnginePath As String) As String

        Dim objDb As SqlCeConnection = Nothing, strSql As String
        Dim objCommand As SqlCeCommand, objTable As SqlCeDataReader
        Dim sAssignedPassword As String = ""

        objDb = New SqlCeConnection("Data Source = " & sEnginePath & "config\Application.sdf")
        objDb.Open()
        strSql = "Select * from [_ApplicationProperties] where [name] = 'Manage Projects Password'"
        objCommand = New SqlCeCommand(strSql, objDb)
        objTable = objCommand.ExecuteReader()

        If objTable.Read() Then
            sAssignedPassword = "" & objTable("value")
        End If

        objTable.Close()
        objCommand.Dispose()
        objDb.Close()

        Return sAssignedPassword

    End Function
    Private Sub btnPasswordOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPasswordOK.Click

        ' Whatever was typed is stored. LoadStartupForm then compares it with the stored password
        ' and shows the prompt again on a mismatch.
        Session("AppPasswordEntered") = txtManageProjectsPassword.Text

        divPasswordPromptHTML.Style("display") = "none"

        divContent.Style("display") = ""

        divMessage.InnerHtml = ""

        LoadStartupForm()

        ' This runs after the form is built, so it only restyles the tab links and records Open
        ' for later builds.
        SelectTab("open")

    End Sub
    Private Sub btnAssignPassword_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAssignPassword.Click
        AssignAppPassword(txtAssignPassword.Text)
    End Sub
    Private Sub btnRemovePassword_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRemovePassword.Click
        ' An empty password removes protection, since an empty stored value passes every check.
        AssignAppPassword("")
    End Sub
    ''' <summary>
    ''' The match check reads the form fields, not sPassword, so removal also needs the two assign
    ''' boxes to be equal, as they are when both are blank. The setting is replaced by deleting any
    ''' existing row and inserting a new one. Both session values get the new password, so the
    ''' current user isn't prompted.
    ''' </summary>
    Public Sub AssignAppPassword(ByVal sPassword As String)
        Dim objDb As SqlCeConnection = Nothing, strSql As String, objCommand As SqlCeCommand

        Dim sEnginePath As String = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)

        If txtAssignPassword.Text <> txtAssignPassword_confirm.Text Then
            divMessage.InnerHtml = "<img src=""images/error.png"">&nbsp;<span style=""color:white;"">The passwords do not match</span>"
            Exit Sub
        End If

        objDb = New SqlCeConnection("Data Source = " & sEnginePath & "config\Application.sdf")
        objDb.Open()

        strSql = "DELETE from [_ApplicationProperties] where [name] = 'Manage Projects Password'"
        objCommand = New SqlCeCommand(strSql, objDb)
        objCommand.ExecuteNonQuery()
        objCommand.Dispose()

        strSql = "INSERT INTO [_ApplicationProperties] ([name],[value]) VALUES ('Manage Projects Password', @Value)"
        objCommand = New SqlCeCommand(strSql, objDb)
        objCommand.Parameters.Add("@Value", SqlDbType.NVarChar).Value = sPassword
        objCommand.ExecuteNonQuery()
        objCommand.Dispose()

        objDb.Close()

        Session("ManageProjectsPassword") = sPassword

        Session("AppPasswordEntered") = sPassword

        ShowPasswordLink()

    End Sub
    ''' <summary>
    ''' Any header sort click rebuilds the page through LoadStartupForm, whose DisplayProjectList
    ''' rebinds the grid with its date sort.
    ''' </summary>
    Private Sub grid_projects_SortCommand(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridSortCommandEventArgs) Handles grid_projects.SortCommand

        LoadStartupForm()

    End Sub
    ''' <summary>
    ''' Looks the account up by name through a parameter. A stored password starting with # has the
    ''' marker stripped and the rest passed through base64Decode, matching the form that sign-up and
    ''' password change write. The comparison with the entry is case-sensitive. A match stores the
    ''' account in session, issues a 30-day HostedLogin cookie and rebuilds the page. Empty names
    ''' and names containing a double quote return without a message.
    ''' </summary>
    Private Sub SignIn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SignIn.Click
        Dim bMatch As Boolean = False, bPasswordMatch As Boolean = False

        Dim objDb As SqlCeConnection = Nothing, objCommand As SqlCeCommand, objTable As SqlCeDataReader
        Dim strPassword, strDate As String

        If txtSigninAccountName.Text = "" Then
            Exit Sub
        ElseIf InStr(txtSigninAccountName.Text, Chr(34), CompareMethod.Binary) > 0 Then
            'Invalid character
            Exit Sub
        End If

        Dim sEnginePath As String = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)

        objDb = New SqlCeConnection("Data Source = " & sEnginePath & "config\Application.sdf")

        objDb.Open()

        objCommand = objDb.CreateCommand
        objCommand.CommandText = "Select * from [_Accounts] where [accountname] = @AccountName"

        objCommand.Parameters.Add("@AccountName", SqlDbType.NVarChar).Value = txtSigninAccountName.Text
        objCommand.Prepare()


        objTable = objCommand.ExecuteReader()

        ' Because bMatch is set before the lookup, only bPasswordMatch decides the result.
        bMatch = True

        If objTable.Read() Then
            strPassword = "" & objTable("password")

            If strPassword <> "" Then
                If Left(strPassword, 1) = "#" Then
                    strPassword = Mid(strPassword, 2)

                    strPassword = base64Decode(strPassword)
                End If
            End If

            If txtSigninPassword.Text = strPassword Then
                bPasswordMatch = True
            End If
        End If

        objTable.Close()
        objCommand.Dispose()
        objDb.Close()

        If bMatch And bPasswordMatch Then
            Session("hosted_account") = txtSigninAccountName.Text

            Response.Cookies("HostedLogin").Value = CreateHostedLoginValue(txtSigninAccountName.Text)
            Response.Cookies("HostedLogin").Expires = DateTime.Now.AddDays(30)

            LoadStartupForm()
        Else
            divLoginError.InnerHtml = "<br><img src=""images/warning_icon.png"" align=""left"" style=""padding-right:4px""/>The username or password are not valid."
        End If
    End Sub
    Private Function CreateHostedLoginValue(ByVal sAccountName As String) As String
        ' The ticket is version 1, persistent and valid for 30 days. It is encrypted with the
        ' site's forms-authentication settings, and GetHostedLoginName reverses it.
        Dim objTicket As New FormsAuthenticationTicket(1, sAccountName, DateTime.Now, DateTime.Now.AddDays(30), True, "")
        Return FormsAuthentication.Encrypt(objTicket)
    End Function
    ''' <summary>
    ''' A decrypt failure, a null ticket or an expired ticket all yield "", the same value the page
    ''' uses for signed out.
    ''' </summary>
    Private Function GetHostedLoginName(ByVal sCookieValue As String) As String
        Try
            Dim objTicket As FormsAuthenticationTicket = FormsAuthentication.Decrypt(sCookieValue)
            If objTicket IsNot Nothing AndAlso Not objTicket.Expired Then
                Return objTicket.Name
            End If
        Catch
        End Try
        Return ""
    End Function
    Public Sub SignOut()
        Session("hosted_account") = ""
        divMessage.InnerHtml = ""

        ' An expired response cookie tells the browser to drop it. Blanking the request cookie's
        ' value makes the LoadStartupForm call in this same request restore nothing, since an
        ' empty value can't be decrypted.
        Response.Cookies("HostedLogin").Expires = DateTime.Now.AddDays(-1)
        Request.Cookies("HostedLogin").Value = ""

        LoadStartupForm()
    End Sub
    ''' <summary>
    ''' Validates the sign-up fields in sequence, and each later failing check overwrites sErr, so
    ''' the last failure's message is the one shown. If the account name, taken from the email
    ''' field, is free, the account is inserted with the password stored as # plus base64Encode of
    ''' it. The user is signed in with the same cookie as SignIn, the welcome mail is sent and the
    ''' page rebuilt.
    ''' </summary>
    Private Sub btnCreateAccount_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCreateAccount.Click
        Dim objDb As SqlCeConnection = Nothing, strSql As String, objCommand As SqlCeCommand, objTable As SqlCeDataReader
        Dim strPassword, strEmail, strName, strCompany, sErr As String

        Dim sEnginePath As String = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)

        If Trim(txtSignupEmail.Text) = "" Then
            sErr = "The username cannot be blank."
        ElseIf InStr(txtSignupEmail.Text, "(", CompareMethod.Binary) > 0 Then
            sErr = "The email field cannot contain the ( character."
        ElseIf InStr(txtSignupEmail.Text, ")", CompareMethod.Binary) > 0 Then
            sErr = "The email field cannot contain the ) character."
        ElseIf InStr(txtSignupEmail.Text, "[", CompareMethod.Binary) > 0 Then
            sErr = "The email field cannot contain the [ character."
        ElseIf InStr(txtSignupEmail.Text, "]", CompareMethod.Binary) > 0 Then
            sErr = "The email field cannot contain the ] character."
        ElseIf InStr(txtSignupEmail.Text, "\", CompareMethod.Binary) > 0 Then
            sErr = "The email field cannot contain the \ character."
        ElseIf InStr(txtSignupEmail.Text, ":", CompareMethod.Binary) > 0 Then
            sErr = "The email field cannot contain the : character."
        ElseIf InStr(txtSignupEmail.Text, Chr(34), CompareMethod.Binary) > 0 Then
            sErr = "The email field cannot contain double quotes."
        ElseIf InStr(txtSignupEmail.Text, ";", CompareMethod.Binary) > 0 Then
            sErr = "The email field cannot contain the ; character."
        ElseIf InStr(txtSignupEmail.Text, "<", CompareMethod.Binary) > 0 Then
            sErr = "The email field cannot contain the < character."
        ElseIf InStr(txtSignupEmail.Text, ">", CompareMethod.Binary) > 0 Then
            sErr = "The email field cannot contain the > character."
        ElseIf InStr(txtSignupEmail.Text, ",", CompareMethod.Binary) > 0 Then
            sErr = "The email field cannot contain the , character."
        End If

        If InStr(txtSignupName.Text, Chr(34), CompareMethod.Binary) > 0 Then
            sErr = "The name cannot contain double quotes."
        End If
        If InStr(txtSignupCompany.Text, Chr(34), CompareMethod.Binary) > 0 Then
            sErr = "The company cannot contain double quotes."
        End If

        If Trim(txtSignupPassword.Text) = "" Then
            sErr = "The password cannot be blank."
        ElseIf InStr(txtSignupPassword.Text, Chr(34), CompareMethod.Binary) > 0 Then
            sErr = "The password cannot contain double quotes."
        End If

        ' The confirmation is compared ignoring case, so Secret and SECRET pass.
        If UCase(txtSignupPassword.Text) <> UCase(txtSignupConfirmPassword.Text) Then
            sErr = "The confirmation password does not match."
        End If

        If sErr <> "" Then
            divSignupError.InnerHtml = "<img src=""images/warning_icon.png"" align=""center""/>" & sErr
        Else
            'Process to create the account.
            strPassword = "#" & base64Encode(txtSignupPassword.Text)
            strEmail = txtSignupEmail.Text
            strName = txtSignupName.Text
            strCompany = txtSignupCompany.Text

            objDb = Nothing
            objDb = New SqlCeConnection("Data Source = " & sEnginePath & "config\Application.sdf")
            objDb.Open()

            strSql = "Select * from [_Accounts] where [AccountName] = @AccountName"
            objCommand = New SqlCeCommand(strSql, objDb)
            objCommand.Parameters.Add("@AccountName", SqlDbType.NVarChar).Value = strEmail
            objTable = objCommand.ExecuteReader()
            ' A row read means the name is taken; the reader is closed after this If.
            If objTable.Read Then
                'Account name exists.
                divSignupError.InnerHtml = "<img src=""images/warning_icon.png"" align=""center""/>The username '" & txtSignupEmail.Text & "' already exists."
            Else

                strSql = "INSERT INTO [_Accounts] ([AccountName],[password],[full name],[company]) VALUES (@AccountName, @Password, @FullName, @Company)"
                objCommand = New SqlCeCommand(strSql, objDb)
                objCommand.Parameters.Add("@AccountName", SqlDbType.NVarChar).Value = strEmail
                objCommand.Parameters.Add("@Password", SqlDbType.NVarChar).Value = strPassword
                objCommand.Parameters.Add("@FullName", SqlDbType.NVarChar).Value = strName
                objCommand.Parameters.Add("@Company", SqlDbType.NVarChar).Value = strCompany
                objCommand.ExecuteNonQuery()

                Session("hosted_account") = txtSignupEmail.Text

                Response.Cookies("HostedLogin").Value = CreateHostedLoginValue(txtSignupEmail.Text)
                Response.Cookies("HostedLogin").Expires = DateTime.Now.AddDays(30)

                ' The mail is sent before the rebuild; its errors appear in divMessage without
                ' undoing the account.
                HostedSendEmail(sEnginePath)

                LoadStartupForm()
            End If

            objTable.Close()
            objCommand.Dispose()
            objDb.Close()
        End If
    End Sub
    ''' <summary>
    ''' The old password is checked first, the way SignIn does, so a wrong old password is reported
    ''' even when the new fields are also bad. The new password must be non-blank and match its
    ''' confirmation ignoring case, and is stored in the sign-up format. The reader is closed before
    ''' the UPDATE runs on the same connection.
    ''' </summary>
    Private Sub btnChangeAccountPassword_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnChangeAccountPassword.Click
        Dim bPasswordMatch As Boolean = False
        Dim objDb As SqlCeConnection = Nothing, objCommand As SqlCeCommand, objTable As SqlCeDataReader
        Dim strPassword As String

        Dim sEnginePath As String = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)

        objDb = New SqlCeConnection("Data Source = " & sEnginePath & "config\Application.sdf")
        objDb.Open()

        'the old password is compared as sign in compares it
        objCommand = New SqlCeCommand("Select * from [_Accounts] where [AccountName] = @AccountName", objDb)
        objCommand.Parameters.Add("@AccountName", SqlDbType.NVarChar).Value = Session("hosted_account")
        objTable = objCommand.ExecuteReader()
        If objTable.Read() Then
            strPassword = "" & objTable("password")
            If Left(strPassword, 1) = "#" Then strPassword = base64Decode(Mid(strPassword, 2))
            bPasswordMatch = (txtoldpassword.Text = strPassword)
        End If
        objTable.Close()
        objCommand.Dispose()

        If Not bPasswordMatch Then
            divMessage.InnerHtml = "<img src=""images/error.png"">&nbsp;The old password is not valid."
        ElseIf Trim(txtnewpassword.Text) = "" Then
            divMessage.InnerHtml = "<img src=""images/error.png"">&nbsp;The password cannot be blank."
        ElseIf UCase(txtnewpassword.Text) <> UCase(txtnewpassword_confirm.Text) Then
            divMessage.InnerHtml = "<img src=""images/error.png"">&nbsp;The passwords do not match."
        Else
            'stored as sign up stores it
            objCommand = New SqlCeCommand("UPDATE [_Accounts] SET [password] = @Password where [AccountName] = @AccountName", objDb)
            objCommand.Parameters.Add("@Password", SqlDbType.NVarChar).Value = "#" & base64Encode(txtnewpassword.Text)
            objCommand.Parameters.Add("@AccountName", SqlDbType.NVarChar).Value = Session("hosted_account")
            objCommand.ExecuteNonQuery()
            objCommand.Dispose()
            divMessage.InnerHtml = "Your password has been changed."
        End If

        objDb.Close()
    End Sub
    ''' <summary>
    ''' Loads System_HostedSignupEmail.htm from the engine folder and replaces the [username],
    ''' [password] and [fullname] placeholders case-insensitively with the sign-up fields. It sends
    ''' the result as HTML through an SMTP server on localhost to the new address, with a blind copy
    ''' to a fixed address. Any error jumps to L0, which shows it in divMessage instead of stopping
    ''' sign-up.
    ''' </summary>
    Public Sub HostedSendEmail(ByVal sEnginePath As String)
        On Error GoTo L0

        Dim o_StreamMessage As IO.StreamReader
        Dim strMessageHTML, strEmail, strPassword As String, objMailMsg As System.Net.Mail.MailMessage
        Dim SmtpMail As System.Net.Mail.SmtpClient

        o_StreamMessage = New IO.StreamReader(sEnginePath & "System_HostedSignupEmail.htm")
        strMessageHTML = o_StreamMessage.ReadToEnd()
        o_StreamMessage.Close()

        strMessageHTML = Replace(strMessageHTML, "[username]", txtSignupEmail.Text, , , vbTextCompare)
        strMessageHTML = Replace(strMessageHTML, "[password]", txtSignupPassword.Text, , , vbTextCompare)
        strMessageHTML = Replace(strMessageHTML, "[fullname]", txtSignupName.Text, , , vbTextCompare)

        SmtpMail = New System.Net.Mail.SmtpClient("localhost")

        strEmail = Application("HostedSMTPEmail")
        strPassword = Application("HostedSMTPpassword")

        ' Credentials are attached only when both hosted SMTP settings are non-empty; otherwise
        ' the mail is sent without authenticating.
        If "" & strEmail <> "" And Application("HostedSMTPpassword") <> "" Then
            ' AUTHENTICATE WHEN SENDING
            SmtpMail.Credentials = New System.Net.NetworkCredential(strEmail, strPassword)

        End If

        objMailMsg = New System.Net.Mail.MailMessage

        'For the real project creator
        objMailMsg.To.Add(txtSignupEmail.Text)

        objMailMsg.Bcc.Add("copies@mail.example")

        objMailMsg.From = New System.Net.Mail.MailAddress("sales@mail.example")

        objMailMsg.Subject = "SolveFen.com Account Information"
        String.Format("Html")

        objMailMsg.IsBodyHtml = True

        objMailMsg.Body = strMessageHTML

        SmtpMail.Send(objMailMsg)
        Exit Sub

L0:
        divMessage.InnerHtml = "Error: " & Err.Description & " (" & Err.Number & ")"
    End Sub

    Protected Sub lnkCreateHostedAccount_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkCreateHostedAccount.Click
        divSignIn.Style("display") = "none"

        divHosted_Msg.Style("display") = ""

    End Sub
    ''' <summary>
    ''' Reads the project's _Properties for its owning account, source template and added-pages
    ''' counter, and sets bEmailAccountMatch when the owner is the signed-in account or the user is
    ''' admin. For a match it looks the owner up in _Accounts over the caller's open connection to
    ''' get a code, edition and trial start. It then builds sHostedProjectStatus as HTML marking the
    ''' project as free, paid, in trial or expired.
    ''' </summary>
    Public Sub GetHostedProjectInfo(ByVal sProjectPath As String, ByRef bEmailAccountMatch As Boolean, ByRef sHostedProjectStatus As String, ByRef sProjectEmail As String, ByRef sStorageBar As String, ByRef sSourceTemplate As String, ByVal cn_Application As SqlCeConnection)
        Dim objDb As SqlCeConnection, bPayPalMatch As Boolean = False, dtStart As DateTime
        Dim iDaysLeft, iDaysMax, sPageCount As Integer
        Dim objCommand As SqlCeCommand, objCommandApplication As SqlCeCommand, objTable As SqlCeDataReader
        Dim objTableapplication As SqlCeDataReader
        Dim strSql, strProperty, strValue, strPayPal, strColor, sEdition, sProjectCode As String
        Dim strPageCount As String = ""

        bPayPalMatch = False
        bEmailAccountMatch = False

        sEdition = "Lite Edition"

        ' Starting at now means a project with no account row, or a null trial start, shows the
        ' full 15 days.
        dtStart = Now()

        sProjectEmail = ""

        If UCase(Session("hosted_account")) = "ADMIN" Then
            bEmailAccountMatch = True
        End If

        objDb = New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        objDb.Open()
        strSql = "Select * from [_Properties]"
        objCommand = New SqlCeCommand(strSql, objDb)

        objTable = objCommand.ExecuteReader()
        Do While objTable.Read()
            strProperty = "" & objTable("property")
            strValue = "" & objTable("value")

            If UCase(strProperty) = "HOSTED ACCOUNT" Then
                sProjectEmail = strValue

                If UCase(strValue) = UCase(Session("hosted_account")) Then
                    bEmailAccountMatch = True
                End If
            End If

            If UCase(strProperty) = "TEMPLATE NAME" Then
                sSourceTemplate = strValue
            End If

            If UCase(strProperty) = "HOSTED PAGES ADDED" Then
                strPageCount = strValue
            End If

        Loop

        objTable.Close()
        objCommand.Dispose()
        objDb.Close()

        'Check if it is a paid project
        If bEmailAccountMatch = True Then

            strSql = "Select * from [_Accounts] where [AccountName] = @AccountName"
            objCommandApplication = New SqlCeCommand(strSql, cn_Application)
            objCommandApplication.Parameters.Add("@AccountName", SqlDbType.NVarChar).Value = sProjectEmail
            objTableapplication = objCommandApplication.ExecuteReader()

            If objTableapplication.Read() Then
                sProjectCode = "" & objTableapplication("code")
                sEdition = "" & objTableapplication("hosted edition")
                If IsDBNull(objTableapplication("hosted trial start")) Then
                    dtStart = Now()
                Else
                    dtStart = CDate(objTableapplication("hosted trial start"))
                End If

                objTableapplication.Close()
                objCommandApplication.Dispose()

            End If


        End If

        ' A non-numeric counter becomes "0", which hides the pg+ suffix during a trial.
        If Not IsNumeric(strPageCount) Then strPageCount = "0"

        ' A code of FREE, in any case, shows the edition marked free. Any other non-empty code
        ' shows the edition with the code in a tooltip, and no code falls through to the trial
        ' calculation.
        If UCase(sProjectCode) = "FREE" Then

            sHostedProjectStatus = "<span>" & sEdition & " (Free)</span>"

        ElseIf sProjectCode <> "" Then
            sHostedProjectStatus = "<span title=""PayPal Code:" & sProjectCode & """>" & sEdition & "</span>"
        Else

            ' Days left is 15 minus the calendar-day boundaries since the trial start, capped at
            ' 15 for start dates in the future. For example, a start 3 days ago gives 12 and 20
            ' days ago gives -5, shown dark red, while 21 days ago gives -6, shown orange. The
            ' Sunday and January 1 arguments only affect week intervals.
            iDaysLeft = 15 - DateDiff(DateInterval.Day, dtStart, Now(), vbSunday, vbFirstJan1)

            If iDaysLeft > 15 Then
                iDaysLeft = 15
            End If

            If iDaysLeft > 0 Then

                ' Admin sees the pg+ counter during a trial, and everyone sees it once the project
                ' has expired.
                If strPageCount <> "0" And UCase(Session("hosted_account")) = "ADMIN" Then

                    sHostedProjectStatus = "<span style=""color:#65bb61"">Trial " & iDaysLeft & " days left (pg+" & strPageCount & ")</span>"

                Else
                    sHostedProjectStatus = "<span style=""color:#65bb61"">Trial " & iDaysLeft & " days left</span>"

                End If
            Else

                If iDaysLeft < -5 Then
                    strColor = "orange"
                Else
                    strColor = "#bf4343"
                End If

                sHostedProjectStatus = "<span style=""color:" & strColor & """>Expired " & iDaysLeft & " days (pg+" & strPageCount & ")</span>"
            End If

        End If

    End Sub
    ''' <summary>
    ''' Reads only the TEMPLATE NAME property into sSourceTemplate, which starts empty. Any error
    ''' jumps to L0 and returns quietly, so the Try around this call in DisplayProjectList never
    ''' sees it and the project stays listed.
    ''' </summary>
    Public Sub GetProjectInfo(ByVal sProjectPath As String, ByRef sSourceTemplate As String)
        On Error GoTo L0
        Dim objDb As SqlCeConnection, objCommand As SqlCeCommand, objTable As SqlCeDataReader
        Dim strSql, strProperty, strValue As String

        sSourceTemplate = ""

        objDb = New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")

        objDb.Open()

        strSql = "Select * from [_Properties]"
        objCommand = New SqlCeCommand(strSql, objDb)

        objTable = objCommand.ExecuteReader()
        Do While objTable.Read()

            strProperty = "" & objTable("property")
            strValue = "" & objTable("value")

            If UCase(strProperty) = "TEMPLATE NAME" Then
                sSourceTemplate = strValue
            End If
        Loop

        objTable.Close()
        objCommand.Dispose()
        objDb.Close()

        Exit Sub

L0:


    End Sub
    ''' <summary>
    ''' Unlike GetHostedProjectInfo, this reads the payment code and trial start from the project's
    ''' own _Properties, not the account table. A project with a payment code never expires.
    ''' Otherwise it has expired once days left falls below -5, which means 21 or more calendar days
    ''' after the start, the same point the status turns orange. A missing start counts from now,
    ''' and CDate throws on a value it can't parse.
    ''' </summary>
    Public Function IsHostedProjectExpired(ByVal sProjectPath As String) As Boolean
        Dim objDb As SqlCeConnection, objCommand As SqlCeCommand, objTable As SqlCeDataReader
        Dim strSql, strProperty, strValue As String, strPayPal As String = "", dtStart As DateTime, iDaysLeft As Integer

        objDb = New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")

        objDb.Open()

        strSql = "Select * from [_Properties]"
        objCommand = New SqlCeCommand(strSql, objDb)

        objTable = objCommand.ExecuteReader()
        dtStart = Now()

        Do While objTable.Read()

            strProperty = "" & objTable("property")
            strValue = "" & objTable("value")

            If UCase(strProperty) = "PAYPAL CODE" Then strPayPal = strValue
            If UCase(strProperty) = "HOSTED TRIAL START" Then
                dtStart = CDate(strValue)
            End If
        Loop

        objTable.Close()
        objCommand.Dispose()
        objDb.Close()

        If strPayPal <> "" Then
            Return False
        Else
            iDaysLeft = 15 - DateDiff(DateInterval.Day, dtStart, Now(), vbSunday, vbFirstJan1)

            If iDaysLeft < -5 Then
                Return True
            Else
                Return False
            End If
        End If

    End Function

    Private Sub lnkSignIn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSignIn.Click

        divHosted_Msg.Style("display") = "none"
        divSignIn.Style("display") = ""

    End Sub
    ''' <summary>
    ''' Admin action that deletes every non-template project folder with project.sdf that
    ''' IsHostedProjectExpired reports as expired. It counts successes and collects a message for
    ''' each folder that fails to delete. The summary is set after LoadStartupForm so it replaces
    ''' anything the rebuild wrote, and the error details are shown only when nothing was removed.
    ''' </summary>
    Public Function RemoveExpiredProjects()
        Dim sDirName, sEnginePath, sErr, sRemoveError As String
        Dim iCount As Integer
        sErr = ""
        iCount = 0
        sRemoveError = ""

        sEnginePath = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        Dim strProjectsPath As String = GetProjectsPath(Request)

        Dim di As DirectoryInfo = New DirectoryInfo(strProjectsPath)
        Dim subdirs() As DirectoryInfo

        Dim dir As DirectoryInfo


        subdirs = di.GetDirectories
        For Each dir In subdirs
            sDirName = dir.Name
            If UCase(Microsoft.VisualBasic.Left(sDirName, 9)) <> "TEMPLATE_" And System.IO.File.Exists(strProjectsPath & sDirName & "\data\project.sdf") Then

                If IsHostedProjectExpired(strProjectsPath & sDirName & "\") Then

                    Try
                        System.IO.Directory.Delete(strProjectsPath & sDirName, True)

                        iCount = iCount + 1

                    Catch ex As Exception
                        sRemoveError = sRemoveError & "<br/><img src=""images/error.png"" style=""width:16px;height:16px"" align=""center""/>&nbsp;Error deleting '" & sDirName & "'. " & ex.Message
                    End Try
                End If
            End If
        Next
        di = Nothing
        dir = Nothing

        LoadStartupForm()
        If iCount = 0 Then
            divMessage.InnerHtml = "No projects found that expired 5 days ago." & sRemoveError
        Else
            divMessage.InnerHtml = iCount & " expired projects removed."
        End If

    End Function
    ''' <summary>
    ''' Collects the project's files through GetBackupFiles and streams them as a zip named after
    ''' the project with the .dhc.zip suffix, the same suffix the upload handler accepts, straight
    ''' into the response.
    ''' </summary>
    Public Sub CreateBackup(ByVal sProjectName As String)
        Dim sEnginePath, sProjectPath, sBackupFolder, sDownloadLink, sBackupFileName As String
        Dim arrProjectFiles(0) As String
        sEnginePath = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)

        Dim sRootPath As String = Microsoft.VisualBasic.Left(sEnginePath, Len(sEnginePath) - Len("_engine\"))

        sProjectPath = sRootPath & sProjectName & "\"
        sBackupFolder = sRootPath & sProjectName
        sBackupFileName = sProjectName & ".dhc.zip"

        GetBackupFiles(arrProjectFiles, sBackupFolder, True, sProjectName, True, True, False)

        CreateZipStream(arrProjectFiles, sBackupFolder, sBackupFileName, Response)

    End Sub

    Private Sub btnUploadTrigger_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUploadTrigger.Click

    End Sub

    ''' <summary>
    ''' Flipping the link text changes the detail state that DisplayProjectList and
    ''' GetProjectDetails read. The Project header is shown only in detailed view.
    ''' </summary>
    Private Sub lnkShowMoreDetail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkShowMoreDetail.Click

        If lnkShowMoreDetail.Text = "Show More Detail" Then
            lnkShowMoreDetail.Text = "Show Less Detail"
            grid_projects.MasterTableView.GetColumn("projects").HeaderText = "Project"
        Else
            lnkShowMoreDetail.Text = "Show More Detail"
            grid_projects.MasterTableView.GetColumn("projects").HeaderText = ""
        End If

        DisplayProjectList()

    End Sub

    Private Sub btnBackup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBackup.Click
        If grid_projects.SelectedItems.Count = 0 Then Exit Sub
        ' The name comes from the selected row's cell at index 3, as in the other row actions.
        Dim sProjectName As String = grid_projects.SelectedItems.Item(0).Cells(3).Text


        CreateBackup(sProjectName)
    End Sub

    Private Sub lnkRemoveExpiredProjects_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkRemoveExpiredProjects.Click
        RemoveExpiredProjects()
    End Sub

    Private Sub lnkSignOut_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSignOut.Click

        SignOut()

    End Sub

    Private Sub lnkShowMoreProjects_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkShowMoreProjects.Click

        ' Switching to Open removes the five-row cap, so the rebuilt list shows every project.
        SelectTab("open")

        DisplayProjectList()

    End Sub

End Class
