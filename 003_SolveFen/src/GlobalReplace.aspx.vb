''' <summary>
''' Runs a case-insensitive find and replace over the HTML of every help page in a project's SQL
''' Server Compact database when the Replace All button is clicked. The project name from the query
''' string picks the folder. Names holding path characters end the call with no message, and locked
''' projects show a demo message instead. Rows found with LIKE are each rewritten by a parameterized
''' UPDATE on the same open connection while the reader is still open, and the page count is shown
''' in tdMessage. Any error jumps to a handler that closes what was opened and reports the error.
''' </summary>
Public Class GlobalReplace
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    Protected Sub btnReplaceAll_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReplaceAll.ServerClick
        GlobalSearchAndReplace()
    End Sub

    Public Sub GlobalSearchAndReplace()
        Dim strSearch As String = ""
        Dim newHTML As String
        Dim strPageID As String
        Dim lngTitleIndex As Integer

        On Error GoTo HandleError

        Dim strProjectName As String
        strProjectName = Request.QueryString("projectname")
        ' Rejects names containing "..", slashes or a colon, any of which could point the combined
        ' path somewhere other than one folder directly under the projects path.
        If InStr(strProjectName, "..") > 0 OrElse InStr(strProjectName, "/") > 0 OrElse InStr(strProjectName, "\") > 0 OrElse InStr(strProjectName, ":") > 0 Then Exit Sub
        Dim strProjPath As String
        Dim strProjectsPath As String
        strProjectsPath = _Misc.GetProjectsPath(Request)
        strProjPath = strProjectsPath & strProjectName & "\"

        ' The lock flag is stored in session per project and compared case-insensitively. Only
        ' "TRUE" blocks the replace.
        If UCase(Session(strProjectName & "_locked")) = "TRUE" Then
            tdheading.InnerHtml = "<img src=""images/warning_icon.png"">&nbsp;" & _Misc.GetDemoMessage()
            Exit Sub
        End If

        Dim strSearchText As String
        strSearchText = txtSearchText.Value
        Dim strFindFiltered As String
        strFindFiltered = Replace(strSearchText, "'", "''")
        Dim strReplaceText As String
        strReplaceText = txtReplaceText.Value
        Dim strReplaceFiltered As String
        strReplaceFiltered = Replace(strReplaceText, "'", "''")

        ' Search text that is empty or only spaces is refused, because the LIKE pattern would
        ' otherwise match every page.
        If Trim(strSearchText) = "" Then strSearch = "Please enter a value for 'Find What'"
        If strSearch <> "" Then
            tdheading.InnerHtml = "<font color='red'>" & strSearch & "</font>"
            Exit Sub
        End If


        Dim Cnts As SqlServerCe.SqlCeConnection = Nothing
        Cnts = New SqlServerCe.SqlCeConnection("Data Source = " & strProjPath & "data\project.sdf")
        Cnts.Open()
        Dim strSQLS As String
        Dim cmds As SqlServerCe.SqlCeCommand
        Dim rdrs As SqlServerCe.SqlCeDataReader = Nothing
        Dim strOldHTML As String

        strSQLS = "Select * from [_HelpPages] WHERE [HTML] Like @Search"
        cmds = New SqlServerCe.SqlCeCommand(strSQLS, Cnts)
        ' The text is wrapped in % so that any page containing it matches. A % or _ typed by the
        ' user keeps its LIKE wildcard meaning.
        cmds.Parameters.AddWithValue("@Search", "%" & strSearchText & "%")
        rdrs = cmds.ExecuteReader
        Dim intPages As Integer = 0

        Do While rdrs.Read = True
            strOldHTML = "" & rdrs.Item("HTML")
            strPageID = "" & rdrs.Item("ID")

            ' CompareMethod.Text makes the replace case-insensitive. For example, replacing "help"
            ' with "Info" turns "Help and HELP" into "Info and Info".
            newHTML = Replace(strOldHTML, strSearchText, strReplaceText, , , CompareMethod.Text)

            strSQLS = "UPDATE [_HelpPages] SET [HTML] = @HTML WHERE [ID] = @ID"
            Dim cmdu As New SqlServerCe.SqlCeCommand(strSQLS, Cnts)
            ' The HTML parameter is typed as NText explicitly instead of letting AddWithValue
            ' infer a type from the string.
            cmdu.Parameters.Add("@HTML", SqlDbType.NText).Value = newHTML
            cmdu.Parameters.AddWithValue("@ID", strPageID)
            cmdu.ExecuteNonQuery()
            cmdu.Dispose()
            ' Counts pages rather than replacements, so a page with three matches adds 1.
            intPages = intPages + 1
        Loop
        rdrs.Close()
        cmds.Dispose()

        If intPages > 0 Then
            strSearch = intPages & " pages updated."
        Else
            strSearch = "No matches found"
        End If
        Cnts.Close()

        tdMessage.InnerHtml = "<img src=""images/checkmark.png"" align=""center""/>Global search and replace completed successfully. " & strSearch

        Exit Sub
HandleError:
        ' The reader and connection are closed only if they were created before the error.
        If Not rdrs Is Nothing Then rdrs.Close()
        If Not Cnts Is Nothing Then Cnts.Close()
        tdMessage.InnerHtml = "Error: " & Err.Description & " (" & Err.Number & ")"
    End Sub


End Class
