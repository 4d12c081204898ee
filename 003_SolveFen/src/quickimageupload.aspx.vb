Imports System.Data.SqlServerCe
Imports System.IO

Public Class QuickImageUpload
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


    End Sub

    ''' <summary>
    ''' btnUpload_ServerClick saves one posted image into the project's images folder. It replies
    ''' with a startup script that either pastes an img tag into the parent page's editor1 or shows
    ''' an alert.
    ''' </summary>
    Protected Sub btnUpload_ServerClick(sender As Object, e As System.EventArgs) Handles btnUpload.ServerClick
        Dim sProjectName As String = Request.QueryString("projectname")

        Dim Projectspath As String = _Misc.GetProjectsPath(Request)
        Dim ProjectPath As String = Projectspath & sProjectName & "\"

        If sProjectName = "" Then Exit Sub

        ' IsProjectFolder rejects names that resolve outside the projects path or onto it exactly,
        ' such as "..".
        If Not IsProjectFolder(Projectspath, ProjectPath) Then Exit Sub

        Dim sExt As String
        Dim sScript As String

        sScript = "<SCRIPT type='text/javascript'>"

        If Not File1.PostedFile Is Nothing And File1.PostedFile.ContentLength > 0 Then
            Dim sFilename As String = Path.GetFileName(File1.PostedFile.FileName)

            ' The last four characters are compared in lower case, so "photo.JPEG" gives "jpeg". A
            ' name shorter than four characters is compared whole.
            sExt = LCase(Microsoft.VisualBasic.Right(sFilename, 4))

            If sExt <> ".gif" And sExt <> ".png" And sExt <> ".jpg" And sExt <> "jpeg" And sExt <> ".bmp" Then
                sScript = sScript & "alert(""The extension '" + Right(sFilename, 4) + "' is not valid."");"
                sScript = sScript & "</Script>"
                ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", sScript)
                Exit Sub
            End If

            ' SaveAs overwrites any existing image with the same file name.
            Dim sPath As String = ProjectPath & "images\" & sFilename

            Try
                File1.PostedFile.SaveAs(sPath)

                ' The file name is HTML-encoded for the src attribute and then JavaScript-encoded,
                ' because the HTML is itself a string literal passed to pasteHtml.
                sScript = sScript & "parent.$find(""editor1"").pasteHtml(""<img src='images/" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.HtmlEncode(sFilename)) & "'/>"");"
            Catch exc As Exception
                sScript = sScript & "alert(""Error: " & exc.Message & """);"
            End Try
        Else
            sScript = sScript & "alert(""Please select a file to upload."");"
        End If

        sScript = sScript & "</Script>"
        ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", sScript)
    End Sub

    ''' <summary>
    ''' IsProjectFolder normalizes both paths and requires the folder to start with the base plus a
    ''' separator, ignoring case, and to be longer than it. For base "C:\p", "C:\p\x\" passes while
    ''' "C:\p\" and "C:\px\" fail. An empty base means the current directory, and any path exception
    ''' returns False.
    ''' </summary>
    Private Shared Function IsProjectFolder(ByVal sBase As String, ByVal sFolder As String) As Boolean
        Try
            Dim sFullBase As String = Path.GetFullPath(If(sBase = "", ".", sBase))
            If Not sFullBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                sFullBase = sFullBase & Path.DirectorySeparatorChar
            End If
            Dim sFullFolder As String = Path.GetFullPath(sFolder)
            Return sFullFolder.Length > sFullBase.Length AndAlso sFullFolder.StartsWith(sFullBase, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function
End Class
