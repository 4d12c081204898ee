Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Data.SqlServerCe
''' <summary>
''' Code-behind for the help-page import screen: it either takes an uploaded zip or reuses files
''' already in the project's import folder, then runs Import on that folder.
''' </summary>
Public Class ImportPages
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' With action=IMPORTPROMPT (compared case-insensitively through UCase) the button table is
    ''' hidden and the prompt is shown; btnYes then imports whatever already sits in the import
    ''' folder.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If UCase(Request.QueryString("action")) = "IMPORTPROMPT" Then
            tblImportButtons.Style("display") = "none"
            divImportPrompt.Style("display") = ""
        End If

    End Sub

    Protected Sub btnUpload_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpload.ServerClick

        Dim sProjectName As String = Request.QueryString("projectname")
        ' The project name goes into a file path, so an empty name, a ".." or any slash ends the
        ' request with no message; "docs" passes, while "a/b" and "..\x" do not.
        If sProjectName = "" OrElse sProjectName.Contains("..") OrElse sProjectName.IndexOfAny(New Char() {"\"c, "/"c}) >= 0 Then Exit Sub
        Dim sProjectsPath As String = GetProjectsPath(Request)
        Dim sProjectPath As String = sProjectsPath & sProjectName & "\"

        If Directory.Exists(sProjectPath & "import") = False Then Directory.CreateDirectory(sProjectPath & "import")

        ' The upload path runs only when a posted file with a non-zero length is present;
        ' otherwise a plain message is written to the response.
        If Not File1.PostedFile Is Nothing And File1.PostedFile.ContentLength > 0 Then

            Dim sFilename As String = Path.GetFileName(File1.PostedFile.FileName)
            ' Only the last four characters are tested, case-insensitively: "Help.ZIP" passes and
            ' "help.zipx" fails. On failure an alert is registered as a startup script and nothing
            ' is saved.
            If Not UCase(Right(sFilename, 4)) = ".ZIP" Then
                Dim sScript As String = "<SCRIPT type='text/javascript'>alert('The import file must have a .zip extension (example: myImportFiles.zip)');</Script>"
                Page.RegisterStartupScript("ServerGenCode", sScript)
                Exit Sub
            End If

            Dim sFolder As String = sProjectPath & "import\"
            Dim sFilePath As String = sFolder & sFilename
            File1.PostedFile.SaveAs(sFilePath)

            ' Text written and flushed before the extraction reaches the browser at once, so a
            ' status line shows while the slow work runs.
            Response.Write("<div style='position:absolute;top:24px;left:30px;width:360px;font-family:arial;font-size:8pt;background-color:white'>Unzipping " & sFilename & "...</div>")
            Response.Flush()
            ' The archive is unpacked into the same import folder it was saved in, and it is
            ' deleted afterwards so only the extracted tree is left for Import to scan.
            ExtractArchive(sFilePath, sFolder)
            File.Delete(sFilePath)
            tblImportButtons.Style("display") = "none"
            divImportPrompt.Style("display") = "none"
            Import()

        Else
            Response.Write("Please select a file to upload.")
        End If
    End Sub

    Protected Sub btnImportFromProject_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnImportFromProject.Click
        ' The projectname query value is passed on unchanged to the other import page.
        Response.Redirect("ImportFromProject.aspx?projectname=" & Request.QueryString("projectname"))
    End Sub

    ''' <summary>
    ''' The arrays start with one unused slot at index 0, and GetImportfiles appends from index 1,
    ''' so each UBound equals the item count. The order is: collect files and folder nodes, copy
    ''' images, insert pages, splice the new nodes into the contents XML, then empty the import
    ''' folder.
    ''' </summary>
    Sub Import()
        Dim sInsertContentsXML As String = ""
        Dim sAppend As String = ""
        Dim sImportFolders(0) As String
        Dim sImportFiles(0) As String
        Dim sPageArray_Path(0) As String
        Dim sPageArray_Files(0) As String
        Dim iIndex As Integer = 0
        Dim iStart As Integer
        Dim sSQL As String
        Dim sHtml As String
        Dim sPageID As String
        Dim sNode As String
        Dim sProjectsPath As String = GetProjectsPath(Request)
        Dim sProjectName As String = Request.QueryString("projectname")
        ' Only a supplied name is checked here; one containing ".." or a slash ends the import
        ' before any output.
        If sProjectName IsNot Nothing AndAlso (sProjectName.Contains("..") OrElse sProjectName.IndexOfAny(New Char() {"\"c, "/"c}) >= 0) Then Exit Sub
        Dim sProjectPath As String = sProjectsPath & sProjectName & "\"
        Randomize() ' Mono starts Rnd afresh in each request: the page ids and image names of an earlier import came again

        Response.Write("<div style='position:absolute;top:40px;height:14px;left:30px;width:360px;background-color:#2E2E2E;border-radius:5px'></div><br/><br/><br/><br/>")
        Response.Flush()

        ' One connection is shared by GetImportfiles (folder rows) and the page inserts. Finally
        ' closes it even if a step throws, but the cleanup and the closing message after the Try
        ' run only when every step succeeds.
        Dim cn As New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        cn.Open()
        Try
        ' Ten digits, month through second, are added to the folder page ids, so importing the
        ' same folders again later yields different ids.
        Dim sImportID As String = Format(Now, "MMddHHmmss")
        sAppend = GetImportfiles(cn, sProjectPath, sProjectPath & "import\", sImportFolders, sImportFiles, sPageArray_Path, sPageArray_Files, sInsertContentsXML, sImportID)
        ' Folder nodes are already appended to sInsertContentsXML by reference inside
        ' GetImportfiles, so nodes for pages at the top of the import folder come after them.
        If Not sAppend = "" Then sInsertContentsXML = sInsertContentsXML & sAppend

        '---> copy images
        Response.Write("<div style='position:absolute;top:24px;left:30px;width:360px;font-family:arial;font-size:8pt;background-color:white'>Importing " & UBound(sPageArray_Path) & " Pages...</div>")
        Response.Flush()
        ' Each image is copied under its new random name, overwriting any file with that name. The
        ' bar width is iIndex / count * 356: image 5 of 20 gives 89 px. With no images UBound is 0
        ' and the loop does not run, so there is no division by zero.
        For iIndex = 1 To UBound(sImportFolders)
            System.IO.File.Copy(sImportFolders(iIndex), sProjectPath & "images\" & sImportFiles(iIndex), True)
            iStart = CInt((iIndex / UBound(sImportFolders)) * 356)
            Response.Write("<div style='position:absolute;top:42px;left:32px;height:10px;width:" & iStart & "px;background-color:#444444;border-radius:4px'></div>" _
            & "<div style='position:absolute;top:24px;left:30px;width:360px;font-family:arial;font-size:8pt;background-color:white'>" & iIndex & " of " & UBound(sImportFolders) & " images</div>")
            Response.Flush()
        Next

        '---> import pages
        For iIndex = UBound(sPageArray_Path) To 1 Step -1

            sPageID = sPageArray_Path(iIndex)
            ' LastIndexOf is zero-based and Mid is one-based, so +2 starts just after the last
            ' backslash: "C:\p\import\Intro.htm" becomes "Intro.htm" and then "Intro".
            sPageID = Mid(sPageID, sPageID.LastIndexOf("\") + 2)
            ' The InStr match is case-insensitive, so ".HTML" files are also cut at ".htm".
            sPageID = Mid(sPageID, 1, InStr(sPageID, ".htm", CompareMethod.Text) - 1)
            ' This value is only stored as the page name. The row id is sNode, the id that
            ' GetImportfiles put into PageArray_ID and into the contents XML, and that link
            ' rewriting also uses.
            sPageID = Replace(sPageID, "&", "&amp;")
            sPageID = Replace(sPageID, "#", "_")
            sPageID = Replace(sPageID, "%", "_")
            sPageID = Replace(sPageID, "+", "_")
            sPageID = Replace(sPageID, "\", "_")
            sPageID = Replace(sPageID, """", "_")
            sPageID = Replace(sPageID, "<", "_")
            sPageID = Replace(sPageID, ">", "_")

            sNode = sPageArray_Files(iIndex)
            Try
                ' If a file cannot be read, the import stops. Rows inserted for earlier pages and
                ' folders stay, the contents XML is not updated and the import folder is not
                ' cleared.
                Dim r As New StreamReader(sPageArray_Path(iIndex), System.Text.Encoding.Default)
                sHtml = r.ReadToEnd
                r.Close()
            Catch exc As Exception
                Response.Write("<div style=""padding:7px;"">Error: " & exc.Message & "</div>")
                Response.Flush()
                Exit Sub
            End Try

            '---> strip out extraneous content and tags
            iStart = InStr(sHtml, "<body", CompareMethod.Text)
            ' Only the inner body is kept: from just after the ">" that closes the body tag up to
            ' "</body>". A file with no body tag is kept whole.
            If iStart > 0 Then
                iStart = InStr(iStart, sHtml, ">")
                sHtml = Mid(sHtml, iStart + 1)
                iStart = InStr(sHtml, "</body>", CompareMethod.Text)
                If iStart > 0 Then sHtml = Mid(sHtml, 1, iStart - 1)
            End If

            '---> replace images
            If InStr(sHtml, "<img", CompareMethod.Text) > 0 Then sHtml = Import_ReplaceImageLinks(sHtml, sImportFolders, sImportFiles, sPageArray_Path, sPageArray_Path(iIndex), sProjectPath)

            '---> replace links
            If InStr(sHtml, "HREF=", CompareMethod.Text) > 0 Then sHtml = Import_ReplacePageLinks(sHtml, sPageArray_Files, sPageArray_Path, sPageArray_Path(iIndex), sProjectPath)

            ' Single quotes are doubled because every value is placed inside a quoted SQL literal.
            sHtml = Replace(sHtml, "'", "''")
            sPageID = Replace(sPageID, "'", "''")
            ' The author is read from the session key "<projectname>_username"; the same name
            ' fills both the created and the modified columns.
            Dim sUserName As String = Replace(CStr(Session(sProjectName & "_username")), "'", "''")
            sSQL = "INSERT INTO [_HelpPages] ([id],[pagename],[html],[created by],[created date],[modified by],[modified date])" _
            & " SELECT '" & sNode & "', '" & sPageID & "', '" & sHtml & "', '" & sUserName & "', '" & Now & "', '" & sUserName & "', '" & Now & "'"
            Dim cmd As New SqlCeCommand(sSQL, cn)
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            cmd = Nothing

            ' For 10 pages: at iIndex 10, (9/10)*356 rounds to 320 and the bar is 36 px wide,
            ' while the text reads "0 of 10". At iIndex 1 the bar is the full 356 px.
            iStart = CInt(((iIndex - 1) / UBound(sPageArray_Path)) * 356)
            iStart = 356 - iStart
            Response.Write("<div style='position:absolute;top:42px;left:32px;height:10px;width:" & iStart & "px;background-color:#f2250d;border-radius:4px'></div>" _
            & "<div style='position:absolute;top:24px;left:30px;width:360px;font-family:arial;font-size:8pt;background-color:white'>" & UBound(sPageArray_Path) - iIndex & " of " & UBound(sPageArray_Path) & "</div>")
            Response.Flush()

        Next

        '---> insert new pages into contents
        Dim sContentsXML As String = GetContentsXML(cn)
        ' New nodes are placed before the Admin node or, without one, before "</Tree>". InStr is
        ' one-based and Insert is zero-based, hence iStart - 1. The stored XML is expected to
        ' contain one of these two markers.
        iStart = InStr(sContentsXML, "<Node Text=""Admin"" Value=""=admin=""", CompareMethod.Text)
        If iStart = 0 Then iStart = InStr(sContentsXML, "</Tree>", CompareMethod.Text)
        sContentsXML = sContentsXML.Insert(iStart - 1, sInsertContentsXML)
        sContentsXML = Replace(sContentsXML, "'", "''")
        sSQL = "UPDATE [_Contents] SET [contents xml] = '" & sContentsXML & "' WHERE [name]='help contents'"
        Dim cmd2 As New SqlCeCommand(sSQL, cn)
        cmd2.ExecuteNonQuery()
        cmd2.Dispose()
        cmd2 = Nothing
        Finally
            cn.Close()
        End Try

        '---> Delete import folders
        Response.Write("<div style='position:absolute;top:24px;left:30px;width:360px;font-family:arial;font-size:8pt;background-color:white'>Deleting Temporary Files...</div>")
        Response.Flush()
        ' Every file except README.TXT (any case) and every subfolder is removed, so the next
        ' import starts from an empty folder.
        Dim di As New DirectoryInfo(sProjectPath & "import\")
        For Each filename As FileInfo In di.GetFiles()
            If Not UCase(filename.Name) = "README.TXT" Then filename.Delete()
        Next
        For Each dir As DirectoryInfo In di.GetDirectories()
            dir.Delete(True)
        Next

        ' The Close button sends the parent window to the project's default page, with the project
        ' name URL-escaped.
        Response.Write("<div style='position:absolute;top:24px;left:30px;width:360px;font-family:arial;font-size:8pt;background-color:white'>" & UBound(sPageArray_Path) & " Pages Imported...</div>" _
        & "<input type=""button"" value=""Close"" style=""position:absolute;top:80px;left:30px;width:90px;"" onclick=""parent.window.location.href='../" & Uri.EscapeDataString(sProjectName) & "/default.aspx';""/>")
        Response.Flush()

    End Sub

    ''' <summary>
    ''' The search resumes one character past each hit, so overlapping matches are counted: "aa"
    ''' occurs twice in "aaa".
    ''' </summary>
    Function CountOccurrences(ByVal StrToSearch As String, ByVal StrToLookFor As String) As Integer

        Dim iPos, iCount
        iPos = -1
        iCount = 0
        Do
            iPos = StrToSearch.IndexOf(StrToLookFor, iPos + 1)
            If Not iPos = -1 Then iCount = iCount + 1
        Loop Until iPos = -1

        Return iCount

    End Function

    ''' <summary>
    ''' Each anchor's href is resolved against the folder of the current page. If it names an
    ''' imported page, it becomes default.aspx?pageid=&lt;id&gt;. Otherwise it is still rewritten,
    ''' with leading "../" segments removed and slashes turned into backslashes.
    ''' </summary>
    Function Import_ReplacePageLinks(ByVal sPageHTML As String, ByVal PageArray_ID() As String, ByVal PageArray_Path() As String, ByVal sPagePath As String, ByVal sProjectPath As String) As String

        Dim sHtml As String = sPageHTML
        Dim i, j, p, pe As Integer
        Dim sLinkPath, sGetFolder, sTagHTML, sAttributeValue, sNewAttributeValue As String
        i = InStr(1, sHtml, "<a", CompareMethod.Text)
        Do While i
            p = p + 1
            ' At most 600 tags are visited, which bounds the loop even when the markup is
            ' malformed.
            If p > 600 Then Exit Do
            ' j is one past the ">" that closes the tag, so the tag text runs from i to j - 1.
            j = InStr(i, sHtml, ">", CompareMethod.Text) + 1
            sTagHTML = Mid(sHtml, i, j - i)

            '---> get the value of the HREF attribute
            sLinkPath = GetTagAttribute(sTagHTML, 1, "a", "", "href")

            ' Script links, empty hrefs and in-page anchors starting with "#" are left untouched.
            If InStr(sLinkPath, "javascript", CompareMethod.Text) = 0 And Not sLinkPath = "" And Not Left(sLinkPath, 1) = "#" Then

                sNewAttributeValue = sLinkPath
                sNewAttributeValue = Replace(sNewAttributeValue, "\", "/")

                sGetFolder = Mid(sPagePath, 1, sPagePath.LastIndexOf("\"))

                '---> account for prodocuments pathing
                pe = 0
                ' Each leading "../" moves sGetFolder up one level: for page
                ' C:\p\import\a\b\x.htm, "../../y.htm" resolves to C:\p\import\y.htm. A "../" that
                ' is not at the start changes nothing, so the loop just runs to its cap of 20.
                Do While Not InStr(sNewAttributeValue, "../", CompareMethod.Binary) = 0
                    pe = pe + 1
                    If pe > 20 Then Exit Do
                    If Left(sNewAttributeValue, 3) = "../" Then
                        sGetFolder = Mid(sGetFolder, 1, sGetFolder.LastIndexOf("\"))
                        sNewAttributeValue = Mid(sNewAttributeValue, 4)
                    End If
                Loop

                sNewAttributeValue = Replace(sNewAttributeValue, "/", "\")

                sAttributeValue = sGetFolder & "\" & sNewAttributeValue

                Dim ii As Integer
                For ii = 1 To UBound(PageArray_Path)
                    ' Paths are compared whole and case-insensitively, and the first matching page
                    ' wins.
                    If UCase(PageArray_Path(ii)) = UCase(sAttributeValue) Then
                        sNewAttributeValue = "default.aspx?pageid=" & PageArray_ID(ii)
                        Exit For
                    End If
                Next

                ' Only the double-quoted href="..." form is replaced; the match is
                ' case-insensitive and every occurrence in the tag is rewritten.
                sTagHTML = Replace(sTagHTML, "href=""" & sLinkPath & """", "href=""" & sNewAttributeValue & """", 1, -1, CompareMethod.Text)

                ' The tag may change length, but the next search starts at i + 1 inside the new
                ' text, so the rewritten tag is not processed again.
                sHtml = Mid(sHtml, 1, i - 1) & sTagHTML & Mid(sHtml, j)

            End If
            i = InStr(i + 1, sHtml, "<a", CompareMethod.Text)
        Loop
        Return sHtml

    End Function

    ''' <summary>
    ''' Works like Import_ReplacePageLinks for img src values, with two differences: "%20" is turned
    ''' into a space before comparing, and a match becomes "images/&lt;new name&gt;".
    ''' </summary>
    Function Import_ReplaceImageLinks(ByVal sPageHTML As String, ByVal ImageArray_Path() As String, ByVal ImageArray_NewFile() As String, ByVal PageArray_Path() As String, ByVal sPagePath As String, ByVal sProjectPath As String) As String

        Dim sHtml As String = sPageHTML
        Dim i, j, p, pe As Integer
        Dim sLinkPath, sGetFolder, sTagHTML, sAttributeValue, sNewAttributeValue As String
        i = InStr(1, sHtml, "<img", CompareMethod.Text)
        Do While i
            p = p + 1
            If p > 600 Then Exit Do
            j = InStr(i, sHtml, ">", CompareMethod.Text) + 1
            sTagHTML = Mid(sHtml, i, j - i)

            '---> get the value of the SRC attribute
            sLinkPath = GetTagAttribute(sTagHTML, 1, "img", "", "src")

            If Not sLinkPath = "" Then

                sNewAttributeValue = sLinkPath
                sNewAttributeValue = Replace(sNewAttributeValue, "\", "/")

                sGetFolder = Mid(sPagePath, 1, sPagePath.LastIndexOf("\"))

                '---> account for prodocuments pathing
                pe = 0
                Do While Not InStr(sNewAttributeValue, "../", CompareMethod.Binary) = 0
                    pe = pe + 1
                    If pe > 20 Then Exit Do
                    If Left(sNewAttributeValue, 3) = "../" Then
                        sGetFolder = Mid(sGetFolder, 1, sGetFolder.LastIndexOf("\"))
                        sNewAttributeValue = Mid(sNewAttributeValue, 4)
                    End If
                Loop

                sNewAttributeValue = Replace(sNewAttributeValue, "/", "\")
                sNewAttributeValue = Replace(sNewAttributeValue, "%20", " ")

                sAttributeValue = sGetFolder & "\" & sNewAttributeValue

                Dim ii As Integer
                For ii = 1 To UBound(ImageArray_Path)
                    ' There is no Exit For, so if several imported images match, the last one
                    ' wins.
                    If UCase(ImageArray_Path(ii)) = UCase(sAttributeValue) Then sNewAttributeValue = "images/" & ImageArray_NewFile(ii)
                Next

                sTagHTML = Replace(sTagHTML, "src=""" & sLinkPath & """", "src=""" & sNewAttributeValue & """", 1, -1, CompareMethod.Text)
                ' This second replace covers the unquoted src=value form; either way the result is
                ' quoted.
                sTagHTML = Replace(sTagHTML, "src=" & sLinkPath & "", "src=""" & sNewAttributeValue & """", 1, -1, CompareMethod.Text)
                sHtml = Mid(sHtml, 1, i - 1) & sTagHTML & Mid(sHtml, j)

            End If
            i = InStr(i + 1, sHtml, "<img", CompareMethod.Text)
        Loop

        Return sHtml

    End Function

    ''' <summary>
    ''' The import tree is walked depth first, subfolders before files. Page and image paths are
    ''' appended to the ByRef arrays, and the page nodes of this folder's own files are returned.
    ''' </summary>
    Function GetImportfiles(ByRef cn As SqlCeConnection, ByVal sProjectPath As String, ByVal sPath As String, ByRef ImageArray_Path() As String, ByRef ImageArray_NewFile() As String, ByRef PageArray_Path() As String, ByRef PageArray_ID() As String, ByRef sInsertContentsXML As String, ByRef sImportID As String) As String

        Dim sImportFiles As String
        Dim iCount As Integer
        Dim sDirs() As String = System.IO.Directory.GetDirectories(sPath)
        Dim sNodeText As String, sImportContents As String
        Dim sNewFileName As String
        Dim sPageID, sPageLabel As String
        Dim sImportReturn As String = ""

        For Each sDir As String In sDirs

            ' Splitting on backslash after normalising slashes gives the folder's own name as the
            ' last part.
            Dim sParts() As String = sDir.Replace("/", "\").Split("\"c)
            sNodeText = sParts(sParts.Length - 1)
            sNodeText = UniqueImportFolderName(sNodeText)

            sPageID = LCase(sPath)
            ' +9 is the zero-based LastIndexOf turned one-based (+1) plus the length of "\import\"
            ' (8). This keeps the path below the import folder, then drops backslashes, swaps
            ' spaces for underscores, adds the folder name and the import id, and keeps the last
            ' 100 characters.
            sPageID = Mid(sPath.Replace("/", "\"), sPath.Replace("/", "\").LastIndexOf("\import\") + 9)
            sPageID = Right(Replace(Replace(sPageID, "\", ""), " ", "_") & sNodeText & sImportID, 100)
            sPageID = UniquePageID(sPageID, "")

            '---> make sure folder is not empty
            sImportReturn = GetImportfiles(cn, sProjectPath, sDir, ImageArray_Path, ImageArray_NewFile, PageArray_Path, PageArray_ID, sInsertContentsXML, sImportID)
            ' Recursion runs first, so a subfolder's node is appended before its parent's. A
            ' folder's node holds only the pages directly inside it. A folder with no page files
            ' of its own gets no node or row; the return is then Nothing, which VB treats as equal
            ' to "".
            If Not sImportReturn = "" Then
                sInsertContentsXML = sInsertContentsXML & "<Node Text=""" & sNodeText & """ Value=""" & sPageID & """ >" & sImportReturn & "</Node>"
                sNodeText = Replace(sNodeText, "'", "''")
                ' Each folder also gets a placeholder page row with body "&nbsp;" under the same
                ' id, so its contents node opens a real page.
                sImportContents = "INSERT INTO [_HelpPages] ([id],[pagename],[html],[created by],[created date],[modified by],[modified date])" _
                & " SELECT '" & Replace(sPageID, "'", "''") & "', '" & sNodeText & "', '&nbsp;', 'admin', '" & Now & "', 'admin', '" & Now & "'"
                Dim cmd2 As New SqlCeCommand(sImportContents, cn)
                cmd2.ExecuteNonQuery()
                cmd2.Dispose()
                cmd2 = Nothing
            End If

        Next

        Dim sFiles() As String = System.IO.Directory.GetFiles(sPath)
        For Each sFile As String In sFiles

            Dim sFileParts() As String = sFile.Replace("/", "\").Split("\"c)
            Dim sFileShortName As String = sFileParts(sFileParts.Length - 1)
            Dim fi As IO.FileInfo = New IO.FileInfo(sFile)

            If ValidImportPage(fi.Name) Then
                ' Both page arrays grow together, one slot at a time, so a path and its id share
                ' an index.
                iCount = UBound(PageArray_Path) + 1
                ReDim Preserve PageArray_Path(iCount)
                PageArray_Path(iCount) = fi.FullName.Replace("/", "\")
                sPageLabel = System.IO.Path.GetFileName(fi.FullName)
                sPageLabel = Mid(sPageLabel, 1, InStr(sPageLabel, ".htm", CompareMethod.Text) - 1)
                sPageID = UniqueImportPageID(sPageLabel)
                ReDim Preserve PageArray_ID(iCount)
                PageArray_ID(iCount) = sPageID
                ' Nodes are prepended, so within a folder the contents list runs in the reverse of
                ' GetFiles order. The label is XML-escaped, while the id has already had its
                ' markup characters replaced.
                sImportFiles = "<Node Text=""" & System.Security.SecurityElement.Escape(sPageLabel) & """ Value=""" & sPageID & """ />" & sImportFiles
            ElseIf ValidImportImage(fi.Name) Then
                iCount = UBound(ImageArray_Path) + 1
                ReDim Preserve ImageArray_Path(iCount)
                ImageArray_Path(iCount) = fi.FullName.Replace("/", "\")
                sNewFileName = fi.Name
                ' Since & binds more loosely than +, the 1 is added to the random number:
                ' "logo.png" with Rnd 0.25 gives "logo250001.png". The suffix ranges from 1 to
                ' 1000001.
                sNewFileName = Mid(sNewFileName, 1, sNewFileName.LastIndexOf("."))
                sNewFileName = sNewFileName & CInt(Math.Ceiling(Rnd() * 1000000)) + 1 & fi.Extension
                ReDim Preserve ImageArray_NewFile(iCount)
                ImageArray_NewFile(iCount) = sNewFileName
            End If

        Next

        Return sImportFiles

    End Function

    ''' <summary>
    ''' Only four-letter extensions are tested, case-insensitively, so ".jpeg" files are not
    ''' collected.
    ''' </summary>
    Function ValidImportImage(ByVal sFileName As String) As Boolean

        ValidImportImage = False
        If UCase(Right(sFileName, 4)) = ".JPG" Or UCase(Right(sFileName, 4)) = ".GIF" Or UCase(Right(sFileName, 4)) = ".PNG" Or UCase(Right(sFileName, 4)) = ".BMP" Then ValidImportImage = True

    End Function

    ''' <summary>
    ''' A page needs a .htm or .html ending. It is rejected if it starts with "~$" or "WHSKIN_" (any
    ''' case) or matches one of the fixed names listed here, compared in lower case.
    ''' </summary>
    Function ValidImportPage(ByVal sFileName As String) As Boolean

        ValidImportPage = False
        If UCase(Right(sFileName, 4)) = ".HTM" Or UCase(Right(sFileName, 5)) = ".HTML" Then ValidImportPage = True
        If UCase(Left(sFileName, 2)) = "~$" Then ValidImportPage = False
        If UCase(Left(sFileName, 7)) = "WHSKIN_" Then ValidImportPage = False
        If LCase(sFileName) = "cshdat_robohelp.htm" Then ValidImportPage = False
        If LCase(sFileName) = "cshdat_webhelp.htm" Then ValidImportPage = False
        If LCase(sFileName) = "index.htm" Then ValidImportPage = False
        If LCase(sFileName) = "index_csh.htm" Then ValidImportPage = False
        If LCase(sFileName) = "index_rhc.htm" Then ValidImportPage = False
        If LCase(sFileName) = "splash.htm" Then ValidImportPage = False
        If LCase(sFileName) = "whcshdata.htm" Then ValidImportPage = False
        If LCase(sFileName) = "whcsh_home.htm" Then ValidImportPage = False
        If LCase(sFileName) = "whfbody.htm" Then ValidImportPage = False
        If LCase(sFileName) = "whfdhtml.htm" Then ValidImportPage = False
        If LCase(sFileName) = "whfform.htm" Then ValidImportPage = False
        If LCase(sFileName) = "whgbody.htm" Then ValidImportPage = False
        If LCase(sFileName) = "whgdef.htm" Then ValidImportPage = False
        If LCase(sFileName) = "whgdhtml.htm" Then ValidImportPage = False
        If LCase(sFileName) = "whibody.htm" Then ValidImportPage = False
        If LCase(sFileName) = "whidhtml.htm" Then ValidImportPage = False
        If LCase(sFileName) = "whiform.htm" Then ValidImportPage = False
        If LCase(sFileName) = "whnjs.htm" Then ValidImportPage = False
        If LCase(sFileName) = "whproj.htm" Then ValidImportPage = False
        If LCase(sFileName) = "whtdhtml.htm" Then ValidImportPage = False

    End Function

    ''' <summary>
    ''' Only these five characters are replaced with underscores; nothing else about the name
    ''' changes.
    ''' </summary>
    Function UniqueImportFolderName(ByVal sFolderName As String) As String

        sFolderName = Replace(sFolderName, "#", "_")
        sFolderName = Replace(sFolderName, "&", "_")
        sFolderName = Replace(sFolderName, "%", "_")
        sFolderName = Replace(sFolderName, "+", "_")
        sFolderName = Replace(sFolderName, "~", "_")
        Return sFolderName

    End Function

    ''' <summary>
    ''' Replaces listed characters and code points 127 to 1000 with underscores, lowercases the
    ''' result, then appends a random 1 to 10001. For example, "Getting Started" becomes
    ''' "getting_started4718".
    ''' </summary>
    Function UniqueImportPageID(ByVal sPageLabel As String) As String

        '---> get a unique page id
        Dim sPageID As String
        sPageID = sPageLabel
        sPageID = Replace(sPageID, "#", "_")
        sPageID = Replace(sPageID, "%", "_")
        sPageID = Replace(sPageID, "+", "_")
        sPageID = Replace(sPageID, "&", "_")
        sPageID = Replace(sPageID, ",", "_")
        sPageID = Replace(sPageID, " ", "_")
        sPageID = Replace(sPageID, "[", "_")
        sPageID = Replace(sPageID, "]", "_")
        sPageID = Replace(sPageID, ":", "_")
        sPageID = Replace(sPageID, "<", "_")
        sPageID = Replace(sPageID, ">", "_")
        sPageID = Replace(sPageID, "/", "_")
        sPageID = Replace(sPageID, "?", "_")
        sPageID = Replace(sPageID, ".", "_")
        sPageID = Replace(sPageID, """", "_")
        sPageID = Replace(sPageID, "'", "_")
        For iCharCode As Integer = 127 To 1000
            sPageID = Replace(sPageID, ChrW(iCharCode), "_")
        Next
        sPageID = LCase(sPageID)
        sPageID = sPageID & CInt(Math.Ceiling(Rnd() * 10000)) + 1
        ' The cut to 200 characters comes after the random suffix, so a very long label can lose
        ' part or all of it.
        If Len(sPageID) > 200 Then sPageID = Left(sPageID, 200)

        Return sPageID

    End Function

    ''' <summary>
    ''' No upload happens here: Import works on the files that are already in the project's import
    ''' folder.
    ''' </summary>
    Protected Sub btnYes_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnYes.Click

        tblImportButtons.Style("display") = "none"
        divImportPrompt.Style("display") = "none"
        Import()

    End Sub


End Class
