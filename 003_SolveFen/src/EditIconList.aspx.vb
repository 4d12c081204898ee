Imports System.IO
Imports System.Web.UI.WebControls

Public Class EditIconList
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            DisplayIconList()
            lstIcons.SelectedIndex = 0
            imgIcon.Src = lstIcons.SelectedValue
        End If
    End Sub

    ''' <summary>
    ''' Fills lstIcons from the files in the project's images folder whose names start with the
    ''' query-string type and an underscore. The upload and delete handlers call it again to refresh
    ''' the list.
    ''' </summary>
    Sub DisplayIconList()
        'Sub to list all icons in the list
        Dim projectName, AppPath, iconType, projectPath, strImagePath, strFileName As String
        Dim fileList As FileInfo()
        Dim file As FileInfo
        Dim action As DirectoryInfo
        Dim li As ListItem

        projectName = Request.QueryString("projectname")
        AppPath = GetProjectsPath(Request)
        projectPath = AppPath & projectName & "\"
        iconType = Request.QueryString("type")

        If UCase(iconType) = "PAGEICON" Then
            divMessage.InnerHtml = "These icons can be assigned to pages in the contents. Recommended size is 16x16. Allowed formats are .png and .gif"
        Else
            divMessage.InnerHtml = "These icons are applied when the [sibling icon list] or [child icon list] variables are displayed. Recommended size is 64x64. Allowed formats are .png and .gif"
        End If

        lstIcons.Items.Clear()

        If Directory.Exists(AppPath & projectName & "\images") Then
            action = New DirectoryInfo(AppPath & projectName & "\images\")

            fileList = action.GetFiles(iconType & "_*")
            For Each file In fileList
                strFileName = file.Name
                ' Removes the 4-character extension and then the type prefix with its underscore.
                ' For example, type pageicon and file pageicon_home.png give pageicon_home, then
                ' home.
                strFileName = Left(strFileName, Len(strFileName) - 4)
                strFileName = Right(strFileName, Len(strFileName) - Len(iconType) - 1)
                li = New ListItem
                ' The value is a URL relative to this page and is used as the preview image
                ' source. btnDeleteIcon_Click turns it back into a disk path.
                li.Value = "../" & projectName & "/images/" & file.Name
                li.Text = strFileName
                lstIcons.Items.Add(li)
            Next
        End If
    End Sub

    Protected Sub btnUpload_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnUpload.ServerClick
        Dim projectName, projectPath, message, strFileType, strExtension, strFileName, strPathToSave As String
        Dim AppPath As String

        projectName = Request.QueryString("projectname")
        AppPath = GetProjectsPath(Request)
        projectPath = AppPath & projectName & "\"
        strFileType = Request.QueryString("type")

        ' Without a project name nothing is saved and no script is registered.
        If projectName = "" Then Exit Sub

        'If there is a file selected, we try to save the file
        'first we build the message onto the window
        message = "<SCRIPT type='text/javascript'>"
        If File1.PostedFile IsNot Nothing AndAlso File1.PostedFile.ContentLength > 0 Then
            strFileName = Path.GetFileName(File1.PostedFile.FileName)

            ' Only the last four characters are checked, after lowercasing, so .PNG and .Gif also
            ' pass.
            strExtension = LCase(Microsoft.VisualBasic.Right(strFileName, 4))
            If strExtension <> ".gif" And strExtension <> ".png" Then
                message += "alert(""Page icons must have the extension .png or .gif"");"
                message += "</Script>"
                ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", message)
                Exit Sub
            End If
            ' Saved names are lowercased, use underscores for spaces and carry the type prefix.
            ' For example, type pageicon and My Icon.PNG become pageicon_my_icon.png.
            strFileName = Replace(strFileName, " ", "_")
            strFileName = LCase(strFileName)
            strPathToSave = projectPath & "images\" & strFileType & "_" & strFileName

            'Now save the file to the server
            Try
                ' Both checks work on resolved paths. A project name or type that uses .. to point
                ' outside the projects folder, or outside its images folder, is rejected instead
                ' of saved.
                If IsWithinFolder(AppPath, projectPath) AndAlso IsWithinFolder(projectPath & "images\", strPathToSave) Then
                    File1.PostedFile.SaveAs(strPathToSave)
                    DisplayIconList()
                Else
                    message += "alert(""The file could not be saved to the project's image folder."");"
                End If
            Catch ex As Exception
                message += "alert(""Error: " & ex.Message() & """);"
            End Try
        Else
            message += "alert(""Please select a file to upload."");"
        End If
        message += "</Script>"
        ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", message)
    End Sub

    Protected Sub btnDeleteIcon_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDeleteIcon.Click
        Dim projectName, projectPath, iconFile, AppPath As String

        projectName = Request.QueryString("projectname")
        AppPath = GetProjectsPath(Request)
        projectPath = AppPath & projectName & "\"

        iconFile = lstIcons.SelectedValue
        ' Reverses the ListItem value built in DisplayIconList: ../proj/images/x.png becomes
        ' AppPath followed by proj\images\x.png.
        iconFile = Replace(iconFile, "../", AppPath)
        iconFile = Replace(iconFile, "/", "\")
        ' The selected value is empty when nothing is chosen. The delete is guarded by the same
        ' containment checks as the upload.
        If iconFile <> "" AndAlso IsWithinFolder(AppPath, projectPath) AndAlso IsWithinFolder(projectPath & "images\", iconFile) Then
            File.Delete(iconFile)
        End If
        DisplayIconList()
    End Sub

    ''' <summary>
    ''' Compares fully resolved paths. The separator appended to the base stops a sibling such as
    ''' C:\p\proj2 from matching the base C:\p\proj. The comparison ignores case, and an empty base
    ''' means the current directory.
    ''' </summary>
    Private Shared Function IsWithinFolder(ByVal basePath As String, ByVal targetPath As String) As Boolean
        Dim fullBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(basePath), ".", basePath))
        If Not fullBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            fullBase &= Path.DirectorySeparatorChar
        End If
        Return Path.GetFullPath(targetPath).StartsWith(fullBase, StringComparison.OrdinalIgnoreCase)
    End Function
End Class
