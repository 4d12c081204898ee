Imports Telerik.Web.UI
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Web.Security
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlServerCe
Imports System
Imports Microsoft.VisualBasic
Imports System.Web.HttpServerUtility
Imports System.Text
Imports System.Collections.Generic
Partial Public Class tools_skins
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Page_Load runs before any control click handler on a postback, so the setup and message
    ''' reset here happen ahead of the button handlers further down.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sProjectName As String = Request.QueryString("projectname")
        ' The project path is the projects root plus the query-string name and a trailing
        ' backslash; for example, root C:\projects\ and name demo give C:\projects\demo\. Every
        ' file operation below appends file names directly to it.
        Dim sProjectPath As String = _Misc.GetProjectsPath(Request) & sProjectName & "\"
        
        'Check Permission
        If UCase(Request.QueryString("action"))<>"SHOWSKINCOLLECTION" Then
            ' Every action except SHOWSKINCOLLECTION must pass the manageskins permission check
            ' and resolve to a folder inside the projects root. Otherwise the main table is hidden
            ' and the load stops here.
            If _Misc.CanViewForm("manageskins", sProjectName, Response, Session) = False OrElse Not IsInsideFolder(sProjectPath, _Misc.GetProjectsPath(Request)) Then tblwrapper.Style("display") = "none" : Exit Sub
        End If
                
        ' On a first GET with action DOWNLOADSKIN, the archive named by the skin query value is
        ' fetched and extracted into the project folder.
        If Page.IsPostBack = False And UCase(Request.QueryString("action"))="DOWNLOADSKIN" then  
            DownloadSkin(sProjectName, sProjectPath, Request.QueryString("skin"))
        End If
        
        If Page.IsPostBack = False Then
            ' Action values are compared upper-cased, so showskincollection and ShowSkinCollection
            ' pick the same branch. Absent or unknown actions only get the grid below.
            Select Case UCase(Request.QueryString("action"))
                Case "SHOWSKINCOLLECTION"
                   ShowSkinList()
                Case "DOWNLOADSKIN"
                    DownloadSkin(sProjectName, sProjectPath, Request.QueryString("skin"))
            End Select
        End If
        
        ' The grid is filled only on the first GET. Postback handlers that change skins call
        ' DisplaySkinList themselves after their change.
        If Page.IsPostBack = False Then DisplaySkinList(sProjectName)
        
        ' Because click handlers run after this, clearing the message row on every request still
        ' lets a handler in the same request show a new message.
        tdMsg.InnerHtml = "" : trMsg.Style("display") = "none"
    End Sub
    
    ''' <summary>
    ''' Builds a two-column table from the project folder's skin_ files and binds it to the grid.
    ''' Column skinname holds the bare skin name; previewImage holds an img tag that grows to
    ''' natural height on hover.
    ''' </summary>
    Sub DisplaySkinList(ByVal sProjectName As String)
        Dim sPhysicalProjectPath As String = _Misc.GetProjectsPath(Request)
        Dim sProjectPath As String = sPhysicalProjectPath & sProjectName & "\"
        Dim link As String = ""
        Dim ds As New Data.DataSet()
        Dim dt As New Data.DataTable
        dt.Columns.Add("skinname")
        dt.Columns.Add("previewImage")
        
        Dim sSkinName As String, sPreviewImage As String
        Dim Column(1) As String
        
        Dim DirInfo As New System.IO.DirectoryInfo(sProjectPath)
        ' Each skin_ file is one row. The pattern matches any extension, while the trimming below
        ' removes exactly four characters, which fits a name such as skin_blue.htm.
        For Each file As System.IO.FileInfo In DirInfo.GetFiles("skin_*")
            sSkinName = file.Name
            ' Worked example: skin_blue.htm (13 chars) loses 4 to give skin_blue, then Right keeps
            ' 9 - 5 = 4 chars, giving blue.
            sSkinName = Left(sSkinName, Len(sSkinName) - 4) 'remove file ext
            sSkinName = Right(sSkinName, Len(sSkinName) - 5) 'remove left part of name
            ' The preview path is relative to this page and points at
            ' images_<skin>/screenshot_preview.gif, the file btnCompileSkins_Click puts there when
            ' it is missing.
            sPreviewImage = "<img src=""../" & sProjectName & "/images_" & sSkinName & "/screenshot_preview.gif"" style=""height:20px"" onmouseover=""this.style.height=''"" onmouseout=""this.style.height='20px'""/>"
            Column(0) = sSkinName
            Column(1) = sPreviewImage
            ' Adding a string array fills columns by position, so index 0 lands in skinname and
            ' index 1 in previewImage.
            dt.Rows.Add(Column)
        Next
        
        ds.Tables.Add(dt)
        
        'Bind the results to the grid
        grid_skins.DataSource = ds
        ' Rebind makes the grid read the new DataSource, so renamed, copied or deleted skins
        ' appear after each postback handler calls this method.
        grid_skins.Rebind()
    End Sub
    
    ''' <summary>
    ''' Removes a skin: first its images_ folder, then its htm, css and zip files, then records the
    ''' deletion in the project's SQL Server CE database.
    ''' </summary>
    Sub DeleteSkin(sProjectName As String,sProjectPath As String, sSkinName As String)
        Dim cn As SqlCeConnection, objDirectory As DirectoryInfo, objFile As FileInfo
        ' The path guard and the demo lock are tested before anything is removed. A locked
        ' project, where Session "<project>_locked" is TRUE in any case, gets the demo message
        ' written to the response and no change.
        If Not IsInsideFolder(sProjectPath, _Misc.GetProjectsPath(Request)) Then Exit Sub
        
        'If this is the demo version, display demo message        
        If UCase(Session(sProjectName & "_locked")) = "TRUE" Then Response.Write("<img src=""../_engine/images/warning_icon.png"">&nbsp;" & _Misc.GetDemoMessage() ) : exit sub
        
        'Delete skin folder
        Try
            ' The recursive delete runs first. If it throws, the error names the folder and the
            ' method returns before any skin file is touched, so the skin stays in the grid.
            Directory.Delete(sProjectPath & "images_" & sSkinName,True)
        Catch ex As Exception
            Response.Write("<img src=""../_engine/images/warning_icon.png"">&nbsp;<font size=3>Error: Cannot delete folder '" & sProjectPath & "images_" & sSkinName & "'.</font><br><br>Error: " & EX.message )
            exit sub
        End Try
            
        'Delete Skin Files
        If File.Exists(sProjectPath &  "skin_" & sSkinname & ".htm") Then File.Delete(sProjectPath &  "skin_" & sSkinname & ".htm")
        If File.Exists(sProjectPath &  "style_" & sSkinname & ".css") Then File.Delete(sProjectPath &  "style_" & sSkinname & ".css")
        ' Both the archive saved by DownloadSkin (<skin>_fromserver.skin.zip) and the one built by
        ' btnCompileSkins_Click (<skin>.skin.zip) are removed when present.
        If File.Exists(sProjectPath &  sSkinName & "_fromserver.skin.zip") Then File.Delete(sProjectPath & sSkinName & "_fromserver.skin.zip")
        If File.Exists(sProjectPath &  sSkinName & ".skin.zip") Then File.Delete(sProjectPath & sSkinName & ".skin.zip")
        
        'Log the action in the database                                
        cn = new SQLceConnection( "Data Source = " & sProjectPath & "data\project.sdf" )
        ' The log goes to data\project.sdf in the project folder through _Vars.RecordAction, using
        ' a connection opened here and closed right after the call.
        cn.Open()
        _Vars.RecordAction( sProjectName, cn, "", "Delete Skin", "Deleted Skin '" & sSkinName & "'", Session, Request )
        cn.Close()
    End Sub
    
    ''' <summary>
    ''' Duplicates a skin under a new name. It copies the htm and css files, rewrites old-name
    ''' references inside the copies, copies the image folder, then logs the copy.
    ''' btnCopySkin1_Click validates the new name and rejects an existing skin_ file before calling
    ''' this.
    ''' </summary>
    Sub CopySkin(sProjectName As String, sProjectPath As String, sSkinName As String, sCopyTo As String)
        Dim sMsg As String , cn As SQLceConnection , sTemplate As String, sr As StreamReader, sw As StreamWriter
        Dim objDirectory As DirectoryInfo, objFile As FileInfo
        ' Same guard and demo-lock rule as DeleteSkin; no file is created while either blocks.
        If Not IsInsideFolder(sProjectPath, _Misc.GetProjectsPath(Request)) Then Exit Sub
        
         'If this is the demo version, display demo message        
        If UCase(Session(sProjectName & "_locked")) = "TRUE" Then Response.Write("<img src=""../_engine/images/warning_icon.png"">&nbsp;" & _Misc.GetDemoMessage() ) : exit sub
        
        'Copy Skin file
        If File.Exists(sProjectPath &  "skin_" & sSkinname & ".htm") Then File.Copy(sProjectPath &  "skin_" & sSkinname & ".htm", sProjectPath &  "skin_" & sCopyTo & ".htm")
        
        'Copy Skin CSS file
        If File.Exists(sProjectPath &  "style_" & sSkinname & ".css") Then  File.Copy(sProjectPath &  "style_" & sSkinname & ".css", sProjectPath &  "style_" & sCopyTo & ".css")
        
        'Change the css file name in the skin_ file and save the changes.
        sr  = New StreamReader(sProjectPath &  "skin_" & sCopyTo & ".htm")
        ' The new htm file is read back whole so its references can be rewritten in memory and
        ' written over the copy.
        sTemplate = sr.ReadToEnd() : sr.close
        ' Replace starts at position 1, changes every occurrence (count -1) and ignores case.
        ' Copying blue to red turns style_blue.css into style_red.css.
        sTemplate = Replace(sTemplate,"style_" & sSkinName & ".css","style_" & sCopyTo & ".css",1,-1,CompareMethod.Text)
        ' The trailing slash limits the change to folder references: images_blue/logo.gif becomes
        ' images_red/logo.gif, while images_bluesky/ is left as it is.
        sTemplate = Replace(sTemplate,"images_" & sSkinName & "/","images_" & sCopyTo & "/",1,-1,CompareMethod.Text)
        ' Append is False, so the copy is overwritten with the rewritten text, encoded as UTF-8.
        sw = New StreamWriter(sProjectPath &  "skin_" & sCopyTo & ".htm" , false, System.Text.Encoding.UTF8)
        sw.write(sTemplate) : sw.close
        
        'Change the image folder path in the css file and save the changes
        sr  = New StreamReader(sProjectPath &  "style_" & sCopyTo & ".css")
        sTemplate = sr.ReadToEnd() : sr.close
        ' The css file gets only the folder rewrite, because it refers to images and not to its
        ' own file name.
        sTemplate = Replace(sTemplate,"images_" & sSkinName & "/","images_" & sCopyTo & "/",1,-1,CompareMethod.Text)
        sw = New StreamWriter(sProjectPath &  "style_" & sCopyTo & ".css" , false, System.Text.Encoding.UTF8)
        sw.write(sTemplate) : sw.close
            
        'Copy Skin Image folder
        _Misc.CopyDirectory(sProjectPath &  "images_" & sSkinName, sProjectPath & "images_" & sCopyTo)

        'Log the action in the database                                
        cn = new SQLceConnection( "Data Source = " & sProjectPath & "data\project.sdf" )
        cn.Open()
        ' The log entry records both the source and target names.
        _Vars.RecordAction( sProjectName, cn, "", "Copy Skin", "Copied Skin from '" & sSkinName & "' to '" & sCopyTo & "'", Session, Request )
        cn.Close()
    End Sub
    
    ''' <summary>
    ''' Renames a skin in place. It moves the images_ folder, then the htm and css files, rewrites
    ''' old-name references inside the moved files, and logs the rename. Moving the folder comes
    ''' first, so if that move throws, for example when images_&lt;new&gt; already exists, the
    ''' method returns before any file is renamed.
    ''' </summary>
    Sub RenameSkin(sProjectName As String,sProjectPath As String, sSkinName As String, sRenameTo As String)
        Dim sMsg As String, sTemplate As String, sErr As String, sr As StreamReader, sw As StreamWriter
        Dim objDirectory As DirectoryInfo, objFile As FileInfo, cn As SQLceConnection
        ' Same guard and demo-lock rule as DeleteSkin and CopySkin.
        If Not IsInsideFolder(sProjectPath, _Misc.GetProjectsPath(Request)) Then Exit Sub
        
        
         'If this is the demo version, display demo message        
        If UCase(Session(sProjectName & "_locked")) = "TRUE" Then Response.Write("<img src=""../_engine/images/warning_icon.png"">&nbsp;" & _Misc.GetDemoMessage() ) : exit sub

        'Rename the skin image folder
        Try
            Dim oSourceFolderInfo As DirectoryInfo = New DirectoryInfo(sProjectPath & "images_" & sSkinName & "/")
            ' DirectoryInfo.MoveTo renames the folder within the project folder; the source and
            ' target differ only in the name after images_.
            oSourceFolderInfo.MoveTo(sProjectPath & "images_" & sRenameTo)
        Catch ex As Exception
            sErr = "<img src=""images/error.gif"">&nbsp;<span style=""color:white;"">Error: Cannot rename the skin '" & sSkinName & "'.<br><br>Error: " & ex.Message & "</span>"
            exit sub
        End Try

        'Rename Skin file
        If File.Exists(sProjectPath &  "skin_" & sSkinname & ".htm") Then File.Move(sProjectPath &  "skin_" & sSkinname & ".htm", sProjectPath &  "skin_" & sRenameTo & ".htm")
        
        'Rename Skin CSS file
        If File.Exists(sProjectPath &  "style_" & sSkinname & ".css") Then  File.Move(sProjectPath &  "style_" & sSkinname & ".css", sProjectPath &  "style_" & sRenameTo & ".css")
        
        'Change the css file name in the skin_ file and save the changes.
        sr  = New StreamReader(sProjectPath &  "skin_" & sRenameTo & ".htm")
        sTemplate = sr.ReadToEnd() : sr.close
        ' Same case-insensitive, all-occurrence rewrite as in CopySkin, applied to the moved htm
        ' file under its new name.
        sTemplate = Replace(sTemplate,"style_" & sSkinName & ".css","style_" & sRenameTo & ".css",1,-1,CompareMethod.Text)
        sTemplate = Replace(sTemplate,"images_" & sSkinName & "/","images_" & sRenameTo & "/",1,-1,CompareMethod.Text)
        sw = New StreamWriter(sProjectPath &  "skin_" & sRenameTo & ".htm" , false, System.Text.Encoding.UTF8)
        sw.write(sTemplate) : sw.close

        'Change the image folder path in the css file and save the changes
        sr  = New StreamReader(sProjectPath &  "style_" & sRenameTo & ".css")
        sTemplate = sr.ReadToEnd() : sr.close
        ' Only images_<old>/ references change in the css; a name followed by other text stays
        ' untouched.
        sTemplate = Replace(sTemplate,"images_" & sSkinName & "/","images_" & sRenameTo & "/",1,-1,CompareMethod.Text)
        sw = New StreamWriter(sProjectPath &  "style_" & sRenameTo & ".css" , false, System.Text.Encoding.UTF8)
        sw.write(sTemplate) : sw.close

        'Log the action in the database                                
        cn = new SQLceConnection( "Data Source = " & sProjectPath & "data\project.sdf" )
        cn.Open()
        ' The log entry records both the old and new names.
        _Vars.RecordAction( sProjectName, cn, "", "Rename Skin", "Renamed Skin from '" & sSkinName & "' to '" & sRenameTo & "'", Session, Request )
        cn.Close()
    End Sub
    
    ''' <summary>
    ''' Downloads skinlist.txt from the collection URL in Application("SkinCollectionURL") into the
    ''' project folder. It reads one skin name per line, sorts the names and writes a clickable
    ''' preview tile for each into tdSkinCollection.
    ''' </summary>
    Sub ShowSkinCollection()
        Dim sWebPageCode As String, sSkinListURL As String = String.empty, sFileName as String = string.empty
        Dim Files() As String, i as integer, s As String, sProjectName As String, sProjectPath As String, sPhysicalProjectPath As String
        ' Slot 0 is never filled; lines are appended from index 1, which is why the tile loop
        ' starts at 1.
        Redim Files(0)
        sProjectName = Request.QueryString("projectname")
        sPhysicalProjectPath = _Misc.GetProjectsPath(Request)
        sProjectPath = sPhysicalProjectPath & sProjectName & "\"
        
        Dim strSkinCollectionURL As String = Application("SkinCollectionURL")
        ' The URL is used as a plain prefix for skinlist.txt, images_ folders and default.aspx, so
        ' it needs a trailing slash for those paths to join.
        If strSkinCollectionURL = "" Then
            tdSkinCollection.InnerHtml = "<img src=""images/warning_icon.png"">&nbsp;Error: Skin Collection URL not defined in the application database" : exit sub
        End If
            
        ' Only values starting with http: (any case) pass this check; anything else stops with an
        ' error message.
        If UCASE(left(strSkinCollectionURL,5)) <> "HTTP:" Then
            tdSkinCollection.InnerHtml = "<img src=""images/warning_icon.png"">&nbsp;Error: Skin Collection URL defined in the application database is not valid" : exit sub
        End If
        
        sWebPageCode = "<span style=""color:#222222;font-size:14pt"">Skin Collection.</span><br/><span style=""color:#555555;font-size:8pt"">Click a skin image below to download it.<br/></span>"
        
        ' The project folder must resolve inside the projects root, because the list file is saved
        ' there.
        If Not IsInsideFolder(sProjectPath, sPhysicalProjectPath) Then
            tdSkinCollection.InnerHtml = "<img src=""images/warning_icon.png"">&nbsp;Error: Project name is not valid" : exit sub
        End If
        
        'download the skin list from the server
        Try
            Dim objWebClient as New System.Net.WebClient
            sSkinListURL = Application("SkinCollectionURL") & "skinlist.txt"
            ' sFileName gets the text after the last slash, which here is skinlist.txt.
            sFileName = sSkinListURL.Substring(sSkinListURL.LastIndexOf("/") + 1)
            ' A previous copy is deleted first so the reader below only sees this download.
            if File.Exists(sProjectPath & "skinlist_fromserver.txt") then File.Delete(sProjectPath & "skinlist_fromserver.txt")
            objWebClient.DownloadFile(sSkinListURL, sProjectPath & "skinlist_fromserver.txt")
            
            ' s goes to the client-side downloadskin call as the text true or false, marking
            ' whether this page was opened with action SHOWSKINCOLLECTION.
            if UCase(Request.QueryString("action"))="SHOWSKINCOLLECTION" then
                s="true"
            Else
                s="false"
            end if
            
            Dim sr As StreamReader = New StreamReader(sProjectPath & "skinlist_fromserver.txt")
            ' Peek returns -1 at the end of the stream. Each line grows the array by one, so n
            ' lines give an upper bound of n.
            Do While sr.Peek() <> -1
                redim preserve files(ubound(files) + 1)
                files(ubound(files)) = sr.ReadLine()
            Loop
            sr.Close()
        Catch hwe As System.Net.HttpListenerException
            ' Any failure while downloading or reading ends the method with the URL and the
            ' exception message shown in the collection cell.
            tdSkinCollection.InnerHtml = "<img src=""images/warning_icon.png"">&nbsp;Error accessing " & sSkinListURL & " - " & hwe.Message : exit sub
        Catch ex As Exception
            tdSkinCollection.InnerHtml = "<img src=""images/warning_icon.png"">&nbsp;Error accessing " & sSkinListURL & " - " & ex.Message : exit sub
        End Try
        
        'Sort files in ascending order
        System.Array.Sort(Files)
        
        'create a link for each skin in the list
        For i = 1 To ubound(files)
            ' The names come from a remote file, so each use is encoded for its context.
            ' HtmlEncode is for visible text, EscapeDataString is for URL parts, and
            ' JavaScriptStringEncode followed by HtmlEncode is for a JS string inside an HTML
            ' attribute. The browser decodes the attribute before the script sees it.
            Dim sSkinHtml As String = HttpUtility.HtmlEncode(Files(i)), sSkinUrl As String = Uri.EscapeDataString(Files(i)), sSkinJs As String = HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(Files(i)))
            ' Without a project name, clicking a tile opens the skin's default.aspx on the
            ' collection server in a new window. With a project name, it calls downloadskin with
            ' the project, skin, the s flag and the collection URL.
            if sProjectName="" then
                sWebPageCode = sWebPageCode & "<div style=""float:left;padding-right:10px;padding-top:10px;"">" & sSkinHtml & "<br/><img src=""" & strSkinCollectionURL & "images_" & sSkinUrl & "/screenshot_preview.gif"" style=""cursor:pointer"" alt=""Click to view this skin fullscreen"" onclick=""window.open('" & strSkinCollectionURL & "default.aspx?skin=" & sSkinUrl & "','_blank')""/></div>"
            else
                sWebPageCode = sWebPageCode & "<div style=""float:left;padding-right:10px;padding-top:10px;"">" & sSkinHtml & "<br/><img src=""" & strSkinCollectionURL & "images_" & sSkinUrl & "/screenshot_preview.gif"" style=""cursor:pointer"" alt=""Click to download this skin"" onclick=""downloadskin('" & HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(sProjectName)) & "','" & sSkinJs & "','" & s & "','" & strSkinCollectionURL & "')""/></div>"
            End if
        Next
        
        'Add code to web page
        tdSkinCollection.InnerHtml = sWebPageCode
    End Sub
    
    ''' <summary>
    ''' Fetches &lt;skin&gt;.skin.zip from the collection URL, extracts it into the project folder
    ''' and logs the download. With makeactiveskin=true, it also makes the skin the session's skin
    ''' and sends the parent window to the project's default page.
    ''' </summary>
    Sub DownloadSkin(sProjectName As String, sProjectPath As String, sSkinName As String)
        Dim sScript As String, sSkinListURL As String = string.empty, sFileName as String = String.Empty, cn As SQLceConnection
        
        ' With makeactiveskin set, the main table is hidden, because the startup script below
        ' moves the parent window away.
        If UCASE(Request.QueryString("makeactiveskin")) = "TRUE" Then tblwrapper.Style("display") = "none"
        
        ' Empty names and names with characters invalid in file names, path separators included,
        ' are rejected, since the name is joined into both a URL and a local file path.
        If String.IsNullOrEmpty(sSkinName) OrElse sSkinName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse Not IsInsideFolder(sProjectPath, _Misc.GetProjectsPath(Request)) Then
            tdSkinCollection.InnerHtml = "<img src=""images/warning_icon.png"">&nbsp;Error: Skin or project name is not valid" : exit sub
        End If
                
        'download the skin archive from the server
        Try
            Dim objWebClient as New System.Net.WebClient
            ' The archive is saved as <skin>_fromserver.skin.zip, the same name DeleteSkin
            ' removes, after any older copy is deleted.
            sSkinListURL = Application("SkinCollectionURL") & sSkinName & ".skin.zip"
            sFileName = sSkinListURL.Substring(sSkinListURL.LastIndexOf("/") + 1)
            if File.Exists(sProjectPath & sSkinName & "_fromserver.skin.zip") = True then File.Delete(sProjectPath & sSkinName & "_fromserver.skin.zip")
            objWebClient.DownloadFile(sSkinListURL, sProjectPath & sSkinName & "_fromserver.skin.zip")
    
            'extract zip
            _Misc.ExtractArchive(sProjectPath & sSkinName & "_fromserver.skin.zip",sProjectPath)
                
            if UCASE(Request.QueryString("makeactiveskin")) = "TRUE" then
                ' Session key "<project>_skin" gets the new skin before the redirect script is
                ' registered, so the project page loaded next has it in the session.
                Session(sProjectName & "_skin") = sSkinName
                sScript = "<SCRIPT type='text/javascript'>"
                sScript = sScript & "parent.window.location.href=""../" & sProjectName & "/default.aspx"";"
                sScript = sScript & "</Script>"
                ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", sScript)
            end If
            
            'Log the action in the database
            cn = new SQLceConnection( "Data Source = " & sProjectPath & "data\project.sdf" )
            cn.Open()
            ' Logging sits inside the Try, so a database failure shows the same Error accessing
            ' message as a failed download.
            _Vars.RecordAction( sProjectName, cn, "", "Download Skin", "Downloaded Skin '" & sSkinName & "'", Session, Request )
            cn.Close()
       
        Catch hwe As System.Net.HttpListenerException
            tdSkinCollection.InnerHtml = "<img src=""images/warning_icon.png"">&nbsp;Error accessing " & sSkinListURL & " - " & hwe.Message : exit sub
        Catch ex As Exception
            tdSkinCollection.InnerHtml = "<img src=""images/warning_icon.png"">&nbsp;Error accessing " & sSkinListURL & " - " & ex.Message : exit sub
        End Try
    End Sub
    
    ''' <summary>
    ''' Returns True only when sPath resolves to sBase or a folder below it. Both paths are made
    ''' absolute, and empty ones become the current directory. Each gets a trailing separator so
    ''' that C:\proj2\ is not accepted under base C:\proj\.
    ''' </summary>
    Private Function IsInsideFolder(ByVal sPath As String, ByVal sBase As String) As Boolean
        Try
            ' GetFullPath also collapses .. segments: base C:\p with path C:\p\..\x gives C:\p\
            ' and C:\x\, so the result is False.
            Dim sFullBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(sBase), ".", sBase))
            If Not sFullBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then sFullBase &= Path.DirectorySeparatorChar
            Dim sFullPath As String = Path.GetFullPath(If(String.IsNullOrEmpty(sPath), ".", sPath))
            If Not sFullPath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then sFullPath &= Path.DirectorySeparatorChar
            ' The comparison ignores case, matching how Windows treats folder names.
            Return sFullPath.StartsWith(sFullBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' Paths that GetFullPath cannot resolve, such as ones with invalid characters, count
            ' as outside.
            Return False
        End Try
    End Function
    
    ''' <summary>
    ''' Writes skinlist.txt listing every skin in the project, newest first. For each skin it adds a
    ''' placeholder preview image when missing and builds &lt;skin&gt;.skin.zip from its htm, css
    ''' and image files.
    ''' </summary>
    Protected Sub btnCompileSkins_Click(sender As Object, e As EventArgs) Handles btnCompileSkins.Click
        If _Misc.CanViewForm("manageskins", Request.QueryString("projectname"), Response, Session) = False Then Exit Sub
        Dim sPhysicalApplicationPath As String, i As Integer, sSkinName As String, sPhysicalProjectPath As String, sProjectName As String
        Dim Files() As String
        Redim Files(0)
        ' This takes the folder of the requested page; for example, C:\site\tools\skins.aspx gives
        ' C:\site\tools\.
        sPhysicalApplicationPath = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        sProjectName = Request.QueryString("projectname")
        Dim sPhysicalProjectsPath = String.Concat(_Misc.GetProjectsPath(Request))
        sPhysicalProjectPath = String.Concat(sPhysicalProjectsPath, sProjectName, "\")
        ' Nothing is written unless the project folder resolves inside the projects root.
        If Not IsInsideFolder(sPhysicalProjectPath, sPhysicalProjectsPath) Then Exit Sub
        
        'create skinlist file in projecs folder
        Dim sw As StreamWriter
        ' The list is opened before the loop and receives one skin name per line, the format
        ' ShowSkinCollection reads.
        sw = New StreamWriter(sPhysicalProjectPath & "skinlist.txt" , false, System.Text.Encoding.UTF8)
        
        'Get list of skin files
        Dim objDirectory As New IO.DirectoryInfo( sPhysicalProjectPath)
        Dim objFiles() As FileInfo = objDirectory.GetFiles("skin_*")
                
        
        'Sort objFiles by LastWriteTime
        Dim Max As Integer = objFiles.GetUpperBound(0)
        ' With no skin files, Max is -1, keys has zero length and both loops are skipped, which
        ' leaves skinlist.txt empty.
        Dim keys(Max) As DateTime

        'get list of file modified dates
        For I = 0 to Max
            keys(I) = objFiles(I).LastWriteTime
        Next
        
        'sort file array by file date
        Array.Sort(Keys, objFiles)
                
        'browse and add all htm files to the skinlist file and zip subfolders.
        For i = ubound(objFiles) to 0 step -1
            sSkinName = objFiles(i).Name
            sSkinName = Left(sSkinName, Len(sSkinName) - 4) 'remove file ext
            sSkinName = Right(sSkinName, Len(sSkinName) - 5) 'remove left part of name
            sw.WriteLine(sSkinName)
            
            ' add skin preview image if it does not exists
            if File.Exists(sPhysicalProjectPath & "images_" & sSkinName & "\screenshot_preview.gif") = false then
                ' The placeholder comes from the images folder next to this page.
                File.Copy(sPhysicalApplicationPath & "\images\skin_screenshot_preview.gif", sPhysicalProjectPath & "images_" & sSkinName & "\screenshot_preview.gif")
            End if
            
            'assign css, htm and folders files to an array
            GetSkinFilesToZip(Files, sPhysicalProjectPath, sSkinName)
            
            'compress file array to a zip
            Dim sError As String = _Misc.Zip(Files, sPhysicalProjectPath, sPhysicalProjectPath & sSkinName & ".skin.zip")
            ' _Misc.Zip returns error text, empty on success. A non-empty result is shown, but the
            ' loop still continues with the next skin.
            if sError <> "" Then tdSkinCollection.InnerHtml = "<img src=""images/warning_icon.png"">&nbsp;Error: " & sError
            
        Next
              
        'close file (it will overwrite any existing data in it)
        sw.Close()
        tdSkinCollection.InnerHtml = "Skins Compiled Successfully." : trSkinCollection.Style.Add("display", "")
    End Sub
    
    ''' <summary>
    ''' Fills sFileArray with full paths for one skin. Index 1 holds the htm file and index 2 the
    ''' css file, followed by each file directly in images_&lt;skin&gt;, skipping Thumbs.db in any
    ''' case. ByRef lets the caller's array be resized, and index 0 keeps its old value (Nothing
    ''' from the caller). Subfolders are not listed, because GetFiles is not recursive.
    ''' </summary>
    Sub GetSkinFilesToZip(ByRef sFileArray As String(), ByVal sProjectPath As String, ByVal sSkinName As String)
    'this fucntion gets an array of files that will be zipped later 
        
    '-- copy the skin css file and htm file to the array
        Redim Preserve sFileArray(2)
        sFileArray(1) = sProjectPath & "skin_" & sSkinName & ".htm"
        sFileArray(2) = sProjectPath & "style_" & sSkinName & ".css"
        
        'copy the images folder to the array
        Dim sFiles() As String = Directory.GetFiles(sProjectPath & "images_" & sSkinName & "\")
        Dim strFile As String, objFile As FileInfo, strSplit() As String, strFileName As String, iUB As Integer
        For Each strFile In sFiles
            'parse string to get only the file name
            strSplit = strFile.Replace("/", "\").Split("\")
            strFileName = strSplit(strSplit.Length - 1)
            objFile = New FileInfo(strFile)
            'dont include the file thumbs.db
            If UCASE(strFileName) <> "THUMBS.DB" Then  
                'add files images_done
                iUB = Ubound(sFileArray) + 1 'get array upper bound
                ' Growing the array by one slot per kept file keeps the entries contiguous after
                ' the fixed htm and css slots.
                Redim Preserve sFileArray(iUB) ' Reset array size preserving data
                sFileArray(iUB) = objFile.FullName
            End If
        Next
        
    End Sub
    
    ''' <summary>
    ''' Every handler here reads the skin name from cell index 2 of the first selected grid row.
    ''' This one opens the project's editor with that skin and loadedfrom=skinsform.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        Dim sSkinName As String, sProjectName As String
        If grid_skins.SelectedIndexes.Count = 0 Then tdMsg.InnerHtml = "<img src=""../_engine/images/warning_icon.png"" align=""middle""/>&nbsp;Please select a skin to edit" : trMsg.Style.Add("display", "") : Exit Sub
        
        sProjectName = Request.QueryString("projectname")
        sSkinName = CType(CType(grid_skins.SelectedItems(0), Telerik.Web.UI.GridDataItem).Cells(2), TableCell).Text
        Response.Redirect("../" & sProjectName & "/editor.aspx?loadedfrom=skinsform&skin=" & sSkinName) 
    End Sub
    
    ''' <summary>
    ''' Confirms the copy dialog: permission check, name validation, refusal when
    ''' skin_&lt;new&gt;.htm exists, then CopySkin. After that it hides the dialog and overlay and
    ''' rebinds the grid.
    ''' </summary>
    Protected Sub btnCopySkin1_Click(sender As Object, e As EventArgs) Handles btnCopySkin1.Click
        If _Misc.CanViewForm("manageskins", Request.QueryString("projectname"), Response, Session) = False Then Exit Sub
        Dim sProjectName As String, sSkinName As String, sCopyTo As String, sErr As String
        sProjectName = request.querystring("projectname")
        Dim sProjectPath As String = _Misc.GetProjectsPath(Request) & sProjectName & "\"
                                    
        sSkinName = CType(CType(grid_skins.SelectedItems(0), Telerik.Web.UI.GridDataItem).Cells(2), TableCell).Text
        sCopyTo =  txtCopySkinName.Value
        sErr = _Misc.ValidateName(sCopyTo, "skin name")
        ' The existence check replaces any validation message, so at most one error is shown in
        ' the dialog.
        If file.exists(sProjectPath &  "skin_" & sCopyTo & ".htm") then sErr = "The skin '" & sCopyTo & "' already exists."
        If sErr <> "" then divCopyMessage.innerHtml = "<img src=""../_engine/images/warning_icon.png"" align=""middle""/>&nbsp;" & sErr : Exit Sub
        
        'Copy Skin
        CopySkin(sProjectName,sProjectPath, sSkinName, sCopyTo)
              
        'Don not display message
        tblCopyDialog.Style.Add("display", "none") : txtCopySkinName.value = "" : divtransparency.Style.Add("display", "none") : divCopyMessage.InnerHtml = ""
        
        'refresh the grid
        DisplaySkinList(sProjectName)
    End Sub
    
    ''' <summary>
    ''' Opens the copy dialog prefilled with Copy_of_ plus the selected name, for example
    ''' Copy_of_blue, and shows the overlay.
    ''' </summary>
    Protected Sub btnShowCopyForm_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnShowCopyForm.Click
        If grid_skins.SelectedIndexes.Count = 0 Then tdMsg.InnerHtml = "<img src=""../_engine/images/warning_icon.png"" align=""middle""/>&nbsp;Please select a skin to copy" : trMsg.Style.Add("display", "") : Exit Sub
        tblCopyDialog.Style.Add("display", "") : txtCopySkinName.value="Copy_of_" & CType(CType(grid_skins.SelectedItems(0), Telerik.Web.UI.GridDataItem).Cells(2), TableCell).Text : divtransparency.Style.Add("display", "")
    End Sub
    
    Protected Sub btnShowDeleteForm_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnShowDeleteForm.Click
        ' The one-skin rule is tested before the selection, so a project with a single skin gets
        ' this message even when nothing is selected.
        If grid_skins.Items.Count <= 1 then tdMsg.InnerHtml = "<img src=""../_engine/images/warning_icon.png"" align=""middle""/>&nbsp;This skin cannot be deleted. The project must have at least one skin." : trMsg.Style.Add("display", "") : Exit Sub
        If grid_skins.SelectedIndexes.Count = 0 Then tdMsg.InnerHtml = "<img src=""../_engine/images/warning_icon.png"" align=""middle""/>&nbsp;Please select a skin to delete" : trMsg.Style.Add("display", "") : Exit Sub
        tblDeleteDialog.Style.Add("display", "") : spanConfirmDelete.InnerHtml = CType(CType(grid_skins.SelectedItems(0), Telerik.Web.UI.GridDataItem).Cells(2), TableCell).Text : divtransparency.Style.Add("display", "")
    End Sub
    
    Protected Sub btnDeleteSkin_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDeleteSkin.Click
        ' Deletion has its own permission check, because the dialog that leads here does not.
        If _Misc.CanViewForm("manageskins", Request.QueryString("projectname"), Response, Session) = False Then Exit Sub
        Dim sProjectName As String, sSkinName As String
        sProjectName = request.querystring("projectname")
        Dim sProjectPath As String = _Misc.GetProjectsPath(Request) & sProjectName & "\"
                                    
        sSkinName = CType(CType(grid_skins.SelectedItems(0), Telerik.Web.UI.GridDataItem).Cells(2), TableCell).Text
        DeleteSkin(sProjectName,sProjectPath,sSkinName)
    
        'Don not display message
        tblDeleteDialog.Style.Add("display", "none") : divtransparency.Style.Add("display", "none") : spanSkinPreview.InnerHtml = ""
        
        'refresh the grid
        DisplaySkinList(sProjectName)
    End Sub
    
    ''' <summary>
    ''' Switches from the grid view to the collection view by hiding the heading and list rows, then
    ''' fills the collection cell.
    ''' </summary>
    Sub ShowSkinList()
        trheading.Style.Add("display","none") : trSkinList.Style.Add("display","none")
        trSkinCollection.Style.Add("display","") : ShowSkinCollection()
    End Sub
    
    Protected Sub btnShowSkinList_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnShowSkinList.Click
        ShowSkinList()
    End Sub
    
    Protected Sub btnShowRenameForm_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnShowRenameForm.Click
        If grid_skins.SelectedIndexes.Count = 0 Then tdMsg.InnerHtml = "<img src=""../_engine/images/warning_icon.png"" align=""middle""/>&nbsp;Please select a skin to rename" : trMsg.Style.Add("display", "") : Exit Sub
        ' The rename box starts with the current name; btnRenameSkin1_Click rejects it unchanged,
        ' because skin_<name>.htm already exists.
        tblRenameDialog.Style.Add("display", "") : txtRenameSkinName.value=CType(CType(grid_skins.SelectedItems(0), Telerik.Web.UI.GridDataItem).Cells(2), TableCell).Text : divtransparency.Style.Add("display", "")
    End Sub
    
    ''' <summary>
    ''' Confirms the rename dialog with the same validation as the copy dialog, then calls
    ''' RenameSkin, hides the dialog and rebinds the grid.
    ''' </summary>
    Protected Sub btnRenameSkin1_Click(sender As Object, e As EventArgs) Handles btnRenameSkin1.Click
        If _Misc.CanViewForm("manageskins", Request.QueryString("projectname"), Response, Session) = False Then Exit Sub
        Dim sProjectName As String, sCopyTo As String, sSkinName As String, sErr As String
        sProjectName = request.querystring("projectname")
        Dim sProjectPath As String = _Misc.GetProjectsPath(Request) & sProjectName & "\"
        
        sSkinName = CType(CType(grid_skins.SelectedItems(0), Telerik.Web.UI.GridDataItem).Cells(2), TableCell).Text
        sCopyTo =  txtRenameSkinName.Value
        sErr = _Misc.ValidateName(sCopyTo, "skin name")
        If file.exists(sProjectPath &  "skin_" & sCopyTo & ".htm") then sErr = "The skin '" & sCopyTo & "' already exists."
        if sErr <> "" then divRenameMessage.innerHtml = "<img src=""../_engine/images/warning_icon.png"" align=""middle""/>&nbsp;" & sErr : Exit Sub
        'Rename the skin
        RenameSkin(sProjectName,sProjectPath,sSkinName,sCopyTo)
     
        'Don not display message
        tblRenameDialog.Style.Add("display", "none") : txtRenameSkinName.value = "" : divtransparency.Style.Add("display", "none") : divRenameMessage.InnerHtml = ""
        
        'refresh the grid
        DisplaySkinList(sProjectName)
    End Sub
    
    Protected Sub btnSkinPreview_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSkinPreview.Click
        Dim sProjectName As String, sSkinName As String
        ' The project name is URL-escaped, with an empty string when absent. With no selected row,
        ' the preview span keeps its current content.
        sProjectName = Uri.EscapeDataString(If(request.querystring("projectname"), ""))
        If grid_skins.SelectedItems.Count = 0 Then
        Else
            sSkinName = CType(CType(grid_skins.SelectedItems(0), Telerik.Web.UI.GridDataItem).Cells(2), TableCell).Text
            spanSkinPreview.InnerHtml =  "Skin Preview:<br/><a href=""../" & sProjectName & "/default.aspx?skin=" & sSkinName & """ target=""_parent""><img src=""../" & sProjectName & "/images_" & sSkinName & "/screenshot_preview.gif"" border=""0""/></a>" 
        End If    
    End Sub
    
End Class
