' Lets a permitted user view and edit one of three stylesheets: an application file next to this
' page, a project's page stylesheet, or a skin stylesheet in the project folder. Page_Load checks
' permission and sets bCanManageStyles, which Save relies on, and on the first request
' DisplayStylesheet loads the file named in the query string. Clicking a tab loads a different
' file. Both buttons call Save, which writes the file for the selected tab, logs the edit in the
' project database and registers a browser script. Paths are built from the query string and
' checked with IsUnderFolder before a project file is read or written.
Imports System.IO

Public Class tools_Styles
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set only in Page_Load once the permission check passes. Page_Load runs before the button
    ''' handlers on every postback, so Save sees the value for the current request.
    ''' </summary>
    Private bCanManageStyles As Boolean = False

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'get app path
        Dim sAppPath As String
        sAppPath = Me.Request.PhysicalPath
        ' Cuts the page path at its last separator so only the folder remains, e.g.
        ' "C:\site\tools\styles.aspx" becomes "C:\site\tools\". Forward slashes are changed to
        ' backslashes first so that either separator is found.
        sAppPath = sAppPath.Replace("/", "\").Substring(0, sAppPath.Replace("/", "\").LastIndexOf("\") + 1)

        Dim sProjectName As String
        sProjectName = Request.QueryString("projectname")

        If Not _Misc.CanViewForm("managestyles", sProjectName, Response, Session) Then
            tblwrapper.Style("display") = "none"
        Else
            bCanManageStyles = True

            ' The second tab is disabled when the application name matches, or when a
            ' testserver.txt file sits in the page's folder.
            If UCase(Application("AppName")) = "HOSTEDHELP.EXAMPLE" Or File.Exists(sAppPath & "testserver.txt") Then
                RadTabStrip1.Tabs(1).Enabled = False
            End If


            ' On postbacks the text area keeps its posted content, and a tab click reloads the
            ' file itself, so loading here is needed only the first time.
            If Not Page.IsPostBack Then
                'show styles
                DisplayStylesheet("")
            End If
        End If
    End Sub
    ''' <summary>
    ''' An empty argument falls back to the "stylesheet" query value. Any value other than APP or
    ''' SKIN, including empty, resolves to pagestyles.css.
    ''' </summary>
    Sub DisplayStylesheet(ByVal sStyleSheet As String)

        'get application path
        Dim sAppPath As String
        Dim sProjectName As String
        sProjectName = Request.QueryString("projectname")

        Dim sProjectPath As String
        Dim sProjectsPath As String = _Misc.GetProjectsPath(Request)

        sProjectPath = sProjectsPath & sProjectName & "\"


        'load app path
        sAppPath = Me.Request.PhysicalPath
        sAppPath = sAppPath.Replace("/", "\").Substring(0, sAppPath.Replace("/", "\").LastIndexOf("\") + 1)

        Dim sSkin As String
        ' A skin given in the query string wins over the one stored in the session under
        ' "<project>_skin".
        If Request.QueryString("skin") <> "" Then
            sSkin = Request.QueryString("skin")
        Else
            sSkin = Session.Item(sProjectName & "_skin")
        End If

        If sStyleSheet = "" Then
            sStyleSheet = Request.QueryString("stylesheet")
        End If
        ' The tab of the stylesheet shown is selected, as Save writes the file of the selected tab.
        For i As Integer = 0 To RadTabStrip1.Tabs.Count - 1
            ' Matching ignores case. If no tab matches, the selection stays as it was.
            If UCase(RadTabStrip1.Tabs(i).Value) = UCase(sStyleSheet) Then RadTabStrip1.SelectedIndex = i
        Next


        Dim sCSSFile As String
        If UCase(sStyleSheet) = "APP" Then
            sCSSFile = sAppPath & "appstyles.css"
        Else
            If UCase(sStyleSheet) = "SKIN" Then
                ' For example, skin "blue" gives "<projects>\<project>\style_blue.css".
                sCSSFile = sProjectPath & "style_" & sSkin & ".css"
            Else
                'Page
                sCSSFile = sProjectPath & "pagestyles.css"
            End If
        End If

        ' For project files, the project folder must resolve inside the projects folder, and the
        ' file must resolve inside the project folder. A project name such as "..\x" fails this
        ' check, so nothing is loaded. The APP file is built only from the page folder and skips
        ' the check.
        If UCase(sStyleSheet) <> "APP" AndAlso Not (IsUnderFolder(sProjectPath, sProjectsPath) AndAlso IsUnderFolder(sCSSFile, sProjectPath)) Then
            Exit Sub
        End If

        Dim objReader As StreamReader
        objReader = New StreamReader(sCSSFile)
        txtstyles.Value = objReader.ReadToEnd()
        ' Keeps a second copy of the text exactly as it was loaded, separate from the editable
        ' text.
        txtInitialContent.Value = txtstyles.Value
        objReader.Close()

    End Sub
    Protected Sub btnsave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnsave.Click

        'save the page
        Save()

        'Close this page
        Dim strJS As String
        strJS = "<SCRIPT type='text/javascript'>"
        strJS = strJS + "RefreshAndClose();"
        strJS = strJS + "</Script>"
        ' The script runs in the browser after the postback response loads. It is registered even
        ' when Save returned early.
        ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", strJS)

    End Sub
    Public Sub Save()

        ' Only users allowed to manage styles may write stylesheets.
        If Not bCanManageStyles Then
            Exit Sub
        End If

        Dim sProjectName As String
        sProjectName = Request.QueryString("projectname")

        Dim sProjectPath As String
        Dim sProjectsPath As String = _Misc.GetProjectsPath(Request)


        sProjectPath = sProjectsPath & sProjectName & "\"

        'get app path
        Dim sAppPath As String
        sAppPath = Me.Request.PhysicalPath
        sAppPath = sAppPath.Replace("/", "\").Substring(0, sAppPath.Replace("/", "\").LastIndexOf("\") + 1)

        Dim sSkin As String
        If Request.QueryString("skin") <> "" Then
            sSkin = Request.QueryString("skin")
        Else
            sSkin = Session.Item(sProjectName & "_skin")
        End If


        ' For a locked project, a warning and the demo message are written into the response and
        ' nothing is saved.
        If UCase(Session.Item(sProjectName & "_locked")) = "TRUE" Then
            Response.Write("<img src=""../_engine/images/warning_icon.png"">&nbsp;" & _Misc.GetDemoMessage())
            Exit Sub
        End If


        Dim sCSSFile As String

        'Which style shall we save?

        If UCase(RadTabStrip1.SelectedTab.Value) = "APP" Then
            sCSSFile = sAppPath & "appstyles.css"
        Else
            If UCase(RadTabStrip1.SelectedTab.Value) = "SKIN" Then
                sCSSFile = sProjectPath & "style_" & sSkin & ".css"
            Else
                'Page
                sCSSFile = sProjectPath & "pagestyles.css"
            End If
        End If


        ' Every save requires the project folder to be inside the projects folder. Non-APP files
        ' must also resolve inside the project folder.
        If Not IsUnderFolder(sProjectPath, sProjectsPath) OrElse (UCase(RadTabStrip1.SelectedTab.Value) <> "APP" AndAlso Not IsUnderFolder(sCSSFile, sProjectPath)) Then
            Exit Sub
        End If

        'save the file
        Dim objWriter As StreamWriter
        ' False overwrites the whole file. The text is written as UTF-8.
        objWriter = New StreamWriter(sCSSFile, False, System.Text.Encoding.UTF8)
        objWriter.Write(txtstyles.Value)
        objWriter.Close()

        'We need to record this style as edited


        Dim conString As String
        Dim sqlCon As SqlServerCe.SqlCeConnection
        ' Each project keeps its own SQL Server Compact database at data\project.sdf.
        conString = "Data Source = " & sProjectPath & "data\project.sdf"
        sqlCon = New SqlServerCe.SqlCeConnection(conString)
        sqlCon.Open()

        ' The log entry names the stylesheet by the tab's display text.
        _Vars.RecordAction(sProjectName, sqlCon, "", "Edit Stylesheet", "Edited Stylesheet '" & RadTabStrip1.SelectedTab.Text & "'", Session, Request)
        sqlCon.Close()

    End Sub
    Protected Sub RadTabStrip1_TabClick(ByVal sender As Object, ByVal e As Telerik.Web.UI.RadTabStripEventArgs) Handles RadTabStrip1.TabClick

        Dim tab As Telerik.Web.UI.RadTab = e.Tab

        'display the tab
        DisplayStylesheet(tab.Value)

    End Sub
    Private Sub btnapply_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnapply.Click

        'Save their changes
        Save()

        'Apply the stylesheet to the page
        Dim strJS As String
        strJS = "<SCRIPT type='text/javascript'>"
        strJS = strJS + "RefreshStyles();"
        strJS = strJS + "</Script>"
        ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", strJS)

    End Sub
    ''' <summary>
    ''' Both paths are normalised with GetFullPath, so ".." segments are resolved before comparing.
    ''' A trailing separator is added to the folder so that "C:\proj" cannot match
    ''' "C:\project2\a.css". An empty folder means the current directory. Case is ignored.
    ''' </summary>
    Private Function IsUnderFolder(ByVal sPath As String, ByVal sFolder As String) As Boolean
        Dim sBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(sFolder), ".", sFolder))
        If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            sBase = sBase & Path.DirectorySeparatorChar
        End If
        Return Path.GetFullPath(sPath).StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function
End Class
