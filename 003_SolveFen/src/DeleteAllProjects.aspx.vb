Imports System.IO
Imports System.Web

Public Class DeleteAllProjects
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            If InStr(HttpContext.Current.Request.Url.Host, "TRIALSITE.EXAMPLE", CompareMethod.Text) > 0 Then
                btnClearOffProjects.Visible = True
            ElseIf InStr(HttpContext.Current.Request.Url.Host, "VENDORSITE.EXAMPLE", CompareMethod.Text) > 0 Then
                btnClearOffProjects.Visible = True
            Else
                divmsg.InnerHtml = "Access Denied."
            End If
        End If
    End Sub

    ''' <summary>
    ''' This click does not delete anything: it lists the projects that would be deleted, then swaps
    ''' the buttons so that a click on btnConfirmDelete does the deletion.
    ''' </summary>
    Protected Sub btnClearOffProjects_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClearOffProjects.Click
        Dim projectsPath As String
        Dim strMess, strFolderName As String
        Dim blnDisplay As Boolean
        Dim dir As DirectoryInfo
        Dim tDirectory As DirectoryInfo

        projectsPath = GetProjectsPath(Request)
        ' The request URL is HTML-encoded here because strMess ends up in InnerHtml.
        strMess = "Server: " + HttpUtility.HtmlEncode(HttpContext.Current.Request.Url.ToString) + "<br/><br/>"
        strMess += "The following projects will be deleted<br/><br/>"

        dir = New DirectoryInfo(projectsPath)
        For Each tDirectory In dir.GetDirectories
            strFolderName = tDirectory.Name
            blnDisplay = False
            ' A folder is kept when its name does not start with TEMPLATE_ (in any case), it
            ' contains data\project.sdf and it has no data\locked.txt. This test must stay the
            ' same as the one in btnConfirmDelete_Click so the list shown matches what gets
            ' deleted. Paths are joined with no separator, so projectsPath must end with one.
            If UCase(Left(strFolderName, 9)) <> "TEMPLATE_" And File.Exists(projectsPath & strFolderName & "\data\project.sdf") And Not File.Exists(projectsPath & strFolderName & "\data\locked.txt") Then
                blnDisplay = True
                If blnDisplay Then
                    strMess += "<span style=""font-family:arial;font-size:10pt"">" & strFolderName & "</span><br/>"
                End If
            End If
        Next

        divmsg.InnerHtml = strMess
        btnClearOffProjects.Visible = False
        btnConfirmDelete.Visible = True
    End Sub

    Protected Sub btnConfirmDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnConfirmDelete.Click
        Dim projectsPath As String
        Dim strMess As String
        Dim dir As DirectoryInfo
        Dim Projects As DirectoryInfo()
        Dim tempProject As DirectoryInfo
        Dim strFolderName As String
        Dim intCounter As Integer

        ' Any failing statement jumps to errhandler, which records the folder name and resumes at
        ' the next statement, so one project that cannot be deleted does not stop the loop.
        On Error GoTo errhandler
        strMess = ""
        projectsPath = GetProjectsPath(Request)

        dir = New DirectoryInfo(projectsPath)
        Projects = dir.GetDirectories
        For Each tempProject In Projects
            strFolderName = tempProject.Name
            If UCase(Left(strFolderName, 9)) <> "TEMPLATE_" And File.Exists(projectsPath & strFolderName & "\data\project.sdf") And Not File.Exists(projectsPath & strFolderName & "\data\locked.txt") Then
                Directory.Delete(projectsPath & strFolderName, True)
                ' Only folders that are really gone are counted, so a delete that failed through
                ' errhandler adds nothing.
                If Not Directory.Exists(projectsPath & strFolderName) Then intCounter += 1
            End If
        Next

        ' Error lines added by errhandler come before the count in the message.
        strMess += "<br/><br/>" & intCounter & " Projects Deleted."
        strMess += "<br/><br/><a href=""default.aspx"">Display Projects</a>"
        divmsg.InnerHtml = strMess
        btnClearOffProjects.Visible = False
        btnConfirmDelete.Visible = False
        Exit Sub
errhandler:
        strMess += "Error deleting " & strFolderName & ": " & Err.Description & " (" & Err.Number & ")<br/>"
        Resume Next
    End Sub
End Class
