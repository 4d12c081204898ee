Imports System
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing
Imports EvoPdf
Imports HtmlAgilityPack
Imports System.Xml
Imports System.Text

''' <summary>
''' Publishes one project's help pages as a single manual: a PDF, a zipped Word document with its
''' images, or a single HTML file whose images and styles are zipped with it. Page_Load checks the
''' folder, session, permission and lock state, then hands off to CreatePDF. CreatePDF filters the
''' contents XML and merges embedded projects into it. Build_Index collects keywords, GetPDFPages
''' lays out headers, pages and footers in parallel arrays, and CreateHTMFile writes one HTML
''' document from them. For PDF output that HTML is fetched back over HTTP and converted, then
''' InsertPageNumbers and AddPageHeaders draw page numbers, headers and footers at element positions
''' that PDFSetup asked the converter to map. The parallel arrays are filled from index 1, and
''' element ids must pass through ValidateAnchorChars the same way wherever they are written or
''' looked up.
''' </summary>
Public Class publish_pdf
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs the guard checks in order and reaches CreatePDF only when every one passes; a failing
    ''' check writes its message, or nothing at all, and returns.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sProjectName, sProjectsPath As String
        Dim icn As SqlCeConnection

        sProjectName = Request.QueryString("projectname")
        ' Project folder path with a trailing backslash, used to open the project's compact
        ' database file under its data folder.
        sProjectsPath = _Misc.GetProjectsPath(Request) & sProjectName & "\"
        ' Stops with no output when the project name from the query string resolves outside the
        ' projects folder.
        If Not _Page.IsInsideFolder(_Misc.GetProjectsPath(Request), _Misc.GetProjectsPath(Request) & sProjectName) Then Exit Sub

        'Reload session if it has timed-out
        If Session.Contents.Count < 5 Then
            ' A session with fewer than five entries is treated as expired and is refilled from
            ' the project database under the "public" context, so the permission and lock flags
            ' read below exist again.
            icn = New SqlCeConnection("Data Source = " & sProjectsPath & "data\project.sdf")
            icn.Open()
            _Startup.LoadSession(Session, Application, _Misc.GetProjectsPath(Request), sProjectName, Request, icn, "public", "")
            icn.Close()
        End If

        'Stop if user does not have permissions to view this screen
        If UCase(Session(sProjectName & "_perm_publish")) <> "TRUE" Then
            ' The session flag is compared upper-cased to "TRUE", so a missing flag denies access;
            ' the wrapper table is hidden so that only the message shows.
            Response.Write("You do not have permission to view this form.")
            tblwrapper.Style("display") = "none"
            Exit Sub
        End If

        'Stop if project is Locked
        If UCase(Session(sProjectName & "_locked")) = "TRUE" Then
            ' A locked project gets only the warning icon and message, and nothing is published.
            Response.Write("<img src=""../_engine/images/warning_icon.png"">&nbsp;" & _Misc.GetDemoMessage())
            Exit Sub
        End If

        CreatePDF(sProjectName)

    End Sub
    ''' <summary>
    ''' Runs the whole publish for the requested type, and the order of steps matters. Build_Index
    ''' and GetPDFPages fill the arrays that later steps read. CreateExternalImages saves the images
    ''' that CreateHTMFile refers to. CreateHTMFile writes the file that the converter or the zip
    ''' step then consumes. The one-element arrays declared below keep index 0 unused, and every
    ''' helper appends from index 1 and loops from 1.
    ''' </summary>
    Public Sub CreatePDF(ByVal sProjectName As String)
        Dim cn As SqlCeConnection
        Dim sContentsXML As String
        Dim sIndexHTML As String
        Dim sBaseHTML As String
        Dim sFilterPageID As String
        ' Starts with a single unset element; Build_Index appends "keyword   [pageid]" entries
        ' after it, and sorting keeps the unset element at index 0.
        Dim sKeywordArray(0) As String
        Dim sPageNameArray(0) As String
        ' Filled by getEmbeddedProjects; Build_Index and the copy loops below read index 0 as well
        ' as later entries and treat each one as a project folder name.
        Dim sMergeArray(0) As String
        Dim sPageTypeArray(0) As String
        Dim sPageIDArray(0) As String
        Dim iPageLevelArray(0) As Integer
        Dim iPageNumberArray(0) As Integer
        ' Row 1 holds variable names and row 2 their values, and columns are read from 1 upward
        ' everywhere in this class.
        Dim sVarArray As String(,) = New String(2, 1) {}
        Dim sHeaderLeftHTML As String
        Dim sHeaderRightHTML As String
        Dim sFooterLeftHTML As String
        Dim sFooterRightHTML As String

        Dim sProjectsPath, sProjectPath As String
        Dim sPublishPath, sBaseURL As String
        Dim sSkin, sType, sFile, sZipFile As String
        Dim oPdfConverter As EvoPdf.PdfConverter
        Dim pdfDocument As EvoPdf.Document
        Dim sWordFileArray, sZipFileArray As String()
        Dim iFilesLength As Integer
        Dim sMessage As String


        sProjectsPath = _Misc.GetProjectsPath(Request)
        sProjectPath = sProjectsPath & sProjectName & "\"
        ' Physical folder of this page, found by cutting the slash-normalised path after its last
        ' backslash; the engine's own style sheets are copied from here for single-file output.
        sPublishPath = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        sSkin = Session(sProjectName & "_skin")
        sType = Request.QueryString("type")
        ' A missing or empty type means PDF.
        If sType = "" Then sType = "pdf"


        cn = New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        cn.Open()

        sFilterPageID = Request.QueryString("FilterPageID")

        ' Draws the 0% progress bar before any slow work so the browser shows it at once; every
        ' later ShowProgress_PDF call updates the elements created here.
        ShowProgress_PDF("Creating PDF", 0)

        ' Local Project
        sContentsXML = _Contents_Functions.GetContentsXML(cn)
        ' Filtering, embedding and the removal of locked, admin and hidden nodes run in this
        ' order, each on the previous result; the last string is the tree of pages that will be
        ' published.
        If sFilterPageID <> "" Then sContentsXML = _Contents_Functions.GetXML_applyFilter(sContentsXML, sFilterPageID)
        sContentsXML = _Contents_Functions.getEmbeddedProjects(sProjectPath, sProjectName, sContentsXML, sMergeArray, Session, True)
        sContentsXML = _Contents_Functions.GetXML_noLocked(sContentsXML, sSkin)
        sContentsXML = _Contents_Functions.GetXML_noAdmin(sContentsXML)
        sBaseHTML = _Contents_Functions.GetXML_noHidden(sContentsXML, sSkin)

        ' Variables (Eg. project name)
        sVarArray = _Vars.GetVariableValues("", sProjectPath, sSkin, Session, Application, True, True, sType, False, cn, Request, sFilterPageID)

        ' Fills sKeywordArray, which PDFSetup and InsertPageNumbers read by position, and returns
        ' the index HTML that CreateHTMFile puts in place of the [pdf index] placeholder.
        sIndexHTML = Build_Index(sProjectName, sProjectPath, sBaseHTML, sKeywordArray, sVarArray, cn, sMergeArray)

        ' Fills the five page arrays in step, so one index refers to the same page in each:
        ' headers first, then the filtered pages, then footers.
        GetPDFPages(sProjectName, sProjectPath, sFilterPageID, sBaseHTML, sPageNameArray, sPageIDArray, iPageLevelArray, sPageTypeArray, iPageNumberArray, sVarArray, cn, sType)
        ' Must run before CreateHTMFile, whose external-link pages point to the screenshot files
        ' saved here under their array index.
        CreateExternalImages(sProjectName, sProjectPath, sPageIDArray)
        ' Writes _temp_pdf.htm, WordManual.doc plus Index.doc, or default.htm in the publish
        ' folder, depending on sType.
        CreateHTMFile(sProjectName, sBaseHTML, sPageNameArray, sPageIDArray, iPageLevelArray, sPageTypeArray, sVarArray, sIndexHTML, cn, sType)

        ' Base site URL is everything up to and including the slash before "/_engine", so
        ' ".../app/_engine/publish_pdf.aspx" gives ".../app/"; project folders are addressed by
        ' name beneath it.
        sBaseURL = Request.Url.AbsoluteUri.Substring(0, Request.Url.AbsoluteUri.LastIndexOf("/_engine") + 1)

        If Directory.Exists(sProjectPath & "docs") = False Then
            Directory.CreateDirectory(sProjectPath & "\docs")
        End If

        ' The converter loads the HTML written above by URL, so that file must already exist and
        ' be served by the site.
        If UCase(sType) = "PDF" Then
            oPdfConverter = New EvoPdf.PdfConverter()
            ' Element mapping has to be requested before conversion; only then are the positions
            ' of links, anchors and keywords available to InsertPageNumbers afterwards.
            PDFSetup(oPdfConverter, sPageIDArray, sKeywordArray)
            ShowProgress_PDF("Processing _temp_pdf.htm", 3)
            pdfDocument = oPdfConverter.GetPdfDocumentObjectFromUrl(sBaseURL & sProjectName & "/_temp_pdf.htm")
            ShowProgress_PDF("Next Step", 10)
            ' The document opens with a JavaScript action that asks the viewer to fit the page
            ' width.
            pdfDocument.OpenAction.Action = New PdfActionJavaScript("this.zoomType = zoomtype.fitH;")
            ' Runs before AddPageHeaders because it records each page's zero-based PDF page index
            ' in iPageNumberArray, which AddPageHeaders uses to find where chapters start and end.
            InsertPageNumbers(oPdfConverter, pdfDocument, sPageIDArray, sPageTypeArray, iPageNumberArray, sKeywordArray)
            GetHeaders(cn, sProjectName, sPageIDArray, sHeaderLeftHTML, sHeaderRightHTML, sFooterLeftHTML, sFooterRightHTML)
            AddPageHeaders(oPdfConverter, pdfDocument, sPageNameArray, sPageIDArray, iPageLevelArray, sPageTypeArray, iPageNumberArray, _
                            sVarArray, sBaseURL & sProjectName, sHeaderLeftHTML, sHeaderRightHTML, sFooterLeftHTML, sFooterRightHTML)

            ShowProgress_PDF("Creating Manual.PDF", 95)

            'Save the PDF document to a file.
            pdfDocument.Save(sProjectPath & "docs\manual.pdf")
            pdfDocument.Close()

        ElseIf UCase(sType) = "SINGLEHTMLFILE" Then
            ' GetPublishFolder throws when the folder is not inside the project. CreateHTMFile has
            ' already deleted and recreated this folder, so the images and style copies below go
            ' into a fresh folder.
            sFile = GetPublishFolder(sProjectPath)
            Directory.CreateDirectory(sProjectPath & sFile & "\images")
            ' Images from every embedded project, index 0 included, are merged into the single
            ' images folder beside default.htm.
            For i = 0 To UBound(sMergeArray)
                _Misc.CopyDirectory(sProjectsPath & sMergeArray(i) & "\images", sProjectPath & sFile & "\images")
            Next
            ' The overwrite flag lets a republish replace copies left by an earlier run.
            File.Copy(sProjectPath & "pagestyles.css", sProjectPath & sFile & "\pagestyles.css", True)
            File.Copy(sProjectPath & "style_" & sSkin & ".css", sProjectPath & sFile & "\style_" & sSkin & ".css", True)
            File.Copy(sPublishPath & "appstyles.css", sProjectPath & sFile & "\AppStyles.css", True)
            File.Copy(sPublishPath & "TableLayoutCss.css", sProjectPath & sFile & "\TableLayoutCss.css", True)

            ' The zip list starts with one empty slot at index 0, and GetFilesForHTMLZip appends
            ' after it.
            ReDim sZipFileArray(0)
            Call GetFilesForHTMLZip(sZipFileArray, sProjectPath & sFile & "\", True, sProjectName, sSkin)
            sZipFile = sProjectPath & "HelpSystem.zip"
            Call _Misc.Zip(sZipFileArray, sProjectsPath & sProjectName & "\" & sFile, sZipFile)

        Else
            ' This branch runs for any type other than PDF and SINGLEHTMLFILE. The list starts
            ' with slot 0 empty and grows to three entries, where slots 1 and 2 hold the two Word
            ' files written by CreateHTMFile.
            ReDim sWordFileArray(0)
            iFilesLength = UBound(sWordFileArray) + 1
            ReDim Preserve sWordFileArray(iFilesLength + 1)
            sWordFileArray(iFilesLength) = sProjectsPath & sProjectName & "\WordManual.doc"
            sWordFileArray(iFilesLength + 1) = sProjectsPath & sProjectName & "\Index.doc"
            For i = 0 To UBound(sMergeArray)
                ' Adds each embedded project's image files unless a file with the same name is
                ' already in the list.
                GetFilesForWordZip(sWordFileArray, sProjectsPath & sMergeArray(i) & "\", True, sProjectName)
            Next
            sZipFile = sProjectPath & "docs\WordManual.zip"
            Call _Misc.ZipWordFiles(sWordFileArray, sProjectsPath & sProjectName, sZipFile, sMergeArray, sProjectsPath)
            ' The temporary .doc files are deleted after zipping, so only the zip stays in docs.
            If File.Exists(sProjectPath & "WordManual.doc") Then
                File.Delete(sProjectPath & "WordManual.doc")
            End If
            If File.Exists(sProjectPath & "Index.doc") Then
                File.Delete(sProjectPath & "Index.doc")
            End If
        End If

        ' Sets the open button, message and target path for each type; any type other than WORD
        ' and SINGLEHTMLFILE gets the PDF wording and path.
        Dim sOpenPath As String
        If UCase(sType) = "WORD" Then
            sOpenPath = "docs/WordManual.zip"
            sMessage &= "Step 1: Click the button above.<br/>"
            sMessage &= "Step 2: Click the open button.<br/>"
            sMessage &= "Step 3: Click 'Extract All Files'.<br/>"
            sMessage &= "Step 4: Click the 'Extract' button.<br/>"
            sMessage &= "Step 5: Doubleclick 'WordManual.doc' to open it in MS Word.<br/>"
            tdmessage.InnerHtml = sMessage
            btnOpenPDF.Value = "Open Zipped Word Manual "
        ElseIf UCase(sType) = "SINGLEHTMLFILE" Then
            sOpenPath = sFile & "/default.htm"
            btnOpenPDF.Value = "Open HTML File"
            sBaseURL = Request.Url.AbsoluteUri.Substring(0, Request.Url.AbsoluteUri.LastIndexOf("/_engine") + 1)
            sMessage &= "Publish this URL:&nbsp;<a href=""" & sBaseURL & sProjectName & "/" & sOpenPath & """ style=""color:#3399cc;text-decoration:none"" target=""_blank"">" & sBaseURL & sProjectName & "/" & sOpenPath & "</a><br/><br/>"
            sMessage &= "Download zipped Help System:&nbsp;<a href=""" & sBaseURL & sProjectName & "/HelpSystem.zip"" style=""color:#3399cc;text-decoration:none"" target=""_blank"">" & sBaseURL & sProjectName & "/HelpSystem.zip</a><br/><br/>"
            ' Shows the physical location by turning the slashes of the relative open path into
            ' backslashes and appending it to the project path.
            sMessage &= "Help System Path:&nbsp;<span style=""color:#3399cc"">" & sProjectPath & Replace(sOpenPath, "/", "\") & "</span>"
            tdmessage.InnerHtml = sMessage
        Else
            sOpenPath = "docs/manual.pdf"
            btnOpenPDF.Value = "Open PDF Manual"
            sMessage &= "Publish this URL:&nbsp;<a href=""" & sBaseURL & sProjectName & "/" & sOpenPath & """ style=""color:#3399cc;text-decoration:none"" target=""_blank"">" & sBaseURL & sProjectName & "/" & sOpenPath & "</a><br/><br/>"
            sMessage &= "PDF Manual Path:&nbsp;<span style=""color:#3399cc"">" & sProjectPath & Replace(sOpenPath, "/", "\") & "</span>"
            tdmessage.InnerHtml = sMessage
        End If

        If UCase(sType) = "WORD" Then
            ShowProgress_PDF("Word Manual Created Successfully ", 100)
        Else
            ShowProgress_PDF("PDF Created Successfully ", 100)
        End If

        ' The button opens the produced file in a new window at base URL plus project name plus
        ' relative path.
        btnOpenPDF.Attributes("onclick") = "window.open('" & sBaseURL & sProjectName & "/" & sOpenPath & "','_blank');"
        ' Fills the HTML-file progress bar that CreateHTMFile started with ShowProgress_Start.
        ShowProgress("Manual Created Successfully..", 1)
        ' The publish is logged with its type while the connection is still open; it is closed
        ' right after.
        Call _Vars.RecordAction(sProjectName, cn, "", "Publish", "Published to " & sType, Session, Request)
        cn.Close()
    End Sub
    ''' <summary>
    ''' With broot true, it lists the files of the images subfolder through one recursive call, then
    ''' appends the five fixed files that single-file output needs. Other files in the root folder
    ''' are not added. With broot false, it appends every file directly in dirPath, and subfolders
    ''' are not walked.
    ''' </summary>
    Public Sub GetFilesForHTMLZip(ByRef sFileArray As String(), ByVal dirPath As String, ByVal broot As Boolean, ByVal sProjectName As String, ByVal sSkin As String)
        Dim iCount As Integer

        If broot = True Then
            GetFilesForHTMLZip(sFileArray, dirPath & "images\", False, sProjectName, sSkin)

            'Add System Files    
            iCount = UBound(sFileArray) + 1
            ' Grows by five at once from the first free index; with UBound 7 the system files fill
            ' slots 8 to 12.
            ReDim Preserve sFileArray(iCount + 4)
            sFileArray(iCount) = dirPath & "default.htm"
            sFileArray(iCount + 1) = dirPath & "pagestyles.css"
            sFileArray(iCount + 2) = dirPath & "style_" & sSkin & ".css"
            sFileArray(iCount + 3) = dirPath & "AppStyles.css"
            sFileArray(iCount + 4) = dirPath & "TableLayoutCss.css"
        Else
            ' Add all files in the folder
            Dim allfiles As String
            Dim files As String() = Directory.GetFiles(dirPath)
            Dim sFilePath As [String]
            Dim fi As FileInfo

            Dim fileName As String
            For Each sFilePath In files
                allfiles = sFilePath
                Dim newVName() As String = allfiles.Replace("/", "\").Split("\"c)
                fileName = newVName(newVName.Length - 1)
                fi = New FileInfo(sFilePath)
                iCount = UBound(sFileArray) + 1
                ' Grows the array by one for each file and stores the full path taken from
                ' FileInfo.
                ReDim Preserve sFileArray(iCount)
                sFileArray(iCount) = fi.FullName
            Next

        End If
    End Sub
    ''' <summary>
    ''' Same two-level walk as GetFilesForHTMLZip, but it adds only the images subfolder, and it
    ''' skips files whose name is already in the list, so files from several embedded projects do
    ''' not collide.
    ''' </summary>
    Public Sub GetFilesForWordZip(ByRef sFileArray As String(), ByVal dirPath As String, ByVal broot As Boolean, ByVal sProjectName As String)
        Dim iCount As Integer
        Dim bExists As Boolean

        If broot = True Then
            GetFilesForWordZip(sFileArray, dirPath & "images\", False, sProjectName)
        Else
            ' Add files that are not already in the list
            Dim allfiles As String
            Dim files As String() = Directory.GetFiles(dirPath)
            Dim sFilePath As [String]
            Dim fi As FileInfo

            Dim fileName As String
            For Each sFilePath In files
                allfiles = sFilePath
                Dim newVName() As String = allfiles.Replace("/", "\").Split("\"c)
                fileName = newVName(newVName.Length - 1)
                fi = New FileInfo(sFilePath)
                bExists = False
                ' The check is by name suffix and ignores case: "logo.png" counts as present when
                ' any entry ends in those characters, such as "...\biglogo.png". The empty slot 0
                ' never matches a non-empty name.
                For i = 0 To UBound(sFileArray)
                    If UCase(fileName) = UCase(Right(sFileArray(i), Len(fileName))) Then bExists = True
                Next
                If bExists = False Then
                    iCount = UBound(sFileArray) + 1
                    ReDim Preserve sFileArray(iCount)
                    sFileArray(iCount) = fi.FullName
                End If
            Next

        End If
    End Sub
    ''' <summary>
    ''' Collects keywords from every embedded project's pages that are in the published tree, sorts
    ''' them, and lays them out as fixed-height HTML columns. Each entry gets a link with id
    ''' "_Keyword_k" pointing to its page anchor. It returns the HTML and leaves the sorted entries
    ''' in sKeywordArray, and their positions become the keyword ids that PDFSetup and
    ''' InsertPageNumbers use.
    ''' </summary>
    Public Function Build_Index(ByVal sProjectName As String, ByVal sProjectPath As String, ByVal sContentsXML As String, _
                                ByRef sKeywordArray() As String, ByVal sVarArray As String(,), ByRef cn As SqlCeConnection, ByVal sMergeArray() As String) As String
        Dim i, k, iLastColumnPos, iIndexPageCount As Integer
        Dim cmd As SqlCeCommand
        Dim rs As SqlCeDataReader
        Dim sSQL, sIndexHTML, sPageID, sAnchorWord As String
        Dim sKeyword As String
        Dim sLastKeyword As String
        Dim sTempLetter As String
        Dim sMergeProjectPath, sLabel As String
        Dim stcn As SqlCeConnection
        Dim iStartPos, iEndPos As Integer

        sMergeProjectPath = _Misc.GetProjectsPath(Request)

        ' Get Keywords
        For i = 0 To UBound(sMergeArray)
            ' Each embedded project has its own database under its folder.
            stcn = New SqlCeConnection("Data Source = " & sMergeProjectPath & sMergeArray(i) & "\data\project.sdf")
            stcn.Open()
            sSQL = "SELECT * FROM [_HelpPages] WHERE [keywords] Is Not Null"
            cmd = New SqlCeCommand(sSQL, stcn)
            rs = cmd.ExecuteReader()
            Do While rs.Read
                ' Pages of the first project keep their plain id. The others are prefixed
                ' "folder:id", the same form the merged contents XML uses and CreateHTMFile later
                ' splits at the colon.
                If i > 0 Then
                    sPageID = sMergeArray(i) & ":" & rs("id")
                Else
                    sPageID = "" & rs("id")
                End If

                ' Keywords are taken only from pages present in the published tree, matched as the
                ' text Value="id" in the contents XML, ignoring case.
                If InStr(sContentsXML, ("Value=""" & sPageID & """"), CompareMethod.Text) > 0 Then
                    sLabel = rs("keywords")
                    ' A leading comma lets one loop handle the first item too: "alpha, beta"
                    ' becomes ",alpha, beta" and yields "alpha", then " beta", which is trimmed to
                    ' "beta".
                    sLabel = "," & sLabel
                    iStartPos = InStr(sLabel, ",")
                    Do While iStartPos <> 0
                        iEndPos = InStr(iStartPos + 1, sLabel, ",")
                        ' The last item has no comma after it, so it runs to the end of the
                        ' string.
                        If iEndPos = 0 Then iEndPos = Len(sLabel) + 1
                        sKeyword = Mid(sLabel, iStartPos + 1, iEndPos - iStartPos - 1)
                        ' Each keyword is trimmed and cut to 100 characters; blank items such as
                        ' those from ",," are skipped.
                        sKeyword = Left(Trim(sKeyword), 100)
                        If Trim(sKeyword) <> "" Then

                            'Replace Variables in keywords
                            If InStr(sKeyword, "[", CompareMethod.Text) > 0 Then
                                Dim sVarline As String
                                Dim sVarValue As String
                                For y = 1 To UBound(sVarArray, 2)
                                    If sVarArray(1, y) <> "" Then
                                        sVarline = sVarArray(1, y)
                                        sVarValue = sVarArray(2, y)
                                        sKeyword = Replace(sKeyword, "[" & sVarline & "]", sVarValue, 1, -1, CompareMethod.Text)
                                    End If
                                Next
                            End If

                            k = UBound(sKeywordArray, 1) + 1
                            ReDim Preserve sKeywordArray(k)
                            ' Entry form is the keyword, three spaces, then the page id in
                            ' brackets; the loops below and InsertPageNumbers split it back at the
                            ' first "[".
                            sKeywordArray(k) = sKeyword & "   [" & sPageID & "]"
                        End If
                        iStartPos = InStr(iStartPos + 1, sLabel, ",")
                    Loop
                End If
            Loop
            rs.Close()
            cmd.Dispose()
            stcn.Close()
        Next

        'Sort Array
        Array.Sort(sKeywordArray)

        ' Loop through keyword array and add to string
        iLastColumnPos = 0
        ' After Array.Sort the index is laid out as floating columns 365px wide and 1050px high.
        ' iLastColumnPos counts the height used: 50 for the title, 40 for each letter heading and
        ' 17 for each entry.
        sIndexHTML = sIndexHTML & "<div style=""float:left;width:365px;height:1050px;page-break-inside:avoid;"">"
        sIndexHTML = sIndexHTML & "<div style=""font-size:30px;height:50px;"">Index</div>"
        iLastColumnPos = iLastColumnPos + 50
        ' Starts at 1 because sorting ranks the unset element ahead of every string, leaving it at
        ' index 0.
        For k = 1 To UBound(sKeywordArray)
            If sKeywordArray(k) <> "" Then

                sKeyword = sKeywordArray(k)
                iStartPos = InStr(sKeyword, "[")
                ' The keyword text keeps its three trailing spaces, and the duplicate check
                ' against sLastKeyword compares them too.
                sKeyword = Left(sKeywordArray(k), iStartPos - 1)
                sPageID = Mid(sKeywordArray(k), iStartPos + 1, Len(sKeywordArray(k)) - iStartPos - 1)

                ' A column is closed only once its height passes 1010. The title plus 56 entries
                ' is 1002, so a 57th entry still fits and reaches 1019, and the next entry opens a
                ' new column. Each odd-numbered new column carries page-break-after, so two
                ' columns share a printed page.
                If iLastColumnPos > 1010 Then
                    sIndexHTML = sIndexHTML & "</div>"
                    iLastColumnPos = 0
                    iIndexPageCount = iIndexPageCount + 1
                    If iIndexPageCount Mod 2 <> 0 Then
                        sIndexHTML = sIndexHTML & "<div style=""float:left;width:365px;height:1050px;page-break-after:always"">"
                    Else
                        sIndexHTML = sIndexHTML & "<div style=""float:left;width:365px;height:1050px"">"
                    End If
                End If

                ' A letter heading is written when the entry's first character differs from the
                ' previous entry's, ignoring case; sTempLetter starts unset, so the first entry
                ' gets a heading.
                If UCase(Mid(sKeywordArray(k), 1, 1)) <> UCase(sTempLetter) Then
                    sIndexHTML = sIndexHTML & "<div style=""font-family:arial;font-size:15px;font-weight:bold;height:40px;color:#0079c2""><br/>" & UCase(Mid(sKeywordArray(k), 1, 1)) & "</div>"
                    iLastColumnPos = iLastColumnPos + 40
                End If

                ' Takes the page id between the first "[" and the final character: "setup
                ' [help2:p1]" gives "help2:p1".
                iStartPos = InStr(sKeywordArray(k), "[")
                sPageID = Mid(sKeywordArray(k), iStartPos + 1)
                sPageID = Left(sPageID, Len(sPageID) - 1)
                sAnchorWord = "#_Anchor_" & sPageID
                sAnchorWord = ValidateAnchorChars(sAnchorWord)
                ' A repeat of the previous keyword, ignoring case, becomes a comma link inserted
                ' before the last "</div>", which is inside the previous keyword's row. It keeps
                ' its own _Keyword_k id, so InsertPageNumbers draws a separate page number after
                ' it.
                If UCase(sLastKeyword) = UCase(sKeyword) Then
                    sIndexHTML = sIndexHTML.Insert(sIndexHTML.LastIndexOf("</div>"), "<a id=""_Keyword_" & k & """ href=""" & _
                                                    sAnchorWord & """ style=""text-decoration:none;color:#231f20;font-size:9pt;font-weight:lighter;font-family:arial"">&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;,</a>")
                Else
                    sIndexHTML = sIndexHTML & "<div style=""height:17px;""><a id=""_Keyword_" & k & """ href=""" & _
                                                    sAnchorWord & """ style=""text-decoration:none;color:#231f20;font-size:9pt;font-weight:lighter;font-family:arial"">" & _
                                                    sKeyword & "&nbsp;&nbsp;</a></div>"
                End If
                ' The 17px is counted even for an appended comma link, so columns may close before
                ' they are full.
                iLastColumnPos = iLastColumnPos + 17
                sTempLetter = Left(sKeywordArray(k), 1)
            End If
            sLastKeyword = sKeyword
        Next k
        sIndexHTML = sIndexHTML & "</div>"

        Return sIndexHTML
    End Function
    ''' <summary>
    ''' Sets page size, orientation, header and footer heights and render width. It requests
    ''' bookmarks and asks the converter to record the positions of every link, anchor and keyword
    ''' element, which InsertPageNumbers reads after conversion.
    ''' </summary>
    Sub PDFSetup(ByRef PdfConverter As EvoPdf.PdfConverter, ByVal sPageIDArray() As String, ByVal sKeywordArray() As String)
        PdfConverter.LicenseKey = "YOUR_EVOPDF_LICENSE_KEY"
        ' Letter portrait pages; the 70 and 60 header and footer heights reserve the space that
        ' AddPageHeaders fills, and the HTML is laid out at a 1000px viewer width.
        PdfConverter.PdfDocumentOptions.PdfPageSize = PdfPageSize.Letter
        PdfConverter.PdfDocumentOptions.PdfCompressionLevel = PdfCompressionLevel.Normal
        PdfConverter.PdfDocumentOptions.PdfPageOrientation = PdfPageOrientation.Portrait
        PdfConverter.PdfDocumentOptions.AvoidImageBreak = True
        PdfConverter.NavigationTimeout = 300
        PdfConverter.PdfDocumentOptions.ShowHeader = True
        PdfConverter.PdfDocumentOptions.ShowFooter = True
        PdfConverter.PdfHeaderOptions.HeaderHeight = 70
        PdfConverter.PdfFooterOptions.FooterHeight = 60
        PdfConverter.HtmlViewerWidth = 1000

        ' Bookmarks come only from A elements with class "bookmark", which CreateHTMFile writes
        ' for top-level pages that are not headers.
        PdfConverter.PdfBookmarkOptions.HtmlElementSelectors = New String() {"A[class=""bookmark""]"}

        Dim n As Integer
        n = UBound(sPageIDArray, 1)
        Dim k As Integer
        k = UBound(sKeywordArray, 1)
        ' Sized to exactly two ids per page plus one per keyword, counting from UBound because
        ' slot 0 is unused: with n 3 and k 5 there are 11 slots, where 0 to 5 hold link and anchor
        ' pairs and 6 to 10 hold keywords.
        PdfConverter.HtmlElementsMappingOptions.HtmlElementSelectors = New String(2 * n + k - 1) {}

        Dim i As Integer
        i = 0
        Dim j As Integer
        For j = 1 To n
            Dim elementSelector As String
            ' _Link_ ids are the table-of-contents entries written by AddPagetoContents, and
            ' _Anchor_ ids mark the start of each page in CreateHTMFile; both go through
            ' ValidateAnchorChars exactly as the writers do, so selector and element match.
            elementSelector = "#_Link_" & sPageIDArray(j)
            elementSelector = ValidateAnchorChars(elementSelector)
            PdfConverter.HtmlElementsMappingOptions.HtmlElementSelectors(i) = elementSelector
            i = i + 1

            elementSelector = "#_Anchor_" & sPageIDArray(j)
            elementSelector = ValidateAnchorChars(elementSelector)
            PdfConverter.HtmlElementsMappingOptions.HtmlElementSelectors(i) = elementSelector
            i = i + 1
        Next j
        Dim l As Integer
        For l = 1 To k
            Dim elementSelector As String
            ' Keyword ids use the sorted position, the same k that Build_Index gave the link, so
            ' sKeywordArray must not be reordered in between.
            elementSelector = "#_Keyword_" & l
            PdfConverter.HtmlElementsMappingOptions.HtmlElementSelectors(i) = elementSelector
            i = i + 1
        Next l
    End Sub
    ''' <summary>
    ''' Maps characters that break anchor ids or selectors: the colon becomes "_xx_", and space,
    ''' dot, slash, "?" and "=" become "_". "#_Anchor_help2:setup page.htm" gives
    ''' "#_Anchor_help2_xx_setup_page_htm"; a leading "#" is kept, so one function serves hrefs, ids
    ''' and selectors.
    ''' </summary>
    Function ValidateAnchorChars(ByVal sid As String) As String
        ' Anchor reference chars are limited and generally do NOT allow numbers after the colon.
        Dim ssid As String = sid
        ssid = Replace(ssid, ":", "_xx_")
        ssid = Replace(ssid, " ", "_")
        ssid = Replace(ssid, ".", "_")
        ssid = Replace(ssid, "/", "_")
        ssid = Replace(ssid, "?", "_")
        ssid = Replace(ssid, "=", "_")
        Return ssid
    End Function
    ''' <summary>
    ''' Fills the four header and footer HTML outputs from the PDF_HEADERS_AND_FOOTERS page, but
    ''' only when that id is among the published page ids. Otherwise the outputs stay unset, and
    ''' AddPageHeaders then adds no headers.
    ''' </summary>
    Sub GetHeaders(ByRef cn As SqlCeConnection, ByVal sProjectName As String, ByRef sPageIDArray() As String, ByRef sHeaderLeftHTML As String, ByRef sHeaderRightHTML As String, _
                   ByRef sFooterLeftHTML As String, ByRef sFooterRightHTML As String)
        Dim i As Integer
        Dim sBaseURL, sSQL, sHeaderAndFooter As String
        Dim HelpPagesDR As SqlCeDataReader
        Dim HelpPagesCMD As SqlCeCommand
        Dim sHeaderAndFooterUpdate As String
        Dim doc As HtmlDocument

        For i = 1 To UBound(sPageIDArray)
            If UCase(sPageIDArray(i)) = "PDF_HEADERS_AND_FOOTERS" Then
                '''''''''''''''''''''''''''''''''''''''''''''''
                ' Load records from database
                '''''''''''''''''''''''''''''''''''''''''''''''
                sSQL = "Select * from [_HelpPages] where [ID] = '" & sPageIDArray(i) & "'"
                HelpPagesCMD = New SqlCeCommand(sSQL, cn)
                HelpPagesDR = HelpPagesCMD.ExecuteReader
                If HelpPagesDR.Read() Then
                    sHeaderAndFooter = HelpPagesDR("html")
                End If
                HelpPagesDR.Close()
                HelpPagesCMD.Dispose()

                'Check database copy of Template_Help System for updates and convert if needed
                sHeaderAndFooterUpdate = CheckHeaderUpdate(sHeaderAndFooter, cn)
                If sHeaderAndFooterUpdate <> "" Then sHeaderAndFooter = sHeaderAndFooterUpdate

                doc = New HtmlDocument
                ' Parsed with HtmlAgilityPack, and each region's inner HTML is taken by element
                ' id; an id that is not there leaves that output unchanged.
                doc.LoadHtml(sHeaderAndFooter)

                If Not IsNothing(doc.GetElementbyId("header_left")) Then
                    sHeaderLeftHTML = doc.GetElementbyId("header_left").InnerHtml
                End If
                If Not IsNothing(doc.GetElementbyId("header_right")) Then
                    sHeaderRightHTML = doc.GetElementbyId("header_right").InnerHtml
                End If
                If Not IsNothing(doc.GetElementbyId("footer_left")) Then
                    sFooterLeftHTML = doc.GetElementbyId("footer_left").InnerHtml
                End If
                If Not IsNothing(doc.GetElementbyId("footer_right")) Then
                    sFooterRightHTML = doc.GetElementbyId("footer_right").InnerHtml
                End If

                ' Header and footer HTML is rendered on its own by HtmlToPdfElement, so relative
                ' image paths are made absolute: src="images/logo.png" becomes base URL plus
                ' project name plus "/images/logo.png".
                sBaseURL = Request.Url.AbsoluteUri.Substring(0, Request.Url.AbsoluteUri.LastIndexOf("/_engine") + 1) & _
                            sProjectName & "/"
                sHeaderLeftHTML = Replace(sHeaderLeftHTML, "src=""images/", "src=""" & sBaseURL & "images/")
                sHeaderRightHTML = Replace(sHeaderRightHTML, "src=""images/", "src=""" & sBaseURL & "images/")
                sFooterLeftHTML = Replace(sFooterLeftHTML, "src=""images/", "src=""" & sBaseURL & "images/")
                sFooterRightHTML = Replace(sFooterRightHTML, "src=""images/", "src=""" & sBaseURL & "images/")
            End If
        Next
    End Sub
    ''' <summary>
    ''' Detects the older header layout by one exact table tag, ignoring case. When that tag is
    ''' found and the template project folder exists, it copies the template's
    ''' PDF_HEADERS_AND_FOOTERS HTML into this project's database and returns it. In every other
    ''' case it returns an unset string.
    ''' </summary>
    Function CheckHeaderUpdate(ByVal sHTML As String, ByRef cn As SqlCeConnection) As String
        Dim cntemplate As SqlCeConnection
        Dim HelpPagesDR As SqlCeDataReader
        Dim HelpPagesCMD As SqlCeCommand
        Dim sSQL, sProjectsPath, sTemplatePath, sHTMLTemplate As String

        If InStr(sHTML, "<TABLE cellSpacing=4 cellPadding=0 width=""100%"" border=0>", CompareMethod.Text) > 0 Then
            sProjectsPath = _Misc.GetProjectsPath(Request)
            ' Folder of the template project, found by name under the projects path.
            sTemplatePath = sProjectsPath & "template_help system\"
            If Directory.Exists(sTemplatePath) = False Then
                Exit Function
            End If

            cntemplate = New SqlCeConnection("Data Source = " & sTemplatePath & "data\project.sdf")
            cntemplate.Open()

            '''''''''''''''''''''''''''''''''''''''''''''''
            ' Load records from database
            '''''''''''''''''''''''''''''''''''''''''''''''
            sSQL = "Select * from [_HelpPages] where [ID] = 'PDF_HEADERS_AND_FOOTERS'"
            HelpPagesCMD = New SqlCeCommand(sSQL, cntemplate)
            HelpPagesDR = HelpPagesCMD.ExecuteReader
            If HelpPagesDR.Read() Then
                sHTMLTemplate = HelpPagesDR("html")
            End If
            HelpPagesDR.Close()
            HelpPagesCMD.Dispose()

            ' Single quotes are doubled so the template HTML can sit inside the SQL string
            ' literal.
            sHTMLTemplate = Replace(sHTMLTemplate, "'", "''")
            sSQL = "UPDATE [_HelpPages] SET "
            sSQL = sSQL & "[html] = '" & sHTMLTemplate & "' "
            sSQL = sSQL & "WHERE [ID]='PDF_HEADERS_AND_FOOTERS'"
            ' Runs on cn, the current project's connection, so the stored page is replaced and
            ' later publishes no longer contain the old markup unless the template itself does.
            HelpPagesCMD = New SqlCeCommand(sSQL, cn)
            HelpPagesCMD.ExecuteNonQuery()

            HelpPagesCMD.Dispose()
            cntemplate.Close()

            Return sHTMLTemplate
        End If

    End Function
    ''' <summary>
    ''' Runs after conversion in two passes over the positions mapped by PDFSetup. The first pass
    ''' writes each page's number beside its table-of-contents entry. The second writes page numbers
    ''' after each index keyword. Numbers count from the first page found, and each page's
    ''' zero-based index is stored for AddPageHeaders.
    ''' </summary>
    Sub InsertPageNumbers(ByRef pdfConverter As EvoPdf.PdfConverter, ByRef pdfDocument As EvoPdf.Document, ByRef sPageIDArray() As String, _
                          ByRef sPageTypeArray() As String, ByRef iPageNumberArray() As Integer, ByVal sKeywordArray() As String)
        Dim i, j, iPageNumber, iChapterStartPage As Integer
        Dim pdfFont, pdfFont2 As EvoPdf.PdfFont
        Dim sKeyword, sPageID, sAnchorID As String
        Dim keywordmapping, Anchormapping As HtmlElementMapping
        Dim sTempPageID As String

        Dim targetPage As PdfPage
        Dim keywordElementBounds As RectangleF
        Dim keywordPageIndex As Integer
        Dim iTop As Single

        i = UBound(sPageIDArray)
        ' The table-of-contents numbers use a 10-point font; the keyword pass below uses a
        ' 10-pixel font.
        pdfFont2 = pdfDocument.Fonts.Add(New System.Drawing.Font("Arial", 10, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point), True)
        For j = 1 To i
            sPageID = "_Link_" + sPageIDArray(j)
            sTempPageID = "_Anchor_" + sPageIDArray(j)
            sPageID = ValidateAnchorChars(sPageID)
            sTempPageID = ValidateAnchorChars(sTempPageID)
            keywordmapping = pdfConverter.HtmlElementsMappingOptions.HtmlElementsMappingResult.GetElementByHtmlId(sPageID)
            Anchormapping = pdfConverter.HtmlElementsMappingOptions.HtmlElementsMappingResult.GetElementByHtmlId(sTempPageID)

            ' Both the contents link and the page anchor must have been mapped. A page with no
            ' written anchor, such as the header and footer page CreateHTMFile skips, gets no
            ' number and keeps 0 in iPageNumberArray.
            If Not IsNothing(pdfConverter.HtmlElementsMappingOptions.HtmlElementsMappingResult.GetElementByHtmlId(sPageID)) And _
                    Not IsNothing(pdfConverter.HtmlElementsMappingOptions.HtmlElementsMappingResult.GetElementByHtmlId(sTempPageID)) Then
                ' The number is drawn on the page where the contents link's first rectangle lies,
                ' while the number itself comes from the page where the anchor lies.
                targetPage = pdfDocument.Pages(keywordmapping.PdfRectangles(0).PageIndex)
                keywordElementBounds = keywordmapping.PdfRectangles(0).Rectangle
                keywordPageIndex = Anchormapping.PdfRectangles(0).PageIndex

                ' The first numbered page sets the origin, and numbers are relative to it: if the
                ' first anchor is on page index 4, an anchor on index 9 is shown as "6".
                If iChapterStartPage = 0 Then iChapterStartPage = keywordPageIndex
                ' The zero-based PDF page index is stored, not the displayed number;
                ' AddPageHeaders compares page indexes against it.
                iPageNumberArray(j) = keywordPageIndex
                iPageNumber = keywordPageIndex - iChapterStartPage + 1

                '''''''''''''''''''''''''''''''
                iTop = keywordElementBounds.Y
                ' A link box with no height gets a fixed vertical position of 665.
                If keywordElementBounds.Height < 1 Then iTop = 665

                Dim pageNumberText As TextElement = _
                    New TextElement(0, iTop, 540, 9.792, iPageNumber, pdfFont2)
                pageNumberText.TextAlign = HorizontalTextAlign.Right
                pageNumberText.VerticalTextAlign = VerticalTextAlign.Top
                pageNumberText.ForeColor = System.Drawing.Color.Black
                targetPage.AddElement(pageNumberText)

                ''''''''''''''''''''''''
            End If
        Next

        ''''''''''''''''''''
        ' keywords
        ''''''''''''''''''''
        pdfFont = pdfDocument.Fonts.Add(New System.Drawing.Font("Arial", 10, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel), True)

        For j = 1 To UBound(sKeywordArray)

            sKeyword = ""
            sAnchorID = ""
            ' Splits the entry back into the keyword text before "[" and the page id between it
            ' and the final character.
            i = InStr(sKeywordArray(j), "[")
            If i > 0 Then
                sKeyword = sKeywordArray(j)
                sKeyword = Left(sKeywordArray(j), i - 1)
                sAnchorID = Mid(sKeywordArray(j), i + 1, Len(sKeywordArray(j)) - i - 1)
            End If


            sPageID = "_Keyword_" & j
            sAnchorID = "_Anchor_" & sAnchorID
            ' Only the colon and the space are replaced here, and only when a colon is present;
            ' the result equals ValidateAnchorChars' output for ids whose only special characters
            ' are those two.
            If InStr(sAnchorID, ":") > 0 Then
                sAnchorID = Replace(sAnchorID, ":", "_xx_")
                sAnchorID = Replace(sAnchorID, " ", "_")
            End If

            keywordmapping = pdfConverter.HtmlElementsMappingOptions.HtmlElementsMappingResult.GetElementByHtmlId(sPageID)
            Anchormapping = pdfConverter.HtmlElementsMappingOptions.HtmlElementsMappingResult.GetElementByHtmlId(sAnchorID)

            If Not IsNothing(pdfConverter.HtmlElementsMappingOptions.HtmlElementsMappingResult.GetElementByHtmlId(sPageID)) And _
                    Not IsNothing(pdfConverter.HtmlElementsMappingOptions.HtmlElementsMappingResult.GetElementByHtmlId(sAnchorID)) Then
                targetPage = pdfDocument.Pages(keywordmapping.PdfRectangles(0).PageIndex)
                keywordElementBounds = keywordmapping.PdfRectangles(0).Rectangle
                keywordPageIndex = Anchormapping.PdfRectangles(0).PageIndex

                ' Uses the origin set by the first pass, so index and contents numbers agree.
                iPageNumber = keywordPageIndex - iChapterStartPage + 1

                Dim keywordNumberText As TextElement = _
                    New TextElement(keywordElementBounds.X + keywordElementBounds.Width, keywordElementBounds.Y + 1, 100, keywordElementBounds.Height, iPageNumber, pdfFont)
                keywordNumberText.TextAlign = HorizontalTextAlign.Left
                keywordNumberText.VerticalTextAlign = VerticalTextAlign.Top
                keywordNumberText.ForeColor = System.Drawing.Color.Black
                targetPage.AddElement(keywordNumberText)

            End If
        Next
    End Sub
    ''' <summary>
    ''' Builds a header and footer for each PDF page from the first PAGE entry's page up to the
    ''' first FOOTER entry's page. It alternates the left and right variants and fills in variables,
    ''' the chapter name and the relative page number. It depends on iPageNumberArray having been
    ''' filled by InsertPageNumbers.
    ''' </summary>
    Sub AddPageHeaders(ByRef pdfConverter As EvoPdf.PdfConverter, ByRef pdfDocument As EvoPdf.Document, ByRef sPageNameArray() As String, ByRef sPageIDArray() As String, ByRef iPageLevelArray() As Integer, _
                          ByRef sPageTypeArray() As String, ByRef iPageNumberArray() As Integer, ByVal sVarArray As String(,), ByVal sBaseURL As String, ByVal sHeaderLeftHTML As String, _
                          ByVal sHeaderRightHTML As String, ByVal sFooterLeftHTML As String, ByVal sFooterRightHTML As String)
        Dim i, j, iChapterStartPage, iChapterEndPage, tempvalue As Integer
        Dim sFooterText, sHeaderText, sVariable, sValue, sChapter As String
        Dim currentPage As PdfPage
        Dim footerTemplate, headerTemplate As Template
        Dim footerHtmlToPdfElement, headerHtmlToPdfElement As HtmlToPdfElement

        iChapterStartPage = 1
        ' Without a footer section the end defaults to the page count, so every page from the
        ' chapter start to the last gets headers.
        iChapterEndPage = pdfDocument.Pages.Count

        ' Unset strings equal "" in VB, so a project with no header page leaves here without
        ' adding anything.
        If sHeaderLeftHTML = "" And sHeaderRightHTML = "" And sFooterLeftHTML = "" And sFooterRightHTML = "" Then
            Exit Sub
        End If

        ' The start is the PDF page index of the first PAGE entry, and the end page, the first
        ' FOOTER entry's index, is excluded from the loop below.
        For i = 1 To UBound(sPageNameArray)
            If UCase(sPageTypeArray(i)) = "PAGE" Then
                iChapterStartPage = iPageNumberArray(i)
                Exit For
            End If
        Next
        For i = 1 To UBound(sPageNameArray)
            If UCase(sPageTypeArray(i)) = "FOOTER" Then
                iChapterEndPage = iPageNumberArray(i)
                Exit For
            End If
        Next

        ' Replace Variables for next step
        For i = 1 To UBound(sVarArray, 2)
            ' Project variables are replaced once in all four templates; [chapter name] and [page
            ' number] are left for the per-page replacement.
            If sVarArray(1, i) <> "" Then
                sVariable = sVarArray(1, i)
                sValue = sVarArray(2, i)
                sHeaderLeftHTML = Replace(sHeaderLeftHTML, "[" & sVariable & "]", sValue, 1, -1, CompareMethod.Text)
                sHeaderRightHTML = Replace(sHeaderRightHTML, "[" & sVariable & "]", sValue, 1, -1, CompareMethod.Text)
                sFooterLeftHTML = Replace(sFooterLeftHTML, "[" & sVariable & "]", sValue, 1, -1, CompareMethod.Text)
                sFooterRightHTML = Replace(sFooterRightHTML, "[" & sVariable & "]", sValue, 1, -1, CompareMethod.Text)

            End If
        Next


        ' Loops over zero-based page indexes; an odd index takes the right-hand variants and an
        ' even index the left-hand ones.
        For i = iChapterStartPage To iChapterEndPage - 1
            If i Mod 2 <> 0 Then
                sHeaderText = sHeaderRightHTML
                sFooterText = sFooterRightHTML
            Else
                sHeaderText = sHeaderLeftHTML
                sFooterText = sFooterLeftHTML
            End If
            ' The chapter name comes from the top-level PAGE entry whose anchor begins on exactly
            ' this page; when none does, sChapter keeps its earlier value, so a chapter's name
            ' carries across its following pages.
            For j = 1 To UBound(sPageNameArray)
                If iPageNumberArray(j) = i And iPageLevelArray(j) = 1 And UCase(sPageTypeArray(j)) = "PAGE" Then
                    sChapter = sPageNameArray(j)
                    Exit For
                End If
            Next

            If i < UBound(sPageNameArray) Then
                ' Progress moves from 10 to 90: with an end page of 40 and i of 20 it reports 10 +
                ' 40 = 50%.
                tempvalue = 80 / iChapterEndPage * i
                ShowProgress_PDF(sPageNameArray(i), 10 + tempvalue)
            End If

            sHeaderText = Replace(sHeaderText, "[chapter name]", sChapter, 1, -1, CompareMethod.Text)
            ' Same numbering as InsertPageNumbers: with start 4 and i 9 the header shows "6". The
            ' string-minus-integer expression relies on VB's implicit conversion.
            sHeaderText = Replace(sHeaderText, "[page number]", i.ToString() - iChapterStartPage + 1)

            sFooterText = Replace(sFooterText, "[chapter name]", sChapter, 1, -1, CompareMethod.Text)
            sFooterText = Replace(sFooterText, "[page number]", i.ToString() - iChapterStartPage + 1)

            ''create page header
            headerTemplate = pdfDocument.Templates.AddNewTemplate(600, pdfConverter.PdfHeaderOptions.HeaderHeight)
            headerHtmlToPdfElement = New HtmlToPdfElement(sHeaderText, sBaseURL)
            headerTemplate.AddElement(headerHtmlToPdfElement)

            ''create page footer
            footerTemplate = pdfDocument.Templates.AddNewTemplate(600, pdfConverter.PdfFooterOptions.FooterHeight)
            footerHtmlToPdfElement = New HtmlToPdfElement(sFooterText, sBaseURL)
            footerTemplate.AddElement(footerHtmlToPdfElement)

            ' The templates are assigned to this page only.
            currentPage = pdfDocument.Pages(i)
            currentPage.Header = headerTemplate
            currentPage.Footer = footerTemplate

            headerTemplate = Nothing
            footerTemplate = Nothing
        Next

    End Sub
    ''' <summary>
    ''' For each page id starting "external:", captures a screenshot of the URL into
    ''' images\_temp_pdfN.jpg, where N is the page's array index, which CreateHTMFile uses in its
    ''' image link.
    ''' </summary>
    Sub CreateExternalImages(ByVal sProjectName As String, ByVal sProjectPath As String, ByVal sPageIDArray() As String)

        ' Every error, whatever its number, resumes at the statement after the one that failed, so
        ' a failed capture leaves that image missing and the loop goes on.
        On Error GoTo cmdButton_Error

        Dim iCountImages As Integer
        Dim sPageID As String
        Dim imageConverter As ImgConverter

        For iCountImages = 1 To UBound(sPageIDArray)
            'this page is an external link: save a picture of the site
            If UCase(Left(sPageIDArray(iCountImages), 9)) = "EXTERNAL:" Then
                ' The URL is everything after the nine-character "external:" prefix.
                sPageID = Mid(sPageIDArray(iCountImages), 10)
                imageConverter = New ImgConverter()
                imageConverter.LicenseKey = "YOUR_EVOPDF_LICENSE_KEY"
                imageConverter.SaveImageFromUrlToFile(sPageID, ImageFormat.Jpeg, sProjectPath & "images\" & "_temp_pdf" & iCountImages & ".jpg")
            End If

        Next iCountImages

        Exit Sub

cmdButton_Error:

        If Err.Number = 5 Then
            Resume Next
        End If
        Resume Next

    End Sub
    ''' <summary>
    ''' Builds one HTML document from every page in array order. Each page's HTML is fetched from
    ''' its own project database and then goes through variables, conditional content and link
    ''' conversion. The page then gets an anchor and, where needed, a bookmark and a page break. The
    ''' contents, title and index placeholders are filled last, and the result is written as the
    ''' file the chosen output type needs.
    ''' </summary>
    Sub CreateHTMFile(ByVal sProjectName As String, ByVal sContentsXML As String, ByVal sPageNameArray As String(), ByVal sPageIDArray As String(), ByVal iPageLevelArray As Integer(), _
                            ByVal sPageTypeArray As String(), ByVal sVarArray As String(,), ByVal sIndexHTML As String, ByRef cn As SqlCeConnection, ByVal sType As String)
        Dim j As Integer
        Dim iChapterNumber, iLength As Integer
        Dim sPageID As String
        Dim sPageName As String
        Dim sAnchorWord, sAnchorPages, sSkin, sLabel As String
        Dim sPageContentsHTML As String
        Dim sPageKeywords, sMergeProjectName, sMergeProjectPath, sPageType, sWordKeywords, sTempLetter, sKeywords As String
        Dim cnmerge As SqlCeConnection
        Dim iStartPos, iEndPos As Integer
        Dim sPageVarArray As String(,) = New String(2, 1) {}
        Dim sHTMLWord As String
        Dim sProjectsPath, sProjectPath, sPageTitle_pdf, sValue, sVariable, sPagesHTML, sBaseHTML As String
        Dim sw As StreamWriter
        Dim sHTMLFileName As String
        Dim sPublishFolder As String
        ' The user name is passed to InsertConditionalContent for every page.
        Dim sUserName As String = Session(sProjectName & "_username")

        ' Starts the second progress bar; later steps update it through ShowProgress with a
        ' fraction from 0 to 1.
        ShowProgress_Start()
        ShowProgress("Creating HTML File...", 0.1)

        sProjectsPath = _Misc.GetProjectsPath(Request)
        sProjectPath = sProjectsPath & sProjectName & "\"
        ' The title from the query string fills the [pdf title] placeholder.
        sPageTitle_pdf = Request.QueryString("pdftitle")
        ' The file name is relative to the project folder.
        If UCase(sType) = "WORD" Then
            sHTMLFileName = "WordManual.doc"
        ElseIf UCase(sType) = "SINGLEHTMLFILE" Then
            sPublishFolder = GetPublishFolder(sProjectPath)
            sHTMLFileName = sPublishFolder & "\default.htm"
        Else
            sHTMLFileName = "_temp_pdf.htm"
        End If

        sSkin = Session(sProjectName & "_skin")

        iLength = UBound(sPageNameArray)

        For j = 1 To UBound(sPageNameArray)
            sPageID = sPageIDArray(j)
            sPageName = sPageNameArray(j)
            sPageType = sPageTypeArray(j)
            sWordKeywords = ""
            ' The header and footer definition page is never written into the body; GetHeaders
            ' reads it instead.
            If UCase(sPageID) <> "PDF_HEADERS_AND_FOOTERS" Then

                'this page is an external link then create an anchor tag
                If UCase(Left(sPageIDArray(j), 9)) = "EXTERNAL:" Then
                    ' An external page becomes a full-width screenshot linked to the site; the
                    ' image name uses j, the same index CreateExternalImages used.
                    sValue = Mid(sPageIDArray(j), 10)
                    ' Create link to visit the external site and add image that was generated by the thumbnail creator

                    sPageContentsHTML = "<a href=""" & sValue & """ target=""_blank""><img style=""width:100%"" src=""images/_temp_pdf" & j & ".jpg"" border=""0""/></a>"

                ElseIf InStr(sPageIDArray(j), ":") > 0 Then
                    ' Merged page ids have the form "folder:pageid": sMergeProjectPath receives
                    ' the folder before the colon and sMergeProjectName the page id after it.
                    sMergeProjectName = Mid(sPageIDArray(j), InStr(sPageIDArray(j), ":") + 1)
                    sMergeProjectPath = Mid(sPageIDArray(j), 1, InStr(sPageIDArray(j), ":") - 1)

                    cnmerge = New SqlCeConnection("Data Source = " & sProjectsPath & sMergeProjectPath & "\data\project.sdf")
                    cnmerge.Open()
                    ' Argument order matters here. sPageType is passed as the region,
                    ' sWordKeywords receives the page's type column, and sPageKeywords receives
                    ' its keywords.
                    sPageContentsHTML = GetPDFPage(sMergeProjectPath, sProjectsPath, sMergeProjectName, sPageType, sWordKeywords, sPageKeywords, cnmerge, iPageLevelArray(j), j, sContentsXML)

                    ' Variables are read from the embedded project's database and assigned to
                    ' sVarArray, which the later steps of this iteration and the following
                    ' iterations read.
                    sVarArray = _Vars.GetVariableValues(sPageContentsHTML, sProjectPath, sSkin, Session, Application, False, True, "dynamic", False, cnmerge, Request, "")
                    For v = 1 To UBound(sVarArray, 2)
                        If sVarArray(1, v) <> "" Then
                            sVariable = sVarArray(1, v)
                            sValue = sVarArray(2, v)
                            sPageContentsHTML = Replace(sPageContentsHTML, "[" & sVariable & "]", sValue, 1, -1, CompareMethod.Text)
                        End If
                    Next

                    ' Replace Local URLS with Mergeproject URLs
                    If UCase(sType) = "PDF" Then
                        ' PDF only: image paths point one level up into the embedded project's
                        ' images folder, because the temporary HTML sits in the main project
                        ' folder.
                        sPageContentsHTML = ConvertPDFMergeURLs(sPageContentsHTML, sMergeProjectPath)
                    End If

                    cnmerge.Close()

                Else
                    sPageContentsHTML = GetPDFPage(sProjectName, sProjectsPath, sPageID, sPageType, sWordKeywords, sPageKeywords, cn, iPageLevelArray(j), j, sContentsXML)
                End If

                ' Localised label that AddPagetoContents puts before the chapter number.
                sLabel = _Vars.GetTranslationValue(sProjectPath, "Chapter", "Chapter", cn)
                ' Only PAGE and FOOTER entries get contents rows. iChapterNumber is passed by
                ' reference, so chapter numbering runs across calls.
                If UCase(sPageTypeArray(j)) = "PAGE" Or UCase(sPageTypeArray(j)) = "FOOTER" Then
                    sAnchorPages = AddPagetoContents(sAnchorPages, sPageID, sPageName, iPageLevelArray(j), iChapterNumber, j, sType, sLabel)
                End If

                ShowProgress("Adding Page: " & sPageID & "...", j / iLength)

                ' Word only: each keyword goes into a hidden 1pt white span at the top of the page
                ' and into a row of the Index.doc table. Keywords "a,b" give "-a-,-b-," and two
                ' rows pairing "-a-" with "a" and "-b-" with "b".
                If UCase(sType) = "WORD" And sPageKeywords <> "" Then
                    sPageKeywords = "," & sPageKeywords
                    sKeywords = ""
                    iStartPos = InStr(sPageKeywords, ",")
                    Do While iStartPos <> 0
                        iEndPos = InStr(iStartPos + 1, sPageKeywords, ",")
                        If iEndPos = 0 Then iEndPos = Len(sPageKeywords) + 1
                        sTempLetter = Mid(sPageKeywords, iStartPos + 1, iEndPos - iStartPos - 1)
                        sTempLetter = Left(sTempLetter, 100)
                        sKeywords = sKeywords & "-" & sTempLetter & "-,"
                        sPagesHTML = sPagesHTML & "<tr><td>-" & sTempLetter & "-</td><td>" & sTempLetter & "</td></tr>"
                        iStartPos = InStr(iStartPos + 1, sPageKeywords, ",")
                    Loop
                    sPageContentsHTML = "<span style=""font-size:1pt;color:white"">" & sKeywords & "</span>" & sPageContentsHTML
                End If

                ' External pages pass "_external" to AddPageHeader in place of the type value.
                If UCase(Left(sPageIDArray(j), 9)) = "EXTERNAL:" Then
                    sWordKeywords = "_external"
                End If
                sPageContentsHTML = _Page.AddPageHeader(sPageContentsHTML, cn, sWordKeywords, "false")

                ' Check if Merge Project Page. If so, replace the HREF addresses pointing back to Page Index with Internal Page Anchors
                If InStr(sPageID, ":") > 0 Then
                    ' In embedded pages, links back to default.aspx?pageid= become in-document
                    ' anchors, so href="default.aspx?pageid=p2" becomes
                    ' href="#_Anchor_folder_xx_p2", the same form ValidateAnchorChars gives; the
                    ' final 1 asks for a text comparison.
                    sPageContentsHTML = Replace(sPageContentsHTML, "href=""default.aspx?pageid=", "href=""#_Anchor_" & sMergeProjectPath & "_xx_", 1, -1, 1)
                End If

                ' Add Variables
                For v = 1 To UBound(sVarArray, 2)
                    If sVarArray(1, v) <> "" Then
                        sVariable = sVarArray(1, v)
                        sValue = sVarArray(2, v)

                        ' added for the contents page variable
                        Dim sEncodedValue As String
                        ' Values are HTML-encoded only for the contents XML, which is markup, and
                        ' go into the page HTML as they are.
                        sEncodedValue = Server.HtmlEncode(sValue)
                        sContentsXML = Replace(sContentsXML, "[" & sVariable & "]", sEncodedValue, 1, -1, CompareMethod.Text)
                        sPageContentsHTML = Replace(sPageContentsHTML, "[" & sVariable & "]", sValue, 1, -1, CompareMethod.Text)
                    End If
                Next
                If UCase(sType) = "WORD" Then
                    ' Word output gets plain page lists in place of icon lists.
                    sPageContentsHTML = Replace(sPageContentsHTML, "[sibling icon list]", "[sibling page list]", 1, -1, CompareMethod.Text)
                    sPageContentsHTML = Replace(sPageContentsHTML, "[child icon list]", "[child page list]", 1, -1, CompareMethod.Text)
                End If

                'Add heading tags for each page properties for word only
                sPageVarArray = _Vars.GetPageVariableValues(sPageContentsHTML, sProjectName, sProjectPath, sPageID, sPageName, sContentsXML, Session, "pdf", cn, Request)
                ' Page-level variables; for Word, the "page name" value is wrapped in a heading
                ' chosen by page level.
                For v = 1 To UBound(sPageVarArray, 2)
                    If sPageVarArray(1, v) <> "" Then
                        sVariable = sPageVarArray(1, v)
                        sValue = sPageVarArray(2, v)
                        sValue = AddHeadingTagForWord(sVariable, sValue, iPageLevelArray(j), sType)
                        sPageContentsHTML = Replace(sPageContentsHTML, "[" & sVariable & "]", sValue, 1, -1, CompareMethod.Text)
                    End If
                Next

                ' Insert Conditional Content and convert PDF links to anchors
                sPageContentsHTML = _Page.InsertConditionalContent(sProjectPath, sPageContentsHTML, sSkin, sUserName, cn)
                sPageContentsHTML = _Page.ConvertPDFLinksToAnchors(sPageContentsHTML, sPageID)

                ' Remove popup targets for PDF
                sPageContentsHTML = Replace(sPageContentsHTML, "target=""_ClickPopup""", "", 1, -1, CompareMethod.Text)
                ' Popup targets are removed so these links act as ordinary links in the static
                ' output.
                sPageContentsHTML = Replace(sPageContentsHTML, "target=""_MouseoverPopup_Custom""", "", 1, -1, CompareMethod.Text)
                sPageContentsHTML = Replace(sPageContentsHTML, "target=""_MouseoverPopup""", "", 1, -1, CompareMethod.Text)

                ' Add anchor
                sAnchorWord = "_Anchor_" & sPageID
                ' Uses the same id transformation as PDFSetup and the index hrefs; the &nbsp;
                ' gives the anchor content, so it has a box the converter can map.
                sAnchorWord = ValidateAnchorChars(sAnchorWord)
                sPageContentsHTML = "<a id=""" & sAnchorWord & """ name=""" & sAnchorWord & """>&nbsp;</a>" & sPageContentsHTML

                ' sBaseHTML is still empty for the first page written, so that page gets neither a
                ' bookmark nor a leading page break.
                If sBaseHTML <> "" Then

                    'Write bookmark for top level pages that are not headers
                    If UCase(sPageType) <> "HEADER" And iPageLevelArray(j) = 1 Then
                        ' A hidden 1px link with class "bookmark" matches PDFSetup's bookmark
                        ' selector, so each top-level page that is not a header adds one outline
                        ' entry.
                        sPageContentsHTML = "<div style=""width:1px;height:1px;overflow:hidden""><a class=""bookmark"">" & sPageName & "</a></div>" & _
                                             sPageContentsHTML
                    End If
                    ' A page break goes before headers, footers and top-level pages, or before
                    ' every page when topicnewpage is TRUE.
                    If (UCase(sPageType) = "HEADER" Or UCase(sPageType) = "FOOTER" Or iPageLevelArray(j) = 1 Or UCase(Request.QueryString("topicnewpage")) = "TRUE") And j > 1 Then
                        sPageContentsHTML = "<p style=""page-break-before:always""></p><br/>" & sPageContentsHTML
                    End If

                End If

                sBaseHTML = sBaseHTML & sPageContentsHTML

            End If


        Next j


        ' The XHTML wrapper is built only after all pages have been added.
        sHTMLWord = "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf & vbCrLf

        sHTMLWord &= "<html><head>"
        sHTMLWord &= "<title>" & sProjectName & "</title>"

        If UCase(sType) = "WORD" Then
            ' Word output inlines all the CSS, so the .doc carries its own styles.
            sHTMLWord &= StylesforWord(sProjectName, sSkin)

        ElseIf UCase(sType) = "SINGLEHTMLFILE" Then
            ' Single-file output links to the copies that CreatePDF places beside default.htm.
            sHTMLWord &= "<link href=""AppStyles.css"" type=""text/css"" rel=""stylesheet""/>"
            sHTMLWord &= "<link href=""TableLayoutCss.css"" type=""text/css"" rel=""stylesheet""/>"
            sHTMLWord &= "<link href=""pagestyles.css"" type=""text/css"" rel=""stylesheet""/>"
            sHTMLWord &= "<link href=""style_" & sSkin & ".css"" type=""text/css"" rel=""stylesheet""/>"
        Else
            ' PDF output links relative to the project folder with the engine one level up, and
            ' images are capped at 750px.
            sHTMLWord &= "<link href=""../_engine/appstyles.css"" type=""text/css"" rel=""stylesheet""/>"
            sHTMLWord &= "<link href=""../_engine/TableLayoutCss.css"" type=""text/css"" rel=""stylesheet""/>"
            sHTMLWord &= "<link href=""pagestyles.css"" type=""text/css"" rel=""stylesheet""/>"
            sHTMLWord &= "<link href=""style_" & sSkin & ".css"" type=""text/css"" rel=""stylesheet""/>"
            sHTMLWord &= "<style>img {max-width:750px}</style>"
        End If


        sHTMLWord &= "</head>"
        sHTMLWord &= "<body class=""PDF_Body"">"

        sBaseHTML = sHTMLWord & sBaseHTML & "</body></html>"


        ' Placeholders are replaced after the whole document is assembled and ignore case, so the
        ' "[PDF INDEX]" that GetPDFPage writes for the index page matches "[pdf index]".
        sBaseHTML = Replace(sBaseHTML, "[Table of Contents]", "<span class=""PDFContentsContainer"">" & sAnchorPages & "</span>", 1, -1, CompareMethod.Text)
        sBaseHTML = Replace(sBaseHTML, "[pdf title]", sPageTitle_pdf, 1, -1, CompareMethod.Text)
        sBaseHTML = Replace(sBaseHTML, "[pdf index]", sIndexHTML, 1, -1, CompareMethod.Text)

        ' Save file
        If UCase(sType) = "SINGLEHTMLFILE" Then
            ' For single-file output the publish folder is deleted with its contents and
            ' recreated, so nothing from an earlier run remains; CreatePDF copies images and
            ' styles into it after this.
            If Directory.Exists(sProjectPath & sPublishFolder) Then
                Directory.Delete(sProjectPath & sPublishFolder, True)
            End If
            Directory.CreateDirectory(sProjectPath & sPublishFolder)
        Else
            If File.Exists(sProjectPath & sHTMLFileName) Then
                File.Delete(sProjectPath & sHTMLFileName)
            End If
        End If
        ' Writes UTF-8 and replaces any existing file.
        sw = New StreamWriter(sProjectPath & sHTMLFileName, False, Encoding.UTF8)
        sw.Write(sBaseHTML)
        sw.Close()
        If UCase(sType) = "WORD" Then
            ' Index.doc holds the two-column table of "-keyword-" markers and their keywords.
            sHTMLWord = "<html><body><table>" & sPagesHTML & "</table></body></html>"
            sw = New StreamWriter(sProjectPath & "Index.doc", False, Encoding.UTF8)
            sw.Write(sHTMLWord)
            sw.Close()
        End If

    End Sub
    ''' <summary>
    ''' Returns the publishfolder query value only when it resolves to a folder strictly inside the
    ''' project folder, and throws otherwise. "out" resolves to "...\proj\out\" and is accepted;
    ''' "..\other" lands outside and an empty value resolves to the project folder itself, so both
    ''' are rejected.
    ''' </summary>
    Private Function GetPublishFolder(ByVal sProjectPath As String) As String
        Dim sFolder As String = Request.QueryString("publishfolder")
        Dim sBase As String = Path.GetFullPath(sProjectPath)
        ' A trailing separator on the base stops a sibling such as "...\proj2\" from passing as
        ' inside "...\proj".
        If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then sBase &= Path.DirectorySeparatorChar
        Dim sTarget As String = Path.GetFullPath(sProjectPath & sFolder & "\")
        If Not sTarget.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) OrElse sTarget.Length <= sBase.Length Then
            Throw New ArgumentException("The publish folder must be inside the project folder.")
        End If
        Return sFolder
    End Function
    ''' <summary>
    ''' Only for Word and only for the "page name" variable: level 1 gives h1, level 2 gives h2, and
    ''' any other level gives h3. Every other value comes back unchanged.
    ''' </summary>
    Function AddHeadingTagForWord(ByVal sVarName As String, ByVal sVarValue As String, ByVal iPageLevel As Integer, ByVal sType As String) As String
        'add heading tags for word for each page
        If UCase(sType) = "WORD" And UCase(sVarName) = "PAGE NAME" Then
            If iPageLevel = 1 Then
                sVarValue = "<h1>" & sVarValue & "</h1>"
            ElseIf iPageLevel = 2 Then
                sVarValue = "<h2>" & sVarValue & "</h2>"
            Else
                sVarValue = "<h3>" & sVarValue & "</h3>"
            End If
        End If
        Return sVarValue
    End Function
    ''' <summary>
    ''' Reads four style sheets in this order: the engine's appstyles, its TableLayoutCss, the
    ''' project's pagestyles, then the skin's sheet. They are returned as one style block, so later
    ''' sheets win ties under the normal CSS cascade.
    ''' </summary>
    Function StylesforWord(ByVal sProjectName As String, ByVal sSkin As String) As String
        Dim sr As StreamReader
        Dim sPageStyles As String = ""
        Dim sProjectPath, sProjectsPath As String

        sProjectsPath = _Misc.GetProjectsPath(Request)
        sProjectPath = sProjectsPath & sProjectName & "\"

        'Add Styles Sheets inline
        sr = New StreamReader(sProjectsPath & "_engine\appstyles.css")
        sPageStyles = sPageStyles & sr.ReadToEnd()
        sr.Close()
        sr = New StreamReader(sProjectsPath & "_engine\TableLayoutCss.css")
        sPageStyles = sPageStyles & sr.ReadToEnd()
        sr.Close()
        sr = New StreamReader(sProjectPath & "pagestyles.css")
        sPageStyles = sPageStyles & sr.ReadToEnd()
        sr.Close()
        sr = New StreamReader(sProjectPath & "style_" & sSkin & ".css")
        sPageStyles = sPageStyles & sr.ReadToEnd()
        sr.Close()
        Return "<style>" & sPageStyles & "</style>"
    End Function
    ''' <summary>
    ''' Rewrites relative "images/" references in src attributes, background-image styles and
    ''' background attributes, in the quoting forms listed, to "../&lt;project&gt;/images/";
    ''' src="images/a.png" becomes src="../help2/images/a.png". Other forms are left as they are.
    ''' </summary>
    Function ConvertPDFMergeURLs(ByVal sHTML As String, ByVal sMergeProjectName As String) As String
        Dim sResultsHTML As String

        sResultsHTML = sHTML
        sResultsHTML = Replace(sResultsHTML, " src=""images/", " src=""../" & sMergeProjectName & "/images/", 1, -1, CompareMethod.Text)
        sResultsHTML = Replace(sResultsHTML, " src='images/", " src='../" & sMergeProjectName & "/images/", 1, -1, CompareMethod.Text)
        sResultsHTML = Replace(sResultsHTML, "background-image:url(images/", " background-image:url(../" & sMergeProjectName & "/images/", 1, -1, CompareMethod.Text)
        sResultsHTML = Replace(sResultsHTML, "background-image: url(images/", " background-image: url(../" & sMergeProjectName & "/images/", 1, -1, CompareMethod.Text)
        sResultsHTML = Replace(sResultsHTML, " background=""images/", " background=""../" & sMergeProjectName & "/images/", 1, -1, CompareMethod.Text)
        sResultsHTML = Replace(sResultsHTML, " background=images/", " background=../" & sMergeProjectName & "/images/", 1, -1, CompareMethod.Text)
        sResultsHTML = Replace(sResultsHTML, " background='images/", " background='../" & sMergeProjectName & "/images/", 1, -1, CompareMethod.Text)
        Return sResultsHTML
    End Function
    ''' <summary>
    ''' Appends one contents row for a page. The row's link has id _Link_&lt;id&gt; and points to
    ''' #_Anchor_&lt;id&gt;, so PDFSetup can map it and InsertPageNumbers can draw the page number
    ''' on its line.
    ''' </summary>
    Function AddPagetoContents(ByVal sContentsHTML As String, ByVal sPageID As String, ByVal sPageName As String, ByVal iDepth As Integer, ByRef iChapterNumber As Integer, _
                                   ByVal iPageIndex As Integer, ByVal sType As String, ByVal sChapterLabel As String) As String

        Dim sPageContentsHTML As String
        Dim sAnchorWord, sAnchorword2 As String
        Dim iLevelValue As Integer

        sAnchorWord = "_Link_" & sPageID
        sAnchorword2 = "#_Anchor_" & sPageID
        sAnchorWord = ValidateAnchorChars(sAnchorWord)
        sAnchorword2 = ValidateAnchorChars(sAnchorword2)

        ' A top-level page increments the shared chapter number and reads, for example, "Chapter
        ' 3: Setup".
        If iDepth = 1 Then
            iChapterNumber = iChapterNumber + 1
            sPageContentsHTML = sPageContentsHTML & "<table border=""0"" cellpadding=""0"" cellspacing=""0"" style=""padding-top:25px;width:100%""><tr>"
            sPageContentsHTML = sPageContentsHTML & "<td nowrap=""nowrap"" style=""padding-right:12px""><a id=""" & sAnchorWord & """ href=""" & sAnchorword2 & """ class=""PDF_Contents_Chaptername"">" & _
                sChapterLabel & " " & iChapterNumber & ": " & sPageName & "</a></td>"
            If UCase(sType) = "PDF" Then
                ' PDF only: a dotted leader cell, then an empty 30px cell where InsertPageNumbers
                ' draws the number.
                sPageContentsHTML = sPageContentsHTML & "<td style=""width:100%;background-image:url(../_engine/images/pdf_dot.gif);background-position:right top;""></td>"
                sPageContentsHTML = sPageContentsHTML & "<td style=""width:30px;padding-left:5px;font-size:10px"" align=""right"" class=""PDF_Contents_Chaptername"">&nbsp;&nbsp;&nbsp;&nbsp;</td>"
            End If
            sPageContentsHTML = sPageContentsHTML & "</tr></table>"
        Else
            ' Indentation is 10px per level from level 3 on: level 2 gives 0px, level 3 gives 30px
            ' and level 4 gives 40px.
            If iDepth > 2 Then
                iLevelValue = 10 * iDepth
            Else
                iLevelValue = 0
            End If

            'Write sub pages, headers, footers
            sPageContentsHTML = sPageContentsHTML & "<table border=""0"" cellpadding=""0"" cellspacing=""0"" style=""padding-top:5px;width:100%""><tr>"
            sPageContentsHTML = sPageContentsHTML & "<td class=""PDF_Contents_Pagename"" nowrap=""nowrap"" style=""padding-right:12px;padding-left:" & iLevelValue & "px""><a id=""" & sAnchorWord & """ href=""" & sAnchorword2 & """ class=""PDF_Contents_Pagename"">" & sPageName & "</a></td>"
            If UCase(sType) = "PDF" Then
                sPageContentsHTML = sPageContentsHTML & "<td style=""width:100%;background-image:url(../_engine/images/pdf_dot.gif);background-position:right top;""></td>"
                sPageContentsHTML = sPageContentsHTML & "<td style=""width:30px;padding-left:5px;font-size:10px"" align=""right"" class=""PDF_Contents_Pagename"">&nbsp;&nbsp;&nbsp;&nbsp;</td>"
            End If
            sPageContentsHTML = sPageContentsHTML & "</tr></table>"
        End If

        sContentsHTML = sContentsHTML & sPageContentsHTML
        Return sContentsHTML
    End Function
    ''' <summary>
    ''' Reads one page's HTML, type and keywords from the given connection. It expands embedded
    ''' "[page:" references and hides dataset search and detail tables. Body pages are wrapped in a
    ''' fixed-width box. The type and keywords are passed back by reference.
    ''' </summary>
    Function GetPDFPage(ByVal sProjectName As String, ByVal sProjectsPath As String, ByVal sPageID As String, ByVal sPageRegion As String, _
                        ByRef sPageType As String, ByRef sKeywords As String, ByRef cn As SqlCeConnection, ByVal iDepth As Integer, ByVal iArrayIndex As Integer, ByVal sContentsXML As String) As String

        Dim sSQL, sResultsHTML As String
        Dim HelpPagesCMD As SqlCeCommand
        Dim HelpPagesDR As SqlCeDataReader

        ' Get Page HTML from database
        sSQL = "Select * from [_HelpPages] where [ID] = @id"
        HelpPagesCMD = New SqlCeCommand(sSQL, cn)
        ' Prefixing "" turns a null id into an empty string before it becomes the parameter.
        HelpPagesCMD.Parameters.AddWithValue("@id", "" & sPageID)
        HelpPagesDR = HelpPagesCMD.ExecuteReader
        ' With no matching row, the result stays unset, the checks below find nothing, and the
        ' unset string is returned.
        If HelpPagesDR.Read() Then
            sResultsHTML = HelpPagesDR("html")
            sPageType = "" & HelpPagesDR("type")
            sKeywords = "" & HelpPagesDR("keywords")
        Else
            GetPDFPage = ""
        End If
        HelpPagesDR.Close()
        HelpPagesCMD.Dispose()

        ' The index page is replaced by a placeholder that CreateHTMFile fills with the index
        ' HTML.
        If UCase(sPageID) = "PDF_INDEX" Then sResultsHTML = "[PDF INDEX]"

        If InStr(sResultsHTML, "[page:", CompareMethod.Text) > 0 Then
            ' Insert Pages within pages
            sResultsHTML = _Contents_Functions.getEmbeddedPages(sResultsHTML, sProjectName, sProjectsPath, sContentsXML, cn, Request, Session)
        End If

        If InStr(sResultsHTML, "id=""tbldataset_find""", CompareMethod.Text) > 0 Then
            sResultsHTML = _Page.SetTagAttribute(sResultsHTML, "table", "tbldataset_find", "style", "display:none")
        End If
        If InStr(sResultsHTML, "id=""tbldataset_detail""", CompareMethod.Text) > 0 Then
            sResultsHTML = _Page.SetTagAttribute(sResultsHTML, "table", "tbldataset_detail", "style", "display:none")
        End If

        ' Only body pages are clipped to a 770px-wide box; headers and footers are not wrapped.
        If UCase(sPageRegion) = "PAGE" Then sResultsHTML = "<div style=""width:770px;overflow:hidden"">" & sResultsHTML & "</div>"

        GetPDFPage = sResultsHTML

    End Function
    ''' <summary>
    ''' Response.Buffer with Flush sends the bar markup at once. The divProgress and imgProgress ids
    ''' written here are the elements ShowProgress updates.
    ''' </summary>
    Sub ShowProgress_Start()
        Response.Buffer = True
        Response.Write("<table cellpadding=""0"" cellspacing=""40"" style=""width:100%""><tr>" & _
                       "<td align=""center""><div id='divProgress' style='width:400px;padding-bottom:2px;text-align:left;font-family:arial;font-size:8pt'></div>" & _
                       "<div style='text-align:left;padding-left:1px;background-image:url(images/progress_back.gif);width:400px'>" & _
                       "<img id='imgProgress' src='images/progress_front.gif' style='width:10px;height:13px'/>" & _
                       "<img id='imgProgress_complete' src='images/progress_front.gif' style='width:398px;height:13px;display:none'/>" & _
                       "</div></td></tr></table>")
        Response.Flush()
    End Sub
    Sub ShowProgress_PDF(ByVal sLabel As String, ByVal ipercent As Integer)
        ' Maps a percentage onto the 600px bar: 50 gives 300px.
        Dim intprogress As Integer = ipercent * 600 / 100

        ' A call with 0 creates the bar and sets the wait cursor. Later calls only send scripts
        ' that look those elements up, so the 0 call has to come first.
        If ipercent = 0 Then
            Response.Write("<div style='top:80px;left:70px;position:absolute;'>" & _
                                 "<div id='divPDFProgressLabel' style='font-family:arial;padding-bottom:2px; font-size:10pt'>" & _
                                 sLabel & _
                                 "</div>" & _
                                "<div style='width:600px;height:20px;border:1px solid #888888;padding:2px'>" & _
                                     "<div id='divPDFProgress' style='background-color:#888888; width:" & intprogress & "px;height:20px'></div>" & _
                                "</div>" & _
                            "</div>" & _
                            "<script>document.body.style.cursor = 'wait';</script>")
            Response.Flush()
        Else
            Response.Write("<script>document.getElementById('divPDFProgress').style.width='" & intprogress & "px'; document.getElementById('divPDFProgressLabel').innerHTML='" & sLabel & "'; </script>")
            ' 100% also restores the normal cursor.
            If ipercent = 100 Then
                Response.Write("<script>document.body.style.cursor = 'default';</script>")
            End If
            Response.Flush()
        End If
    End Sub
    ''' <summary>
    ''' Fills the five page arrays in step, each from the next free index. Header nodes come before
    ''' the "(Help Pages)" node of the manual-page tree, followed by every node of the filtered
    ''' contents XML as a page, then the footer nodes after that marker. iPageNumberArray grows with
    ''' them but stays 0 until InsertPageNumbers fills it.
    ''' </summary>
    Sub GetPDFPages(ByVal sProjectName As String, ByVal sProjectPath As String, ByVal sFilterPageID As String, ByVal sContentsXML As String, ByRef sPageNameArray() As String, ByRef sPageIDArray() As String, _
                           ByRef iPageLevelArray() As Integer, ByRef sPageTypeArray() As String, ByRef iPageNumberArray() As Integer, ByVal sVarArray As String(,), ByRef cn As SqlCeConnection, ByVal sType As String)
        Dim iCount As Integer
        Dim xmlFile As XmlTextReader
        Dim sPath As String
        Dim sPageID, sPageName, sFile As String
        ' The footer buffers start with two empty slots; footers are appended from index 2, and
        ' the final loop skips the empty slots.
        Dim sFooterArray(1) As String
        Dim sFooterPageIDArray(1) As String
        Dim i As Integer
        Dim ReadString As StringReader
        Dim sxmlHTML As String
        Dim sVariable As String
        Dim sValue As String
        Dim sPageVarField As String

        ' Chooses which template field marks pages as manual headers and footers.
        If UCase(sType) = "WORD" Then
            sPageVarField = "word_template"
        Else
            sPageVarField = "pdf_template"
        End If


        '''''''''''''''''''''
        ' First get Header
        '''''''''''''''''''''
        sPath = "HEADER"

        ' Headers and footers come from the full contents XML, while body pages below come from
        ' the filtered sContentsXML passed in.
        sxmlHTML = _Contents_Functions.GetContentsXML(cn)
        If sxmlHTML <> "" Then
            sxmlHTML = _Contents_Functions.GetXML_ManualPages(sxmlHTML, sPageVarField)

            ReadString = New StringReader(sxmlHTML)
            xmlFile = New XmlTextReader(ReadString)
            Do While (xmlFile.Read())
                If UCase(xmlFile.Name) = "NODE" And xmlFile.IsStartElement Then
                    ' Page ids are lower-cased here and in the body pass, so later comparisons use
                    ' upper-case copies.
                    sPageID = LCase(xmlFile.GetAttribute("Value"))
                    sPageName = xmlFile.GetAttribute("Text")
                    ' The "(Help Pages)" node, matched ignoring case, is the divider: nodes before
                    ' it are appended now as level-1 headers, and nodes after it are buffered as
                    ' footers.
                    If UCase(sPageName) = "(HELP PAGES)" Then
                        ' change path to FOOTER
                        sPath = "FOOTER"
                    Else
                        If sPath = "HEADER" Then
                            'add header to sPageNameArray and sPageIDArray
                            i = UBound(sPageNameArray) + 1
                            ReDim Preserve sPageNameArray(i)
                            ReDim Preserve sPageIDArray(i)
                            ReDim Preserve iPageLevelArray(i)
                            ReDim Preserve sPageTypeArray(i)
                            ReDim Preserve iPageNumberArray(i)
                            sPageIDArray(i) = sPageID
                            sPageNameArray(i) = sPageName
                            iPageLevelArray(i) = 1
                            sPageTypeArray(i) = "HEADER"
                        Else
                            ' Save footer array value to display last
                            i = UBound(sFooterArray) + 1
                            ReDim Preserve sFooterArray(i)
                            ReDim Preserve sFooterPageIDArray(i)
                            sFooterArray(i) = sPageName
                            sFooterPageIDArray(i) = sPageID
                        End If
                    End If
                End If
            Loop
            xmlFile.Close()
        End If
        ReadString = New StringReader(sContentsXML)
        xmlFile = New XmlTextReader(ReadString)
        Do While (xmlFile.Read())
            If UCase(xmlFile.Name) = "NODE" And xmlFile.IsStartElement Then
                sPageID = LCase(xmlFile.GetAttribute("Value"))
                sFile = xmlFile.GetAttribute("externalURL")
                ' A node with an external URL gets the id "external:<url>", which
                ' CreateExternalImages and CreateHTMFile recognise.
                If sFile <> "" Then
                    sPageID = "external:" & sFile
                End If
                sPageName = xmlFile.GetAttribute("Text")

                'Replace variables in pagenames
                If InStr(sPageName, "[", CompareMethod.Text) > 0 Then
                    For y = 1 To UBound(sVarArray, 2)
                        If sVarArray(1, y) <> "" Then
                            sVariable = sVarArray(1, y)
                            sValue = sVarArray(2, y)
                            sPageName = Replace(sPageName, "[" & sVariable & "]", sValue, 1, -1, CompareMethod.Text)
                        End If
                    Next
                End If

                iCount = UBound(sPageNameArray) + 1
                ReDim Preserve sPageNameArray(iCount)
                ReDim Preserve sPageIDArray(iCount)
                ReDim Preserve iPageLevelArray(iCount)
                ReDim Preserve sPageTypeArray(iCount)
                ReDim Preserve iPageNumberArray(iCount)
                sPageNameArray(iCount) = sPageName
                sPageIDArray(iCount) = sPageID
                ' The page level is the reader's nesting depth for the node, which drives chapter
                ' numbering, bookmarks, page breaks and indentation later.
                iPageLevelArray(iCount) = xmlFile.Depth
                sPageTypeArray(iCount) = "PAGE"
            End If
        Loop
        xmlFile.Close()
        'Loop through footers
        For i = 1 To UBound(sFooterArray)
            ' Footers go last, at level 1, typed FOOTER, so AddPageHeaders treats the first of
            ' them as the end of the chapters.
            If sFooterArray(i) <> "" Then
                iCount = UBound(sPageNameArray) + 1
                ReDim Preserve sPageNameArray(iCount)
                ReDim Preserve sPageIDArray(iCount)
                ReDim Preserve iPageLevelArray(iCount)
                ReDim Preserve sPageTypeArray(iCount)
                ReDim Preserve iPageNumberArray(iCount)
                sPageNameArray(iCount) = sFooterArray(i)
                sPageIDArray(iCount) = sFooterPageIDArray(i)
                iPageLevelArray(iCount) = 1
                sPageTypeArray(iCount) = "FOOTER"
            End If
        Next
    End Sub
    Sub ShowProgress(ByVal sLabel, ByVal iPercent)
        Dim iWidth As Integer
        ' Takes a fraction from 0 to 1 of the 398px bar: 0.5 gives 199px. The untyped parameters
        ' are converted when assigned to the integer.
        iWidth = 398 * iPercent
        Response.Write("<script>" & _
                       "document.getElementById('divProgress').innerHTML='" & sLabel & "';" & _
                       "document.getElementById('imgProgress').style.width='" & iWidth & "px';" & _
                       "</script>")
        Response.Flush()
    End Sub
    Sub ShowProgress2(ByVal sLabel, ByVal iPercent)
        Dim iWidth As Integer
        ' Same update as ShowProgress, but it targets elements with the ids divProgress2 and
        ' imgProgress2.
        iWidth = 398 * iPercent
        Response.Write("<script>" & _
                       "document.getElementById('divProgress2').innerHTML='" & sLabel & "';" & _
                       "document.getElementById('imgProgress2').style.width='" & iWidth & "px';" & _
                       "</script>")
        Response.Flush()
    End Sub
End Class
