Imports Telerik.Web.UI

Public Class EmailPrompt
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs only on the first request, so any text the user edits in the fields is kept when the
    ''' Send button posts back.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Page.IsPostBack = False Then
            EditorSetup()
            Dim strPrompt As String
            strPrompt = Request.QueryString("prompt")
            ' UCase makes the test-mode keyword case-insensitive and swaps it for a fixed HTML
            ' notice. Any other prompt is HTML-encoded, so markup in it shows as literal text in
            ' the label.
            If UCase(strPrompt) = "SHOWTESTMESSAGE" Then
                strPrompt = "<div style=""width:100%;height:100%;border:3px solid #FCE89C;padding:5px""><img src=""images/warning_icon.png"" hspace=""5"" align=""left""><strong>Project Test Mode</strong><br>This email prompt will appear while this project is in test mode. After a password is assigned to the 'admin' username, this email message will be sent automatically.</div>"
            Else
                strPrompt = Server.HtmlEncode(strPrompt)
            End If
            lblPrompt.Text = strPrompt

            txtFrom.Text = Request.QueryString("from")
            txtTo.Text = Request.QueryString("to")
            txtSubject.Text = Request.QueryString("subject")
            ' The body arrives entity-encoded in the query string and is decoded here, so the
            ' editor receives it as HTML content.
            editor1.Content = Server.HtmlDecode(Request.QueryString("body"))
        End If
    End Sub

    ''' <summary>
    ''' Puts the editor in design mode and points its toolbar file and image folders at paths under
    ''' the application root, which is worked out from the request URL.
    ''' </summary>
    Public Sub EditorSetup()
        Dim strProjectName As String
        strProjectName = Request.QueryString("projectname")
        editor1.EditModes = EditModes.Design
        Dim strRootPath As String = Request.Url.AbsolutePath
        ' In a virtual directory, this removes the application path from the front of the URL
        ' path. Spaces are counted as %20 to match the escaped URL. For example, "/My App" counts
        ' as 9 characters, so "/My%20App/x/_engine/EmailPrompt.aspx" becomes
        ' "/x/_engine/EmailPrompt.aspx".
        If Request.ApplicationPath <> "/" Then strRootPath = Mid(strRootPath, Len(Request.ApplicationPath.Replace(" ", "%20")) + 1)

        ' Removing the page's own path, compared case-insensitively, leaves the folder prefix. For
        ' example, "/x/_engine/EmailPrompt.aspx" becomes "/x/" and "/_engine/EmailPrompt.aspx"
        ' becomes "/". Prefixing "~" then makes the app-relative paths below.
        strRootPath = Replace(strRootPath, "_engine/EmailPrompt.aspx", "", , , CompareMethod.Text)

        Dim arrTemp() As String
        editor1.ToolsFile = "~" & strRootPath & "_engine/ToolsFile_Email.xml"
        arrTemp = New String() {"~" & strRootPath & strProjectName & "/images"}
        ' If the project name would resolve outside the root folder, for example through "..", the
        ' image manager gets no folders at all.
        If Not IsProjectPathContained(strRootPath, strProjectName) Then arrTemp = New String() {}
        ' The same array sets the upload, view and delete paths, so all three always allow the
        ' same folder, or none.
        CType(editor1.ImageManager, Global.Telerik.Web.UI.FileExplorer.FileExplorerConfiguration).UploadPaths = arrTemp
        CType(editor1.ImageManager, Global.Telerik.Web.UI.FileExplorer.FileExplorerConfiguration).ViewPaths = arrTemp
        CType(editor1.ImageManager, Global.Telerik.Web.UI.FileExplorer.FileExplorerConfiguration).DeletePaths = arrTemp
        editor1.ImageManager.EnableImageEditor = False
        editor1.ImageManager.EnableThumbnailLinking = False
    End Sub

    ''' <summary>
    ''' Both paths are made absolute and given one trailing backslash before the prefix test, so
    ''' "C:\root\" cannot match "C:\rootX\". A null project name is treated as empty and gives
    ''' root\images.
    ''' </summary>
    Private Function IsProjectPathContained(ByVal strRootPath As String, ByVal strProjectName As String) As Boolean
        Dim strBase As String = System.IO.Path.GetFullPath(Server.MapPath("~" & strRootPath)).TrimEnd("\"c) & "\"
        Dim strTarget As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(strBase, If(strProjectName, "") & "/images")).TrimEnd("\"c) & "\"
        Return strTarget.StartsWith(strBase, StringComparison.OrdinalIgnoreCase)
    End Function

    Protected Sub btnSend_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSend.Click
        Dim mystr As String
        Dim strProjectName As String
        strProjectName = Request.QueryString("projectname")
        Dim strResponse As String
        ' The SMTP settings come from session entries whose keys start with the project name. They
        ' are passed on as stored.
        strResponse = _Dataset.SendEmail(txtTo.Text, txtFrom.Text, txtSubject.Text, editor1.Content,
                                       Session(strProjectName & "_prop_SMTPServer"),
                                       Session(strProjectName & "_prop_SMTPUsername"),
                                       Session(strProjectName & "_prop_SMTPPassword"), Session(strProjectName & "_prop_SMTPEnableSSL"),
                                       Session(strProjectName & "_prop_SMTPPort"))
        mystr = "<SCRIPT type='text/javascript'>"
        If strResponse <> "" Then 'If a response is returned then alert it else close prompt window
            ' JavaScriptStringEncode escapes quotes and line breaks, so the response can sit
            ' inside the double-quoted alert argument.
            mystr = mystr & "alert(""" & HttpUtility.JavaScriptStringEncode(strResponse) & """);"
        Else
            mystr = mystr & "CloseWindow();"
        End If
        mystr = mystr & "</Script>"
        ' The fixed type and key register one startup script per response.
        ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", mystr)
    End Sub
End Class
