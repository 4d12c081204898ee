''' <summary>
''' Lets a permitted user edit a project's translation strings, which are stored as [_variables]
''' rows named "translation:&lt;label&gt;". On the first request, LoadTranslationList builds an HTML
''' table from _Vars.GetTranslationLabels, with one input per label; each input is named after its
''' label and filled with the current value. Every later postback runs SaveTranslations, which reads
''' those inputs back by name. It replaces all translation rows in one transaction, logs the edit
''' and redirects to the tools page.
''' </summary>
Public Class tools_translations
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim sProjectName As String
        sProjectName = Request.QueryString("projectname")

        If Not _Misc.CanViewForm("managetranslations", sProjectName, Response, Session) Then
            tblwrapper.Style("display") = "none"
        Else

            If Not Page.IsPostBack Then
                LoadTranslationList()
            Else
                ' Every postback is treated as a save of the posted form.
                SaveTranslations()
            End If
        End If
    End Sub
    Public Sub LoadTranslationList()

        ' The returned array holds the label name in row 1 and its description in row 2, one
        ' column per label. Column 0 is never read.
        Dim sLabels(2, 1) As String

        Dim sProjectName As String
        sProjectName = Request.QueryString("projectname")

        Dim sProjectPath As String
        Dim sProjectsPath As String = _Misc.GetProjectsPath(Request)


        sProjectPath = sProjectsPath & sProjectName & "\"

        ' If the project name resolves outside the projects folder, the list is left empty.
        If Not IsUnderFolder(sProjectPath, sProjectsPath) Then
            Exit Sub
        End If

        sLabels = _Vars.GetTranslationLabels()

        Dim sList As String
        sList = "<table style=""width:97%"" cellpadding=""0"" cellspacing=""0"">"

        ' Create connection object and open
        Dim sqlCon As SqlServerCe.SqlCeConnection
        sqlCon = New SqlServerCe.SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        sqlCon.Open()

        Dim n As Integer

        Dim sValue, sDescription, sVariable As String
        ' Columns with an empty label name are skipped.
        For n = 1 To UBound(sLabels, 2)
            If sLabels(1, n) <> "" Then
                sVariable = sLabels(1, n)
                sDescription = sLabels(2, n)

                sValue = _Vars.GetTranslationValue(sProjectPath, sVariable, "", sqlCon)
                ' Quotes are escaped so the value stays inside the value attribute, e.g. Say "Hi"
                ' becomes Say &quot;Hi&quot;.
                sValue = Replace(sValue, """", "&quot;")

                ' The input's name is the bare label, which is the key SaveTranslations uses with
                ' Request.Form.
                sList = sList & "<tr><td style=""width:175px;border-top:1px solid #cccccc;"" align=""right"">" & sVariable & ":&nbsp;&nbsp;</td><td style=""width:200px;border-top:1px solid #cccccc;""><input name=""" & sVariable & """ style=""width:200px;border-width:0px;padding:2px;"" value=""" & sValue & """/></td><td style=""border-top:1px solid #cccccc;"">&nbsp;&nbsp;&nbsp;" & sDescription & "</td></tr>"
            End If
        Next

        sqlCon.Close()

        ' The empty final row supplies the bottom border of the last label row.
        sList = sList & "<tr><td style=""border-top:1px solid #cccccc;""></td><td style=""border-top:1px solid #cccccc;""></td><td style=""border-top:1px solid #cccccc;""></td></tr>"

        sList = sList & "</table>"

        divList.InnerHtml = sList

    End Sub
    Public Sub SaveTranslations()

        ' With no session contents, nothing is saved.
        If Session.Contents.Count = 0 Then
            Exit Sub
        End If

        Dim sProjectName As String
        sProjectName = Request.QueryString("projectname")

        Dim sProjectPath As String
        Dim sProjectsPath As String = _Misc.GetProjectsPath(Request)


        sProjectPath = sProjectsPath & sProjectName & "\"

        If Not IsUnderFolder(sProjectPath, sProjectsPath) Then
            Exit Sub
        End If

        If UCase(Session.Item(sProjectName & "_locked")) = "TRUE" Then
            Response.Write("<img src=""../_engine/images/warning_icon.png"">&nbsp;" & _Misc.GetDemoMessage())
            Exit Sub
        End If


        Dim sLabels(2, 1) As String

        sLabels = _Vars.GetTranslationLabels()

        ' Create connection object and open
        Dim sqlCon As SqlServerCe.SqlCeConnection
        sqlCon = New SqlServerCe.SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        sqlCon.Open()
        Dim oTrans As SqlServerCe.SqlCeTransaction = sqlCon.BeginTransaction()
        Try

        'Delete all translations
        Dim sSQL As String
        ' All translation rows are deleted before inserting, so a field left blank removes its
        ' row. Because the delete shares the transaction, a failure restores the previous set.
        sSQL = "Delete from [_variables] where [variable name] Like 'translation:%'"
        Dim sqlCom As SqlServerCe.SqlCeCommand
        sqlCom = New SqlServerCe.SqlCeCommand(sSQL, sqlCon, oTrans)
        sqlCom.ExecuteNonQuery()

        Dim n As Integer

        Dim sValue, sVariable As String
        For n = 1 To UBound(sLabels, 2)
            If sLabels(1, n) <> "" Then
                sVariable = sLabels(1, n)
                sValue = Request.Form(sVariable)
                ' Empty values get no row at all.
                If sValue <> "" Then
                    sSQL = "INSERT INTO [_variables] ([variable name],[variable value]) VALUES (@name, @value)"
                    sqlCom = New SqlServerCe.SqlCeCommand(sSQL, sqlCon, oTrans)
                    sqlCom.Parameters.AddWithValue("@name", "translation:" & sVariable)
                    sqlCom.Parameters.AddWithValue("@value", sValue)
                    sqlCom.ExecuteNonQuery()
                End If
            End If
        Next

        sqlCom.Dispose()
        oTrans.Commit()
        Catch
            oTrans.Rollback()
            sqlCon.Close()
            Throw
        End Try

        ' The action is logged after the commit, outside the transaction.
        _Vars.RecordAction(sProjectName, sqlCon, "", "Edit Translations", "Edited Translations", Session, Request)
        sqlCon.Close()


        ' The redirect ends the request, so the table is not rebuilt after a save.
        Response.Redirect("../_engine/tools.aspx?projectname=" & sProjectName)


    End Sub
    ''' <summary>
    ''' Same containment test as on the styles page. It uses full paths, adds a trailing separator
    ''' to the folder and ignores case.
    ''' </summary>
    Private Function IsUnderFolder(ByVal sPath As String, ByVal sFolder As String) As Boolean
        Dim sBase As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(sFolder), ".", sFolder))
        If Not sBase.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            sBase = sBase & System.IO.Path.DirectorySeparatorChar
        End If
        Return System.IO.Path.GetFullPath(sPath).StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
