Imports System.Data.OleDb
Imports System.Data.SqlServerCe
Imports System.Web.UI.WebControls
Partial Public Class Properties_DatasetSummary
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Passes the "id" query value, escaped for JavaScript, to the client-side LoadProperties on
    ''' body load. The raw value goes into a hidden field for later use.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        body.Attributes("onload") = "LoadProperties('" & System.Web.HttpUtility.JavaScriptStringEncode(Request.QueryString("id")) & "')"
        txtSelectedSummaryID.Value = Request.QueryString("id")

        PopulateLists()

    End Sub

    ''' <summary>
    ''' Opens the project's project.sdf and fills two controls. The dropdown gets the help pages
    ''' whose html mentions tbldataset_detail, and the data-source panel gets the project's tables.
    ''' </summary>
    Sub PopulateLists()

        Dim s As String
        Dim oconnection As SqlCeConnection
        Dim ocommand As SqlCeCommand
        Dim sql As String
        Dim oDR As SqlCeDataReader
        Dim helpText As String
        Dim itemText As String
        Dim o As ListItem
        Dim projectname As String
        Dim projectPath As String
        Dim projectsPath = _Misc.GetProjectsPath(Request)
        projectname = Request.QueryString("projectname")
        ' Throws 400 for names containing "..", a slash, a backslash or a colon, so "..\x" or
        ' "C:x" cannot be joined onto the projects path.
        If projectname IsNot Nothing AndAlso (projectname.Contains("..") OrElse projectname.IndexOfAny(New Char() {"\"c, "/"c, ":"c}) >= 0) Then
            Throw New System.Web.HttpException(400, "Invalid project name")
        End If
        projectPath = projectsPath & projectname & "\"

        oconnection = New SqlCeConnection("Data Source = " & projectPath & "data\project.sdf")
        Try
        oconnection.Open()

        sql = "select * from [_HelpPages] where [html] like '%tbldataset_detail%'"
        ocommand = New SqlCeCommand(sql, oconnection)
        oDR = ocommand.ExecuteReader()
        ' A single-space first item gives the list a blank choice ahead of the page ids.
        prop_lstOpenPage.Items.Add(" ")
        Do While oDR.Read()
            helpText = oDR.Item("html")
            prop_lstOpenPage.Items.Add(oDR.Item("id"))
        Loop
        oDR.Close()
        ocommand.Dispose()
        ocommand = Nothing

        sql = "select TABLE_NAME FROM INFORMATION_SCHEMA.TABLES"
        ocommand = New SqlCeCommand(sql, oconnection)
        oDR = ocommand.ExecuteReader
        Do While oDR.Read
            itemText = oDR.Item("table_name")
            ' Tables whose names begin with "_", such as _HelpPages, are left out. Each other
            ' table becomes a clickable span that calls SetSQLQuery with the summary id and the
            ' table name.
            If Left(itemText, 1) <> "_" Then
                s = s & "<span style=""cursor:pointer"" onclick=""SetSQLQuery('" & System.Web.HttpUtility.JavaScriptStringEncode(Request.QueryString("id")) & "','" & itemText & "')"">" & itemText & "</span></br>"
            End If
        Loop

        divDataSourceList.InnerHtml = s

        Finally
            ' Releases the reader, command and connection even when a query throws.
            If oDR IsNot Nothing Then oDR.Close()
            If ocommand IsNot Nothing Then ocommand.Dispose()
            oconnection.Close()
            oconnection.Dispose()
        End Try

    End Sub
End Class
