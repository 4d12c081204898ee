''' <summary>
''' A backup page that zips a project folder and offers the archive for download. Page_Load hides
''' the wrapper when CanViewForm denies access. The create button checks access again and refuses
''' with the demo message when the session marks the project locked. Otherwise CreateBackup confines
''' the project name to the projects folder, gathers files through GetBackupFiles using the three
''' checkbox options, and zips them to &lt;project&gt;.dhc.zip. It then shows a download link or the
''' error and logs the action in the project's data\project.sdf through RecordAction.
''' </summary>
Public Class tools_backup
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim projectname As String = Request.QueryString("projectname")
        If CanViewForm("tools", projectname, Response, Session) = False Then
            tblwrapper.Style("display") = "none"
            Exit Sub
        End If
    End Sub

    Sub CreateBackup()
        Dim SqlceConnection As System.Data.SqlServerCe.SqlCeConnection
        Dim files(0) As String
        Dim includeimages As Boolean
        Dim includedocs As Boolean
        Dim includestatic As Boolean
        Dim msg As String
        Dim suburl As String
        Dim projectname As String = Request.QueryString("projectname")

        Dim projectpath As String
        Dim projectsPath As String = GetProjectsPath(Request)
        projectpath = projectsPath & projectname & "\"

        Dim destination As String = projectsPath & projectname
        Dim zipfile As String = projectsPath & projectname & ".dhc.zip"
        ' Rejects names that resolve outside projectsPath, e.g. "..\other". An empty name is
        ' rejected too, because destination then equals the base folder.
        If Not IsWithinFolder(projectsPath, destination) Then
            spanMessage.InnerHtml = "<img src='images/error.gif' alt='error'>" & "<strong><font size=5 face=arial>&nbsp;ERROR</font></strong><br><br>" & "Invalid project name."
            Exit Sub
        End If
        includeimages = chkIncludeImages.Checked
        includedocs = chkIncludeDocs.Checked
        includestatic = chkIncludeStatic.Checked

        ' The checkbox flags are passed as the strings "True" or "False".
        GetBackupFiles(files, destination, True, projectname, CStr(includeimages), CStr(includedocs), CStr(includestatic))
        ' An empty return means success; any other text is shown as the error.
        msg = Zip(files, destination, zipfile)
        suburl = Request.Url.AbsoluteUri.Substring(0, Request.Url.AbsoluteUri.LastIndexOf("/_engine") + 1)

        If msg = "" Then
            spanMessage.InnerHtml = "Successfully Created Backup...<br>" _
            & "<a href='" & suburl & projectname & ".dhc.zip'>" _
            & "Click here to download " & projectname & ".dhc.zip</a><br><br>"


        Else
            spanMessage.InnerHtml = "<img src='images/error.gif' alt='error'>" & "<strong><font size=5 face=arial>&nbsp;ERROR</font></strong><br><br>" & msg
        End If


        ' The action is logged whether or not zipping succeeded; Finally closes the connection
        ' even if Open or RecordAction throws.
        SqlceConnection = New System.Data.SqlServerCe.SqlCeConnection("Data Source = " & projectpath & "data\project.sdf")
        Try
            SqlceConnection.Open()
            RecordAction(projectname, SqlceConnection, "", "Create Backup", "Backed up project", Session, Request)
        Finally
            SqlceConnection.Close()
        End Try
    End Sub

    Private Function IsWithinFolder(ByVal basePath As String, ByVal targetPath As String) As Boolean
        Try
            ' GetFullPath resolves ".." segments. The trailing separator added below stops
            ' C:\projects from matching C:\projects2\x. Any path exception returns False.
            Dim fullBase As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(basePath), ".", basePath))
            If Not fullBase.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
                fullBase &= System.IO.Path.DirectorySeparatorChar
            End If
            Dim fullTarget As String = System.IO.Path.GetFullPath(targetPath)
            ' The strict length test excludes the base folder itself, and the comparison ignores
            ' case.
            Return fullTarget.Length > fullBase.Length AndAlso fullTarget.StartsWith(fullBase, System.StringComparison.OrdinalIgnoreCase)
        Catch ex As System.Exception
            Return False
        End Try
    End Function

    Protected Sub btnCreateBackup_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCreateBackup.ServerClick
        If CanViewForm("tools", Request.QueryString("projectname"), Response, Session) = False Then Exit Sub
        ' The lock flag is the session entry "<projectname>_locked", compared to "TRUE" without
        ' regard to case.
        If UCase(Session(Request.QueryString("projectname") & "_locked")) = "TRUE" Then
            spanMessage.InnerHtml = "<img src=""../_engine/images/warning_icon.png"">" & "&nbsp;" & GetDemoMessage()
        Else
            CreateBackup()
        End If
    End Sub
End Class
