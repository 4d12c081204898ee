Imports System.Data.SqlServerCe


Public Class AddPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' All setup happens on the first request only. A postback arrives through btnok_Click, and the
    ''' list controls keep their items from view state.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Page.IsPostBack = False Then

            'Project Name
            Dim sProjectPath As String
            Dim sProjectsPath As String
            Dim sProjectName As String
            sProjectsPath = _Misc.GetProjectsPath(Request)

            sProjectName = Request.QueryString("projectname")
            ' GetProjectPath runs before the emptiness check. An empty name resolves to the
            ' projects folder itself and does not throw, so the check below still gets to reject
            ' it.
            sProjectPath = GetProjectPath(sProjectsPath, sProjectName)

            ' A missing projectname writes a message, hides the form wrapper and stops before any
            ' database work.
            If sProjectName = "" Then
                Response.Write("You do not have permission to view this form.")
                tblwrapper.Style("display") = "none"
                Exit Sub
            End If

            ListTemplates(sProjectPath)

            PopulateProjectList(sProjectName)

            ' Wires the client-side key handler, defined in the page markup, to the page-name
            ' textbox.
            txtaddname.Attributes("onKeyPress") = "return AddPageKeyPress(this.value, event);"

        End If
    End Sub

    Private Function GetProjectPath(ByVal sProjectsPath As String, ByVal sProjectName As String) As String
        Dim sBase As String = IO.Path.GetFullPath(If(sProjectsPath = "", ".", sProjectsPath)).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Dim sFull As String = IO.Path.GetFullPath(If(sProjectsPath & sProjectName = "", ".", sProjectsPath & sProjectName)).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        If Not sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then
            Throw New System.Web.HttpException(400, "Invalid project name.")
        End If
        Return sProjectsPath & sProjectName & "\"
    End Function

    ''' <summary>
    ''' Fills the merge-project dropdown with a leading blank item and then the other projects that
    ''' could be merged into this one.
    ''' </summary>
    Sub PopulateProjectList(ByVal sProjectName As String)
        Dim sProjectPath As String
        Dim sProjectsPath As String
        sProjectsPath = _Misc.GetProjectsPath(Request)

        Dim sSQL As String
        Dim sTemp As String

        lstMergeProjects.Items.Add(" ")

        Dim di As New IO.DirectoryInfo(sProjectsPath)

        ' Both branches scan the same folders. Only the hosted-site application name adds a
        ' per-project database check.
        Select Case UCase(Application("AppName"))
            Case "SOLVEFEN.COM"
                Dim aryDi As IO.DirectoryInfo() = di.GetDirectories
                Dim cDir As IO.DirectoryInfo
                For Each cDir In aryDi
                    ' Paths are built by plain concatenation, so sProjectsPath is expected to end
                    ' with a separator. Only a folder that holds data\project.sdf counts as a
                    ' project.
                    If System.IO.File.Exists(sProjectsPath & cDir.Name & "\data\project.sdf") Then
                        ' Template projects, with names starting "TEMPLATE_" in any case, and the
                        ' current project are never offered for merging.
                        If UCase(Microsoft.VisualBasic.Left(cDir.Name, 9)) <> "TEMPLATE_" And UCase(cDir.Name) <> UCase(sProjectName) Then

                            'Check if hosted account
                            Dim oConn As SqlCeConnection
                            Dim oCmd As SqlCeCommand
                            Dim oRs As SqlCeDataReader

                            ' Opens each candidate project's own database just to read its 'hosted
                            ' account' property.
                            oConn = New SqlCeConnection("Data Source = " & sProjectsPath & cDir.Name & "\data\project.sdf")
                            oConn.Open()

                            sSQL = "Select * from [_Properties] where [property] = 'hosted account'"
                            oCmd = New SqlCeCommand(sSQL, oConn)
                            oRs = oCmd.ExecuteReader

                            If oRs.Read Then
                                ' The project is listed only when its hosted account equals the
                                ' session's, ignoring case. A project without the property is not
                                ' listed.
                                If UCase(Session("hosted_account")) = UCase("" & oRs("value")) Then
                                    lstMergeProjects.Items.Add(cDir.Name)
                                End If
                            End If

                            oRs.Close()
                            oCmd.Dispose()
                            oConn.Close()

                        End If
                    End If
                Next
            Case Else
                Dim aryDi2 As IO.DirectoryInfo() = di.GetDirectories
                Dim cDir2 As IO.DirectoryInfo
                For Each cDir2 In aryDi2
                    If System.IO.File.Exists(sProjectsPath & cDir2.Name & "\data\project.sdf") Then
                        If UCase(Microsoft.VisualBasic.Left(cDir2.Name, 9)) <> "TEMPLATE_" And UCase(cDir2.Name) <> UCase(sProjectName) Then
                            lstMergeProjects.Items.Add(cDir2.Name)
                        End If
                    End If
                Next
        End Select

    End Sub

    ''' <summary>
    ''' Fills the template dropdown in a fixed order. "*External Page" goes at index 0, "*Merge
    ''' Project" at index 1 unless the session edition is Lite, and then the project's template
    ''' pages.
    ''' </summary>
    Sub ListTemplates(ByVal sProjectPath As String)
        Dim blnOK As Boolean = False

        Dim sProjectName As String
        ' The project name is derived from the path rather than the query string.
        sProjectName = _Path_Functions.ProjName(sProjectPath)

        Dim item As New System.Web.UI.WebControls.ListItem
        item.Value = "External Page"
        item.Text = "*External Page"
        lstPageTemplates.Items.Add(item)

        Dim iDefault As Integer

        If UCase(Session("appedition")) <> "LITE EDITION" Then
            Dim item2 As New System.Web.UI.WebControls.ListItem
            item2.Value = "Merge Project"
            item2.Text = "*Merge Project"
            lstPageTemplates.Items.Add(item2)
            ' iDefault is the index of the first real template: 2 when the merge item exists and 1
            ' when it does not.
            iDefault = 2
        Else
            iDefault = 1
        End If

        'SQL Server CE connection (sdf)
        Dim oConn As New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        oConn.Open()

        Dim sSQL As String
        Dim oCmd As SqlCeCommand
        Dim oRs As SqlCeDataReader

        Dim sVal As String

        ' Templates are ordinary [_HelpPages] rows marked with type 'template'. Each item's value
        ' is the page id and its text is the page name.
        sSQL = "Select * from [_HelpPages] where [type] = 'template'"
        oCmd = New SqlCeCommand(sSQL, oConn)
        oRs = oCmd.ExecuteReader
        While oRs.Read
            Dim item2 As New System.Web.UI.WebControls.ListItem
            item2.Value = "" & oRs("id")

            sVal = "" & oRs("PageName")
            item2.Text = sVal

            lstPageTemplates.Items.Add(item2)

            blnOK = True
        End While
        oRs.Close()
        oCmd.Dispose()
        oConn.Close()

        ' The first template is preselected only when at least one exists. Otherwise the
        ' pseudo-entries stay and an error is written.
        If blnOK Then
            lstPageTemplates.SelectedIndex = iDefault
        Else
            Response.Write("Error: No Page Templates found")
        End If

        'if a HELP_PAGE exists, select it
        Dim x As Integer
        ' A template with the id HELP_PAGE in any case overrides the default selection. The loop
        ' keeps the last match.
        For x = 0 To lstPageTemplates.Items.Count - 1
            If UCase(lstPageTemplates.Items(x).Value) = "HELP_PAGE" Then
                lstPageTemplates.SelectedIndex = x
            End If
        Next

    End Sub

    ''' <summary>
    ''' Validates the new page name, creates the page row, logs the action and tells the parent
    ''' window through a startup script.
    ''' </summary>
    Protected Sub btnok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnok.Click
        Dim sProjectPath As String
        Dim sProjectsPath As String
        sProjectsPath = _Misc.GetProjectsPath(Request)

        Dim sProjectName As String
        sProjectName = Request.QueryString("projectname")
        sProjectPath = GetProjectPath(sProjectsPath, sProjectName)

        'Get vars from form
        Dim sPageName As String
        Dim sPageID As String

        sPageName = txtaddname.Value

        Dim sErr As String

        'Validate pageid
        'Do not allow certain characters & system page names
        sErr = _Misc.ValidatePageName(sPageName)
        ' A validation message is shown inline, and the method returns before the database is
        ' opened.
        If sErr <> "" Then
            tdMessage.InnerHtml = "<img src=""images/warning_icon.png"" align=""center""/>&nbsp;<span style=""color:Red"">" & sErr & "</span>"
            Exit Sub
        End If

        'SQL Server CE connection (sdf)
        Dim oConn As New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        oConn.Open()
        Try

        Dim sContents As String
        ' The contents XML is read so that UniquePageID can derive an id that does not clash with
        ' existing pages.
        sContents = _Contents_Functions.GetContentsXML(oConn)

        'Check if merge project
        Dim sExtPath As String
        sExtPath = txtExternalPage.Value
        ' Choosing "Merge Project" replaces any typed external path with the fixed merge page, so
        ' it is handled like an external page below.
        If UCase(lstPageTemplates.Value) = "MERGE PROJECT" Then
            sExtPath = "../_engine/mergeproject.htm"
        End If

        'Get a unique pageid
        Dim sNewPageID As String
        sNewPageID = _Page.UniquePageID(sPageName, sContents)

        Dim sPageHTML As String
        Dim sTemplateID As String
        Dim sDraftHTML As String
        Dim sDraftAction As String

        ' An empty path means a normal template-based page. Any external or merge path skips the
        ' template and stores a placeholder body.
        If sExtPath = "" Then

            'use selected template
            sTemplateID = lstPageTemplates.Value

            'Get template html
            sPageHTML = _Page.GetPage_Edit(sProjectPath, sProjectName, sTemplateID, Request, Session, Application, oConn)

            'Check draft mode
            sDraftAction = ""
            ' With the project's draft mode on, the template HTML is also stored as draft HTML,
            ' and the page status becomes "NewDraft".
            If UCase(Session(sProjectName & "_prop_DraftMode")) = "ON" Then
                sDraftAction = "NewDraft"
                sDraftHTML = sPageHTML
            End If

        Else
            sPageHTML = "&nbsp;"
        End If

        'Populate new page record
        Dim sSQL As String
        ' Parameters are used for every value. The two HTML columns are typed NText explicitly so
        ' that long bodies fit.
        sSQL = "INSERT INTO [_HelpPages] ([id],[pagename],[status],[html],[drafthtml],[created by],[created date],[modified by],[modified date]) " & _
          "VALUES (@id, @pagename, @status, @html, @drafthtml, @createdby, @createddate, @modifiedby, @modifieddate)"

        Dim sUserName As String
        ' The creator and modifier are both the per-project session user name, which is empty when
        ' unset.
        sUserName = "" & Session(sProjectName & "_username")

        Dim oCmd As SqlCeCommand
        oCmd = New SqlCeCommand(sSQL, oConn)
        oCmd.Parameters.AddWithValue("@id", "" & sNewPageID)
        oCmd.Parameters.AddWithValue("@pagename", "" & sPageName)
        oCmd.Parameters.AddWithValue("@status", "" & sDraftAction)
        oCmd.Parameters.Add("@html", SqlDbType.NText).Value = "" & sPageHTML
        oCmd.Parameters.Add("@drafthtml", SqlDbType.NText).Value = "" & sDraftHTML
        oCmd.Parameters.AddWithValue("@createdby", sUserName)
        ' Dates are stored as text in the server culture's default format from CStr(Now()).
        oCmd.Parameters.AddWithValue("@createddate", CStr(Now()))
        oCmd.Parameters.AddWithValue("@modifiedby", sUserName)
        oCmd.Parameters.AddWithValue("@modifieddate", CStr(Now()))
        oCmd.ExecuteNonQuery()
        oCmd.Dispose()
        oCmd = Nothing

        ' Records an "Add Page" event, one of the names offered on the activity log settings page.
        _Vars.RecordAction(sProjectName, oConn, sNewPageID, "Add Page", "Add Page: '" & sNewPageID & "'", Session, Request)

        oConn.Close()

        '----------------------------------------------------------------
        'Successful - close add page popup and tell parent
        '----------------------------------------------------------------

        'Close popup and reload page in browser
        Dim sHTML As String
        sHTML = "<SCRIPT type='text/javascript'>"
        ' Each value is JavaScript-string-encoded before it is placed in the double-quoted
        ' arguments to parent.AddPage, which receives the id, name, external path and draft
        ' action.
        sHTML = sHTML & "parent.AddPage(""" & System.Web.HttpUtility.JavaScriptStringEncode(sNewPageID) & """,""" & System.Web.HttpUtility.JavaScriptStringEncode(sPageName) & """,""" & System.Web.HttpUtility.JavaScriptStringEncode(sExtPath) & """, """ & System.Web.HttpUtility.JavaScriptStringEncode(sDraftAction) & """);"
        sHTML = sHTML & "</Script>"

        ClientScript.RegisterStartupScript(GetType(System.String), "ServerGenCode", sHTML)

        Finally
            ' Also runs when an exception skips the Close call above.
            oConn.Close()
        End Try

    End Sub

End Class
