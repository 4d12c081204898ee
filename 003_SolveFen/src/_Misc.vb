' Provides shared helpers for project folders on the web server: locating and naming them,
' copying, sizing, zipping and unzipping them, checking user-entered names, and building a keyword
' index page. GetBackupFiles and GetFolderFiles build file lists into a String array whose element
' 0 stays unused. Zip, ZipWordFiles and CreateZipStream read that array from index 1, so callers
' start with a one-element array. Both unzip routines pass every entry through IsPathInsideFolder
' before writing anything. BuildIndex reads keyword columns from one or more project databases,
' sorts them and renders links through _Vars.GetHref, using GetValueItem to read back the fields
' it packed.
Imports System.Drawing.Color
Imports System.Data.SqlServerCe
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Text
Imports System.Web
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Checksums


Module _Misc

    'Convert all http:// links into an html hyperlink
    Public Function MakeLinks(ByVal StringValue As String)

        Dim RegExp As System.Text.RegularExpressions.Regex
        Dim strURL As String = StringValue

        RegExp = New Regex("(http:\/\/([\w.]+\/?)\S*)", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        strURL = RegExp.Replace(strURL, "<a href=""$1"" target=""_blank"">$1</a>")

        'detects email addresses and makes them clickable links
        RegExp = New Regex("([a-zA-Z_0-9.-]+\@[a-zA-Z_0-9.-]+\.\w+)", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        ' Runs on the text already holding anchors and wraps each address in a mailto link; the
        ' pattern needs a dot followed by word characters after the part following the @.
        strURL = RegExp.Replace(strURL, "<a href=mailto:$1>$1</a>")

        Return strURL

    End Function

    ''' <summary>
    ''' Derives the projects root from the requested page's physical path, assuming the page sits in
    ''' a folder named "_engine" directly under that root.
    ''' </summary>
    Public Function GetProjectsPath(ByVal request As System.Web.HttpRequest) As String

        ' Normalizes slashes and keeps everything up to and including the last backslash, e.g.
        ' "C:\site\proj\_engine\x.aspx" gives "C:\site\proj\_engine\".
        Dim sProjectPhysicalPath As String = request.PhysicalPath.Replace("/", "\").Substring(0, request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        ' Cuts the length of "_engine\" (eight characters) from the end without checking the text,
        ' so the example becomes "C:\site\proj\".
        Dim sProjectsPath As String = Left(sProjectPhysicalPath, Len(sProjectPhysicalPath) - Len("_engine\"))

        Return sProjectsPath

    End Function

    ''' <summary>
    ''' Appends "-1", "-2" and so on until no folder of that name exists under sProjectsPath, which
    ''' must end with a separator because it is joined by plain concatenation; if "Guide" and
    ''' "Guide-1" exist, the result is "Guide-2".
    ''' </summary>
    Public Function GetUniqueProjectName(ByVal sProjectsPath As String, ByVal sProjectName As String) As String
        Dim i As Integer
        Dim sOrignalProjectName As String
        sOrignalProjectName = sProjectName
        Dim dInfo As DirectoryInfo = New DirectoryInfo(sProjectsPath & sProjectName)
        Do While dInfo.Exists
            i += 1
            ' The suffix is always built from the original name, so numbers never stack as
            ' "Guide-1-2".
            sProjectName = sOrignalProjectName & "-" & i
            dInfo = New DirectoryInfo(sProjectsPath & sProjectName)
        Loop

        Return sProjectName

    End Function

    Public Function GetProjectName(ByVal sFilePath As String) As String
        Dim i As Integer

        Dim sOrignalProjectName As String
        Dim sProjectName As String
        ' Drops the last eight characters of the path to get a folder path; the numbering loop
        ' below then picks a free one, returning a full path rather than a bare name.
        sProjectName = Left(sFilePath, Len(sFilePath) - 8)

        sOrignalProjectName = sProjectName
        Dim dInfo As DirectoryInfo = New DirectoryInfo(sProjectName)
        Do While dInfo.Exists
            i += 1
            sProjectName = sOrignalProjectName & "-" & i
            dInfo = New DirectoryInfo(sProjectName)
        Loop

        Return sProjectName

    End Function

    ''' <summary>
    ''' Copies a folder tree recursively; a missing source returns without doing anything.
    ''' </summary>
    Public Sub CopyDirectory(ByVal sFrom As String, ByVal sTo As String)


        If Directory.Exists(sFrom) = False Then
            Exit Sub
        End If

        Dim di As DirectoryInfo = New DirectoryInfo(sFrom)


        For Each fi As FileInfo In di.GetFiles
            ' The target folder is created only when a file needs it, so a source folder with no
            ' files makes nothing at this level.
            If Directory.Exists(sTo) = False Then
                Directory.CreateDirectory(sTo)
            End If

            Try
                ' FileInfo.CopyTo without overwrite throws when the destination file exists; that
                ' and any other copy failure is swallowed, and the loop moves on to the next file.
                fi.CopyTo(Path.Combine(sTo, fi.Name))
            Catch ex As Exception
            End Try

        Next

        For Each d As DirectoryInfo In di.GetDirectories
            Dim newDirectoryPath = Path.Combine(sTo, d.Name)
            Try
                ' CreateDirectory succeeds when the folder already exists; the recursive call then
                ' fills it.
                Directory.CreateDirectory(newDirectoryPath)
            Catch ex As Exception
            End Try
            CopyDirectory(d.FullName, newDirectoryPath)
        Next

    End Sub

    ''' <summary>
    ''' Unpacks a zip file with SharpZipLib into ExtractDir, making folders as needed; failures on
    ''' one entry are swallowed so the remaining entries are still written.
    ''' </summary>
    Public Sub ExtractArchive(ByVal zipFilename As String, ByVal ExtractDir As String)

        Dim filePath As String
        Dim fullZipToPath As String
        Dim data As Integer
        Dim dataSize As Integer
        Dim buffer() As Byte
        Dim fsOut As FileStream

        Dim extractCount As Integer = 1
        Dim zipStream As ZipInputStream
        Dim entry As ZipEntry

        zipStream = New ZipInputStream(New FileStream(zipFilename, FileMode.Open, FileAccess.Read))
        ' The first entry is read before the Try below, so an unreadable or missing zip file
        ' throws straight to the caller.
        entry = zipStream.GetNextEntry()

        Directory.CreateDirectory(ExtractDir)

        Try
            Do While Not entry Is Nothing


                ' Entries whose resolved path leaves ExtractDir, such as "..\x.txt", fall into
                ' this empty branch and produce nothing.
                If Not IsPathInsideFolder(ExtractDir & "\", ExtractDir & "\" & entry.Name) Then
                    'entries that resolve outside the extraction folder are skipped
                ElseIf entry.IsDirectory = True Then

                    Try
                        Directory.CreateDirectory(ExtractDir & "\" & entry.Name)
                    Catch ex As Exception
                        Dim s As String = ex.Message.ToString
                    End Try

                Else

                    ' Entry names may carry folder parts; the parent folder is made before the
                    ' FileStream opens, because FileStream does not create folders.
                    filePath = Path.GetDirectoryName(entry.Name)

                    If Directory.Exists(ExtractDir & "\" & filePath) = False Then
                        Try
                            Directory.CreateDirectory(ExtractDir & "\" & filePath)
                        Catch ex As Exception
                            Dim s As String = ex.Message.ToString
                        End Try
                    End If

                    Try
                        fullZipToPath = ExtractDir & "\" & entry.Name
                        ' FileMode.Create overwrites a file of the same name.
                        fsOut = New FileStream(fullZipToPath, FileMode.Create, FileAccess.Write)
                        dataSize = 4096
                        ReDim buffer(4096)

                        ' Read fills the buffer from the current entry only and returns 0 at that
                        ' entry's end, which ends the copy loop.
                        data = zipStream.Read(buffer, 0, dataSize)
                        Do While data > 0
                            fsOut.Write(buffer, 0, data)
                            data = zipStream.Read(buffer, 0, dataSize)
                        Loop

                        fsOut.Close()

                    Catch ex As Exception
                        Dim s As String = ex.Message.ToString
                    End Try
                End If

                Try
                    ' A failure moving to the next entry sets entry to Nothing, ending the loop
                    ' instead of throwing.
                    entry = zipStream.GetNextEntry()
                Catch ex As Exception
                    Dim s As String = ex.Message.ToString
                    entry = Nothing
                End Try

            Loop
        Catch ex As Exception
            Dim s As String = ex.Message.ToString

            If Not zipStream Is Nothing Then
                zipStream.Close()
            End If


            If Not fsOut Is Nothing Then
                fsOut.Close()
            End If
        End Try

        ' Reached after normal completion and after the outer Catch alike, so the archive stream
        ' is closed on both paths.
        If Not zipStream Is Nothing Then
            zipStream.Close()
        End If


        If Not fsOut Is Nothing Then
            fsOut.Close()
        End If

    End Sub

    ''' <summary>
    ''' Resolves both paths to full form and checks, case-insensitively, that the target lies inside
    ''' the base folder or is the folder itself.
    ''' </summary>
    Private Function IsPathInsideFolder(ByVal sBaseDir As String, ByVal sTargetPath As String) As Boolean
        Try
            Dim sBase As String = Path.GetFullPath(sBaseDir)
            ' The trailing separator stops a sibling sharing a prefix from passing: base "C:\p\"
            ' does not prefix "C:\p2\a.txt".
            If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                sBase = sBase & Path.DirectorySeparatorChar
            End If
            Dim sTarget As String = Path.GetFullPath(sTargetPath)
            ' The second test accepts the base folder itself: target "C:\p" plus a separator
            ' equals "C:\p\".
            Return sTarget.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(sTarget & Path.DirectorySeparatorChar, sBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' GetFullPath throws on malformed paths; such entries count as outside and are skipped
            ' by the callers.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces : ? / | and * with underscores, e.g. "a:b/c" becomes "a_b_c"; every other character
    ''' passes unchanged.
    ''' </summary>
    Public Function ValidateStaticFileName(ByVal sFileName As String) As String

        Dim s As String = sFileName
        s = Replace(s, ":", "_")
        s = Replace(s, "?", "_")
        s = Replace(s, "/", "_")
        s = Replace(s, "|", "_")
        s = Replace(s, "*", "_")

        Return s

    End Function

    ''' <summary>
    ''' Sums the byte lengths of every file under the folder, recursing into each subfolder; a
    ''' missing folder makes GetFiles throw to the caller.
    ''' </summary>
    Public Function GetFolderSize(ByVal physicalPath As String) As Double

        Dim totalSize As Double = 0

        Dim myDirInfo As DirectoryInfo
        Dim myFile As FileInfo
        Dim mySubDir As DirectoryInfo


        myDirInfo = New DirectoryInfo(physicalPath)
        Dim dirFiles As Array = myDirInfo.GetFiles
        Dim dirs As Array = myDirInfo.GetDirectories
        For Each myFile In dirFiles

            totalSize += myFile.Length

        Next

        For Each mySubDir In dirs

            totalSize += GetFolderSize(mySubDir.FullName)

        Next

        myDirInfo = Nothing
        dirFiles = Nothing
        dirs = Nothing
        myFile = Nothing
        mySubDir = Nothing

        Return totalSize
    End Function

    Public Function GetDemoMessage() As String

        ' Fixed HTML with an anchor, meant to be written into the page as markup.
        Return "This demo project cannot be modified. A fully functional trial version can be downloaded from our website: <a href=""http://www.helpvendor.example"" target=""_blank"">http://www.helpvendor.example</a>"
    End Function

    ''' <summary>
    ''' Recursively appends file paths under dirPath to sFileArray from index 1; broot is True only
    ''' on the first call, so the root-only exclusions never apply in subfolders. The include flags
    ''' are Strings compared with False, so they convert by VB rules and "False" excludes.
    ''' </summary>
    Public Sub GetBackupFiles(ByRef sFileArray() As String, ByVal dirPath As String, ByVal broot As Boolean, ByVal sProjectName As String, ByVal bIncludeImages As String, ByVal bIncludeDocs As String, ByVal bIncludePublished As String)


        Dim bIncludeFolder As Boolean

        For Each dir As String In System.IO.Directory.GetDirectories(dirPath)

            ' Takes the last path segment as the folder name, e.g. "C:\p\Images" gives "Images";
            ' the upper-cased compare matches any casing.
            Dim sFolderName() As String = dir.Replace("/", "\").Split("\")
            Dim s As String = sFolderName(sFolderName.Length - 1)
            bIncludeFolder = True
            If (broot = True And UCase(s) = "IMAGES" And bIncludeImages = False) Then
                bIncludeFolder = False
            End If

            If (broot = True And UCase(s) = "DOCS" And bIncludeDocs = False) Then
                bIncludeFolder = False
            End If

            ' A root subfolder holding static_functions.js is left out unless bIncludePublished
            ' allows it.
            If (broot = True And System.IO.File.Exists(dir & "\static_functions.js") And bIncludePublished = False) Then
                bIncludeFolder = False
            End If

            If bIncludeFolder Then
                ' Subfolders are handled before this folder's files, so deeper files come earlier
                ' in the array than files at this level.
                GetBackupFiles(sFileArray, dir, False, sProjectName, bIncludeImages, bIncludeDocs, bIncludePublished)
            End If

        Next

        For Each f In Directory.GetFiles(dirPath)

            Dim sFileName() As String = f.Replace("/", "\").Split("\")
            Dim sShortFileName As String = sFileName(sFileName.Length - 1)
            Dim fi As New FileInfo(f)


            Dim bIncludeFile As Boolean

            bIncludeFile = True
            If (broot = True And UCase(sShortFileName) = "HELPSYSTEM.ZIP" And bIncludePublished = False) Then
                bIncludeFile = False
            End If

            ' Thumbs.db and project.ldb are dropped at every level, not only at the root.
            If (UCase(sShortFileName) = "THUMBS.DB") Then
                bIncludeFile = False
            End If
            If (UCase(sShortFileName) = "PROJECT.LDB") Then
                bIncludeFile = False
            End If

            If bIncludeFile Then
                Dim iUBound As Integer
                ' Appends at UBound plus one, so with the starting one-element array the first
                ' file lands at index 1.
                iUBound = UBound(sFileArray) + 1
                ReDim Preserve sFileArray(iUBound)
                sFileArray(iUBound) = fi.FullName
            End If


        Next


    End Sub

    ''' <summary>
    ''' Builds a zip in memory with Telerik ZipPackage from sFileArray (index 1 onward) and sends it
    ''' to the client as a download; returns error text on failure and no value otherwise.
    ''' </summary>
    Public Function CreateZipStream(ByRef sFileArray() As String, ByVal sFoldertoZip As String, ByVal sZipFileName As String, ByVal response As HttpResponse)

        Dim stream As New MemoryStream()
        Dim pkg As Telerik.Web.Zip.ZipPackage = Telerik.Web.Zip.ZipPackage.Create(stream)
        Dim i As Integer

        On Error GoTo Err

        For i = 1 To UBound(sFileArray)

            Dim fullPath As String = sFileArray(i)
            ' Removes the first case-insensitive occurrence of sFoldertoZip plus "\" to make the
            ' entry name relative: "C:\p\docs\a.htm" with folder "C:\p" becomes "docs\a.htm", so
            ' sFoldertoZip must not end with a backslash.
            Dim file_path As String = Replace(fullPath.Replace("/", "\"), sFoldertoZip & "\", "", 1, , vbTextCompare)

            pkg.Add(fullPath, file_path)


        Next

        pkg.Close(False)


        stream.Position = 0L

        If stream IsNot Nothing AndAlso stream.Length > 0 Then
            response.Clear()
            response.AddHeader("content-disposition", "attachment; filename=" & sZipFileName)
            response.ContentType = "application/zip"
            response.BinaryWrite(stream.ToArray())
            ' Response.End stops the page after the bytes are written, so no other output follows
            ' the archive.
            response.End()
        End If

        Exit Function
Err:
        ' Reached through On Error, giving the description followed by the error number in
        ' brackets.
        Return Err.Description & "   (Error# " & Err.Number & ")"

    End Function

    ''' <summary>
    ''' Extracts the first uploaded zip of the RadAsyncUpload into sProjectPath; any further
    ''' uploaded files are ignored, and the function returns no value.
    ''' </summary>
    Public Function RadUnzipFromUpload(ByVal sProjectPath As String, ByVal AsyncUpload As Telerik.Web.UI.RadAsyncUpload)

        Dim relativeName As String
        Dim directoryPart As String
        ' The trailing backslash lets relative names be concatenated into paths under the project
        ' folder.
        If Right(sProjectPath, 1) <> "\" Then
            sProjectPath = sProjectPath & "\"
        End If

        If AsyncUpload.UploadedFiles.Count > 0 Then
            Dim file As Telerik.Web.UI.UploadedFile = AsyncUpload.UploadedFiles(0)
            Dim pkg As Telerik.Web.Zip.ZipPackage = Telerik.Web.Zip.ZipPackage.Open(file.InputStream)
            For Each entry As Telerik.Web.Zip.ZipPackageEntry In pkg.ZipPackageEntries.ToList()

                relativeName = entry.FileNameInZip
                ' Zip names use forward slashes; converting them lets the containment check and
                ' the folder parsing work on backslashes.
                relativeName = Replace(relativeName, "/", "\")

                If Not IsPathInsideFolder(sProjectPath, sProjectPath & relativeName) Then
                    Continue For
                End If

                If InStr(relativeName, "\") > 0 Then
                    ' Takes the text before the last backslash, e.g. "img\icons\a.png" gives
                    ' "img\icons"; CreateDirectory makes the whole chain at once.
                    directoryPart = Mid(relativeName, 1, relativeName.LastIndexOf("\"))
                    If Directory.Exists(sProjectPath & directoryPart) = False Then
                        Directory.CreateDirectory(sProjectPath & directoryPart)
                    End If
                End If
                ' A folder entry ends with the separator: its folder is made above, and it has no file to write.
                If Right(relativeName, 1) = "\" Then Continue For

                ' Writes using the entry's own name; Windows accepts forward slashes as
                ' separators, so the file lands in the folder made above, and FileMode.Create
                ' overwrites.
                Using destination As New System.IO.FileStream(sProjectPath & entry.FileNameInZip, System.IO.FileMode.Create)
                    entry.OpenInputStream().CopyTo(destination)
                End Using

            Next

            pkg.Close(False)

        End If


    End Function

    ''' <summary>
    ''' Writes each file listed in sFileArray (index 1 onward) into a new zip at sZipFilePath at
    ''' compression level 6, naming entries relative to sFoldertoZip; returns "" on success or the
    ''' error text.
    ''' </summary>
    Public Function Zip(ByRef sFileArray() As String, ByVal sFoldertoZip As String, ByVal sZipFilePath As String) As String

        Dim i As Integer

        Dim crc As New Crc32()
        Dim sReturnMsg As String = ""


        ' Drops a trailing backslash because the prefix removal below adds one: "C:\p\" becomes
        ' "C:\p", so "C:\p\" is stripped from each path.
        If Right(sFoldertoZip, 1) = "\" Then
            sFoldertoZip = Left(sFoldertoZip, Len(sFoldertoZip) - 1)
        End If

        On Error GoTo Err

        Dim s As New ZipOutputStream(File.Create(sZipFilePath))

        s.SetLevel(6)

        For i = 1 To UBound(sFileArray)

            Dim file As String = sFileArray(i)
            Dim fs As FileStream = System.IO.File.OpenRead(file)

            If fs.CanRead Then

                ' The whole file is read into memory in one call, with the array sized to the file
                ' length.
                Dim buffer(fs.Length - 1) As Byte
                fs.Read(buffer, 0, buffer.Length)

                Dim file_path As String = Replace(file.Replace("/", "\"), sFoldertoZip & "\", "", 1, , vbTextCompare)
                Dim entry As New ZipEntry(file_path)
                entry.DateTime = DateTime.Now
                entry.Size = fs.Length
                fs.Close()

                ' Size and CRC are set on the entry before PutNextEntry, computed from the same
                ' buffer that is written next.
                crc.Reset()
                crc.Update(buffer)

                entry.Crc = crc.Value
                s.PutNextEntry(entry)

                s.Write(buffer, 0, buffer.Length)
            End If

        Next
        s.Finish()
        s.Close()

        Return sReturnMsg

        Exit Function
Err:
        Return Err.Description & "   (Error# " & Err.Number & ")"

    End Function


    ''' <summary>
    ''' Works like Zip, but names entries by stripping each merged project prefix: with
    ''' sProjectsPath "C:\P\" and merge names "A" and "B", "C:\P\B\img\x.png" becomes "img\x.png".
    ''' sProjectsPath must end with a backslash, and any failure throws to the caller.
    ''' </summary>
    Public Function ZipWordFiles(ByRef sFileArray() As String, ByVal sFoldertoZip As String, ByVal sZipFilePath As String, ByVal sMergeArray() As String, ByVal sProjectsPath As String) As String

        Dim i, k As Integer

        Dim crc As New Crc32()
        Dim bIsLiveLink As Boolean = False

        Dim sReturnMsg As String = ""
        Dim fFileName As String
        Dim fs As FileStream
        Dim buffer() As Byte
        Dim entry As ZipEntry

        If Right(sFoldertoZip, 1) = "\" Then
            sFoldertoZip = Left(sFoldertoZip, Len(sFoldertoZip) - 1)
        End If

        Dim s As New ZipOutputStream(File.Create(sZipFilePath))

        s.SetLevel(6)

        For i = 1 To UBound(sFileArray)

            Dim file As String = sFileArray(i)
            fs = System.IO.File.OpenRead(file)


            If fs.CanRead Then

                ReDim buffer(fs.Length - 1)
                fs.Read(buffer, 0, buffer.Length)

                fFileName = file
                ' Runs from index 0, so every name in sMergeArray is tried against the path.
                For k = 0 To UBound(sMergeArray)
                    fFileName = Replace(fFileName.Replace("/", "\"), sProjectsPath & sMergeArray(k) & "\", "", 1, , vbTextCompare)
                Next

                entry = New ZipEntry(fFileName)
                entry.DateTime = DateTime.Now
                entry.Size = fs.Length
                fs.Close()


                crc.Reset()
                crc.Update(buffer)

                entry.Crc = crc.Value
                s.PutNextEntry(entry)

                s.Write(buffer, 0, buffer.Length)
            End If

        Next
        s.Finish()
        s.Close()

        Return sReturnMsg

    End Function

    ''' <summary>
    ''' Returns whether the session grants sPermName for the project, writing a warning line to the
    ''' response when it does not. Each later check runs only while no message is set, so only the
    ''' first failure is shown.
    ''' </summary>
    Public Function CanViewForm(ByVal sPermName As String, ByVal sProjectName As String, ByVal response As HttpResponse, ByVal Session As System.Web.SessionState.HttpSessionState) As Boolean

        Dim bResult As Boolean = True

        ' sMessage starts as Nothing, which VB string comparison treats as equal to "".
        Dim sMessage As String
        If sProjectName = "" Then
            sMessage = "You do not have permission to view this form."
            bResult = False
        End If

        ' Fewer than five session items is taken as an expired or restarted session.
        If Session.Contents.Count < 5 And sMessage = "" Then
            sMessage = "The session has expired or the application state has been restarted. Please close the 'tools' form and reload it."
            bResult = False
        End If

        ' The key is the project name, "_perm_" and the permission name: project "Demo" and perm
        ' "edit" read Session("Demo_perm_edit"), which must be "true" in any casing.
        If (UCase(Session.Item(sProjectName & "_perm_" & sPermName)) <> "TRUE") And sMessage = "" Then
            sMessage = "You do not have permission to view this form."
            bResult = False
        End If

        If sMessage <> "" Then
            response.Write("<br/><br/>&nbsp;<img src=""../_engine/images/warning_icon.png"" align=""middle""/>&nbsp;" & sMessage)
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Loads variables and the contents XML, narrows the XML by the filter, embedded projects and
    ''' hidden pages, then reads keywords from each project named in aIndex2 and emits sorted links
    ''' wrapped in a div.
    ''' </summary>
    Public Function BuildIndex(ByVal sProjectname As String, ByVal sProjectPath As String, ByVal Session As System.Web.SessionState.HttpSessionState, ByVal Application As System.Web.HttpApplicationState, ByVal sTarget As String, ByVal sHelpFormat As String, ByRef cn As System.Data.SqlServerCe.SqlCeConnection, ByVal Request As HttpRequest, ByVal sFilterPageID As String) As String

        Dim sWordList As String
        Dim sSkin As String
        Dim cn2 As SqlCeConnection
        Dim cmd2 As SqlCeCommand
        Dim dr2 As SqlCeDataReader
        Dim sProjectFileName As String
        Dim i, s As Integer
        Dim sXML As String
        Dim w As Integer

        Dim aVars(2, 1) As String

        Dim sLine As String = Nothing
        ' Both arrays start with one unused element; aIndex collects entries from index 1, while
        ' aIndex2 goes to getEmbeddedProjects and is then walked from index 0 as project folder
        ' names.
        Dim aIndex(0), aIndex2(0) As String
        Dim sWord As String
        Dim sNodeID As String
        Dim sNodeText As String

        Dim sProjectsPath As String = GetProjectsPath(Request)


        sSkin = Session(sProjectname & "_skin")

        'get variables
        aVars = _Vars.GetVariableValues("", sProjectPath, sSkin, Session, Application, False, True, sHelpFormat, False, cn, Request, sFilterPageID)


        'get the contents xml
        sXML = _Contents_Functions.GetContentsXML(cn)


        'apply filter, if there
        If sFilterPageID <> "" Then
            sXML = _Contents_Functions.GetXML_applyFilter(sXML, sFilterPageID)
        End If


        'embed any linked projects, if there
        sXML = _Contents_Functions.getEmbeddedProjects(sProjectPath, sProjectname, sXML, aIndex2, Session, False)


        'remove the hidden pages (invisible to user)
        sXML = _Contents_Functions.GetXML_noHidden(sXML, sSkin)

        'LOOP THROUGH EACH PROJECT
        For s = 0 To UBound(aIndex2)

            'GET PAGES IN EACH PROJECT
            cn2 = New SqlCeConnection("Data Source = " & sProjectsPath & aIndex2(s) & "\data\project.sdf")
            ' Each project's database sits at the projects path, its folder name, then
            ' "\data\project.sdf".
            cn2.Open()
            sProjectFileName = aIndex2(s)


            'get keywords
            sWordList = "Select * from [_HelpPages] where [keywords] Is Not Null"
            cmd2 = New SqlCeCommand(sWordList, cn2)
            dr2 = cmd2.ExecuteReader

            Dim sFullID, sKeyWords As String
            Dim cnt, pos1, pos2 As Integer

            Do While dr2.Read

                ' Pages of the first project keep plain IDs; pages of later projects are prefixed
                ' with their folder, such as "Other:12", to match the IDs in the merged XML.
                If s > 0 Then
                    sFullID = aIndex2(s) & ":" & dr2("id")
                Else
                    sFullID = "" & dr2("id")
                End If


                sNodeText = dr2("pagename")

                ' A page is indexed only if its ID appears as Value="id" in the narrowed XML, so
                ' filtered-out and hidden pages contribute no keywords.
                If InStr(sXML, "Value=" & Chr(34) & sFullID & Chr(34), CompareMethod.Text) > 0 Then

                    sKeyWords = "" & dr2("keywords")
                    ' The leading comma lets the first keyword be found by the same loop as the
                    ' rest. For example, "help, setup" becomes ",help, setup" and yields "help"
                    ' and "setup", trimmed so that the index sorts the words alone.
                    sKeyWords = "," & sKeyWords

                    pos1 = InStr(sKeyWords, ",")

                    Do While pos1 <> 0

                        ' pos2 is the next comma, or one past the end, so the slice between pos1
                        ' and pos2 is exactly one keyword.
                        pos2 = InStr(pos1 + 1, sKeyWords, ",")
                        If pos2 = 0 Then
                            pos2 = Len(sKeyWords) + 1
                        End If

                        sWord = Mid(sKeyWords, pos1 + 1, pos2 - pos1 - 1)

                        sWord = Left(Trim(sWord), 100)

                        If Trim(sWord) <> "" Then
                            ' Padding every keyword to 100 characters makes the whole-string sort
                            ' compare keywords first, so "help" sorts before "helper", and equal
                            ' keywords then order by node ID.
                            sWord = String.Format("{0,-100}", sWord)
                            cnt = UBound(aIndex) + 1
                            ReDim Preserve aIndex(cnt)
                            ' Packs the keyword, node ID and page name in name{value} form, read
                            ' back below by GetValueItem.
                            aIndex(cnt) = "keyword{" & sWord & "}" & "nodeid" & "{" & sFullID & "}nodetext{" & sNodeText & "}"
                        End If

                        pos1 = InStr(pos1 + 1, sKeyWords, ",")

                    Loop

                End If

            Loop

            dr2.Close()
            cmd2.Dispose()
            cn2.Close()

        Next


        ' A UBound of 0 means only the placeholder remains, so no keyword was found and no links
        ' are emitted.
        If UBound(aIndex) <> 0 Then

            ' Element 0 is Nothing, and Array.Sort puts null first, so the loop from 1 still sees
            ' only real entries.
            Array.Sort(aIndex)


            Dim sTopicName As String

            For i = 1 To UBound(aIndex)

                sWord = GetValueItem("keyword", aIndex(i))
                sNodeID = GetValueItem("nodeid", aIndex(i))
                sNodeText = GetValueItem("nodetext", aIndex(i))

                ' GetHref supplies the opening anchor; the keyword text and "</a><br>" complete
                ' each line.
                sTopicName = _Vars.GetHref(sNodeID, "Page: " & sNodeText, sTarget, sHelpFormat)

                sLine = sLine & sTopicName & sWord & "</a><br>"

            Next

        End If


        'Evaluate variables
        If InStr(sLine, "[", CompareMethod.Binary) > 0 Then

            ' aVars holds names in row 1 and values in row 2, from column 1; each "[name]" in the
            ' output is replaced case-insensitively by its value, and blank names are skipped.
            For w = 1 To UBound(aVars, 2)
                If aVars(1, w) <> "" Then
                    sWord = aVars(1, w)
                    sNodeID = aVars(2, w)

                    sLine = Replace(sLine, "[" & sWord & "]", sNodeID, 1, , CompareMethod.Text)
                End If

            Next

        End If


        sLine = "<div class=""keywordindex"">" & sLine & "</div>"


        Return sLine

    End Function

    ''' <summary>
    ''' Returns the text between "name{" and the next "}": for "nodeid" in
    ''' "keyword{x}nodeid{12}nodetext{Intro}" it gives "12". The search ignores case, a missing name
    ''' gives Nothing, and a value holding "}" is cut there.
    ''' </summary>
    Public Function GetValueItem(ByVal sItemName As String, ByVal sValue As String) As String

        Dim p1, p2 As Integer
        Dim sResult As String
        sResult = Nothing

        p1 = InStr(sValue, sItemName & "{", CompareMethod.Text)
        If p1 > 0 Then

            p2 = InStr(p1, sValue, "}")

            ' With "nodeid{12}" alone, p1 is 1 and p2 is 10, so the start is 1+6+1=8 and the
            ' length is 10-1-6-1=2, giving "12".
            sResult = Mid(sValue, p1 + Len(sItemName) + 1, p2 - p1 - Len(sItemName) - 1)

        End If

        Return sResult

    End Function

    Public Function FileExists(ByVal FileFullPath As String) As Boolean

        ' Any path containing "?" reports False without checking the disk.
        If InStr(FileFullPath, "?") > 0 Then
            Return False
        End If

        Return File.Exists(FileFullPath)

    End Function

    ''' <summary>
    ''' Zips every file under the folder except helpsystem.zip; the one-element array keeps index 0
    ''' free, as Zip expects.
    ''' </summary>
    Public Function CreateZipFile(ByVal sFoldertoZip As String, ByVal sZipFilePath As String, ByVal sProjectName As String) As String

        Dim sFileArray(0) As String

        GetFolderFiles(sFileArray, sFoldertoZip, True, sProjectName)

        Return Zip(sFileArray, sFoldertoZip, sZipFilePath)


    End Function

    ''' <summary>
    ''' Recursive listing into sFileArray from index 1; unlike GetBackupFiles, helpsystem.zip is
    ''' skipped at every level, and broot changes nothing.
    ''' </summary>
    Public Sub GetFolderFiles(ByRef sFileArray() As String, ByVal dirPath As String, ByVal broot As Boolean, ByVal sProjectName As String)

        For Each d In Directory.GetDirectories(dirPath)

            Dim sFolderName() As String = d.Replace("/", "\").Split("\")
            Dim s As String = sFolderName(sFolderName.Length - 1)

            GetFolderFiles(sFileArray, d, False, sProjectName)

        Next

        For Each f In Directory.GetFiles(dirPath)

            Dim sFileName() As String = f.Replace("/", "\").Split("\")
            Dim sShortFileName As String = sFileName(sFileName.Length - 1)
            Dim fi As New FileInfo(f)

            If UCase(fi.Name) <> "HELPSYSTEM.ZIP" Then

                Dim iUBound As Integer
                iUBound = UBound(sFileArray) + 1
                ReDim Preserve sFileArray(iUBound)
                sFileArray(iUBound) = fi.FullName

            End If


        Next

    End Sub

    Public Function DataTableExists(ByRef cn As SqlCeConnection, ByVal sTableName As String) As Boolean

        Dim sSQL As String
        Dim cmd As SqlCeCommand
        Dim dr As SqlCeDataReader

        ' Parameterized lookup in INFORMATION_SCHEMA.TABLES; the result is True when at least one
        ' row comes back, and cn must already be open.
        sSQL = "select TABLE_NAME FROM INFORMATION_SCHEMA.TABLES where [table_name] = @table_name"
        cmd = New SqlCeCommand(sSQL, cn)
        ' A Nothing table name is sent as "".
        cmd.Parameters.AddWithValue("@table_name", If(sTableName, ""))

        'verify the table doesn't already exist
        dr = cmd.ExecuteReader

        If dr.Read() Then
            DataTableExists = True
        Else
            DataTableExists = False
        End If

        dr.Close()
        cmd.Dispose()

    End Function

    ''' <summary>
    ''' Returns a message for an invalid name, or Nothing when every check passes. Each check
    ''' overwrites the result, so the last failure wins: "&lt;a" padded to 201 characters reports
    ''' the length. The blank check is skipped for the labels "Full Name" and "Password" in any
    ''' casing.
    ''' </summary>
    Public Function ValidateName(ByVal sName As String, ByVal sNameLabel As String) As String

        'Validate text entry

        If UCase(sNameLabel) <> "FULL NAME" And UCase(sNameLabel) <> "PASSWORD" Then
            If Trim(sName) = "" Then
                ValidateName = "Please enter a name."
            End If

        End If

        If InStr(sName, "<") > 0 Then
            ValidateName = "The " & sNameLabel & " cannot contain the < character."
        End If

        If InStr(sName, "\") > 0 Then
            ValidateName = "The " & sNameLabel & " cannot contain the \ character."
        End If

        If InStr(sName, ">") > 0 Then
            ValidateName = "The " & sNameLabel & " cannot contain the > character."
        End If

        If InStr(sName, "[") > 0 Then
            ValidateName = "The " & sNameLabel & " cannot contain the [ character."
        End If

        If InStr(sName, "]") > 0 Then
            ValidateName = "The " & sNameLabel & " cannot contain the ] character."
        End If

        If InStr(sName, ":") > 0 Then
            ValidateName = "The " & sNameLabel & " cannot contain the : character."
        End If

        If InStr(sName, "'") > 0 Then
            ValidateName = "The " & sNameLabel & " cannot contain the ' character."
        End If

        If InStr(sName, "*") > 0 Then
            ValidateName = "The " & sNameLabel & " cannot contain the * character."
        End If

        If InStr(sName, "#") > 0 Then
            ValidateName = "The " & sNameLabel & " cannot contain the # character."
        End If

        If InStr(sName, "%") > 0 Then
            ValidateName = "The " & sNameLabel & " cannot contain the % character."
        End If

        If InStr(sName, "&") > 0 Then
            ValidateName = "The " & sNameLabel & " cannot contain the & character."
        End If

        If InStr(sName, "+") > 0 Then
            ValidateName = "The " & sNameLabel & " cannot contain the + character."
        End If

        If Left(sName, 1) = " " Then
            ValidateName = "The " & sNameLabel & " cannot begin with a space."
        End If

        If InStr(sName, Chr(34)) > 0 Then
            ' This message does not use sNameLabel.
            ValidateName = "The name cannot contain double quotes."
        End If

        If Len(sName) > 200 Then
            ValidateName = "The " & sNameLabel & " cannot be longer than 200 characters"
        End If

    End Function

    ''' <summary>
    ''' Uses the same last-failure-wins pattern: "  " first gets the blank message, which the
    ''' leading-space check then replaces.
    ''' </summary>
    Public Function ValidatePageName(ByVal sName As String) As String

        If Trim(sName) = "" Then
            ValidatePageName = "Please enter a page name."
        End If

        If Left(sName, 1) = " " Then
            ValidatePageName = "The page name cannot begin with a space."
        End If

        If Len(sName) > 200 Then
            ValidatePageName = "The page name cannot be longer than 200 characters"
        End If

    End Function

    ''' <summary>
    ''' Maps the edition name, ignoring case, to a number; the string literals convert to Double on
    ''' return, and any other name, empty included, gets the last value.
    ''' </summary>
    Public Function GetHostedAllowedStorage(ByVal sHostedEdition As String) As Double

        If UCase(sHostedEdition) = "LITE EDITION" Then
            Return "52428800"
        End If
        If UCase(sHostedEdition) = "STANDARD EDITION" Then
            Return "78643200"
        End If
        If UCase(sHostedEdition) = "PROFESSIONAL EDITION" Then
            Return "104857600"
        End If

        Return "419430400"

    End Function

    Public Function base64Encode(ByVal sData As String) As String
        Try
            Dim encData_byte As Byte() = New Byte(sData.Length - 1) {}
            ' GetBytes returns a new array, so the preallocated one is simply replaced; the text
            ' is encoded as UTF-8 before Base64.
            encData_byte = System.Text.Encoding.UTF8.GetBytes(sData)
            Dim encodedData As String = Convert.ToBase64String(encData_byte)
            Return encodedData
        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception whose message starts with "Error in
            ' base64Encode".
            Throw New Exception("Error in base64Encode" & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Reverses base64Encode; Convert.FromBase64String throws FormatException on invalid input,
    ''' which reaches the caller.
    ''' </summary>
    Public Function base64Decode(ByVal sData As String) As String
        Dim encoder As New System.Text.UTF8Encoding()
        Dim utf8Decode As System.Text.Decoder = encoder.GetDecoder()

        Dim todecode_byte As Byte() = Convert.FromBase64String(sData)
        ' Counting characters first sizes the char array exactly for GetChars.
        Dim charCount As Integer = utf8Decode.GetCharCount(todecode_byte, 0, todecode_byte.Length)
        Dim decoded_char As Char() = New Char(charCount - 1) {}
        utf8Decode.GetChars(todecode_byte, 0, todecode_byte.Length, decoded_char, 0)
        Dim result As String = New [String](decoded_char)
        Return result
    End Function


    ''' <summary>
    ''' Orders objects by their Name member through late binding, so both arguments must expose
    ''' Name; String.Compare is culture-sensitive and case-sensitive.
    ''' </summary>
    Public Class MyComparer
        Implements System.Collections.IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Return String.Compare(x.Name, y.Name)
        End Function
    End Class

End Module
