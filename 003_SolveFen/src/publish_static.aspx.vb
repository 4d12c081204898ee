Imports ICSharpCode.SharpZipLib.Zip
Imports System.Data.SqlServerCe
Imports System.Xml
Imports System.Xml.XPath
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports HtmlAgilityPack

''' <summary>
''' Web page that turns one project into a self-contained static HTML help site inside the project
''' folder, then zips it. Page_Load drives CreateStaticHelpSystem, which checks access and copies
''' assets, then hands off to CreateStaticContents. That method builds the tree script, the skin
''' frame, every page file and the search index through the other methods here. Progress bars and
''' messages are written straight to the response and flushed, so the browser sees them while the
''' work is still running.
''' </summary>
Public Class publish_static
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each load of the page runs the full publish, including a browser refresh.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CreateStaticHelpSystem()
    End Sub

    ''' <summary>
    ''' Runs the whole publish in order: access checks, moving the old output aside, building the
    ''' folder tree, copying engine and project assets, generating content, zipping, filling the
    ''' result links and finally deleting the moved-aside copy. Every exit taken before the progress
    ''' bar is drawn leaves the file system untouched.
    ''' </summary>
    Sub CreateStaticHelpSystem()

        Dim sProjectPath As String, sStartPage As String
        Dim sProjectName As String
        Dim iLen, iFilterEnd, iFilterStart As Integer
        Dim sWorkingFolder As String
        Dim sContentsXML As String
        Dim sContentsXML_noHidden As String
        Dim sTargetWindow As String
        Dim sSkin As String
        Dim sStartPageHTML, sStartPageHREF As String
        Dim sPageHTML, sPageThumbnail As String
        Dim sTreeHeader, sContentsHTML As String
        Dim sHTML As String
        Dim sType As String
        Dim cnProjectDB As Data.SqlServerCe.SqlCeConnection
        Dim sFormat As String
        Dim sPublishFolder As String
        Dim sOrigFolder As String

        Dim sProjectsPath As String = _Misc.GetProjectsPath(Request)

        sProjectName = Request.QueryString("projectname")
        ' The trailing backslash matters: later code appends "data\project.sdf", "images" and the
        ' publish folder name directly to this path.
        sProjectPath = sProjectsPath & sProjectName & "\"

        ' Folder of this .aspx file, with a trailing backslash, used as the root for engine
        ' templates and images. Slashes are normalised first so LastIndexOf finds the separator; a
        ' physical path ending in "\_engine\publish_static.aspx" yields the folder ending in
        ' "\_engine\".
        sWorkingFolder = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)

        ' The project name comes from the query string, so it must be non-empty and resolve
        ' strictly below the projects folder. A name such as "..\other" resolves outside it and is
        ' refused. The wrapper table is hidden so only the message shows.
        If sProjectName = "" OrElse Not IsInsideFolder(sProjectsPath, sProjectPath) Then
            Response.Write("You do not have permission to view this form.")
            tblwrapper.Style.Item("display") = "none"
            Exit Sub
        Else
            ' A session holding fewer than five entries is treated as not yet loaded for this
            ' project. The project database is opened only for LoadSession and closed straight
            ' after, so the permission and skin keys read below exist.
            If Session.Contents.Count < 5 Then
                cnProjectDB = New Data.SqlServerCe.SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
                cnProjectDB.Open()
                _Startup.LoadSession(Session, Application, sProjectsPath, sProjectName, Request, cnProjectDB, "public", "")
                cnProjectDB.Close()
            End If

            ' Publishing needs the per-project publish flag to equal TRUE, in any letter case. Any
            ' other value stops the request before anything is written.
            If UCase(Session(sProjectName & "_perm_publish")) <> "TRUE" Then
                Response.Write("You do not have permission to view this form.")
                tblwrapper.Style.Item("display") = "none"
                Exit Sub
            End If

            ' A locked project shows the warning icon with the text from GetDemoMessage and stops,
            ' again before any file or folder is touched.
            If UCase(Session(sProjectName & "_locked")) = "TRUE" Then
                Response.Write("<img src=""../_engine/images/warning_icon.png"">&nbsp;" & _Misc.GetDemoMessage())
                Exit Sub
            End If
        End If

        ' Dark track of the progress bar; later writes draw a red bar of growing width over it at
        ' the same position. Flush pushes it to the browser at once, since the rest of the request
        ' can run for a long time.
        Response.Write("<div style='position:absolute;top:40px;height:24px;left:136px;width:408px;background-color:#1a1a1a; border-radius:4px'></div><br/><br/><br/><br/>")
        Response.Flush()

        sPublishFolder = Request.QueryString("publishfolder")
        If sPublishFolder = "" Then sPublishFolder = "static"
        ' Two checks together. ValidPublishFolder refuses blank names and the listed characters,
        ' and IsInsideFolder requires the resolved folder to sit strictly inside the project
        ' folder. As a result the publish folder can be neither the project folder itself nor
        ' anywhere outside it.
        If ValidPublishFolder(sPublishFolder) = False OrElse Not IsInsideFolder(sProjectPath, sProjectPath & sPublishFolder) Then
            Response.Write("The Publish folder is not valid")
            Exit Sub
        End If

        ' The skin name selects skin_<skin>.htm, style_<skin>.css and the images_<skin> folder
        ' used below and in the generation methods.
        sSkin = CType(Session(sProjectName & "_skin"), String)
        ' Uppercased here while the default is lowercase; every later test uppercases again, so
        ' FRAMES and FLAT match in any case. The value travels on as sType.
        sFormat = Strings.UCase(Request.QueryString("format"))
        If sFormat = "" Then sFormat = "frames"

        ' Backup name is the publish folder name followed by timestamp digits, so it does not
        ' collide with the folder being rebuilt.
        sOrigFolder = sPublishFolder & Format(Now, "yyyyMMddHHmmssss")

        ' Old output is renamed rather than deleted, so the new publish starts from an empty
        ' folder while the previous files survive until the end. If the rename fails, the error
        ' goes to divMessage and the publish carries on into the existing folder, overwriting
        ' files in place.
        If System.IO.Directory.Exists(sProjectsPath & sProjectName & "\" & sPublishFolder) = True Then
            Try
                My.Computer.FileSystem.MoveDirectory(sProjectsPath & sProjectName & "\" & sPublishFolder, sProjectsPath & sProjectName & "\" & sOrigFolder)
            Catch ex As Exception
                divMessage.InnerHtml = "Error: Cannot rename folder '" & sProjectsPath & sProjectName & "\" & sPublishFolder & "'.<br/><br/>Error: " & ex.Message
            End Try
        End If

        ' After a successful rename the folder no longer exists and is recreated empty. The images
        ' and docs subfolders must exist before the copies below write into them.
        If System.IO.Directory.Exists(sProjectsPath & sProjectName & "\" & sPublishFolder) = False Then
            System.IO.Directory.CreateDirectory(sProjectsPath & sProjectName & "\" & sPublishFolder)
        End If

        If System.IO.Directory.Exists(sProjectsPath & sProjectName & "\" & sPublishFolder & "\images") = False Then
            System.IO.Directory.CreateDirectory(sProjectsPath & sProjectName & "\" & sPublishFolder & "\images")
        End If

        If System.IO.Directory.Exists(sProjectsPath & sProjectName & "\" & sPublishFolder & "\docs") = False Then
            System.IO.Directory.CreateDirectory(sProjectsPath & sProjectName & "\" & sPublishFolder & "\docs")
        End If

        '--Copy previous project images to new static folder

        _Misc.CopyDirectory(sProjectsPath & sProjectName & "\images", sProjectsPath & sProjectName & "\" & sPublishFolder & "\images")

        ' Project docs are optional, unlike the project images and skin images, which are copied
        ' without a check.
        If System.IO.Directory.Exists(sProjectsPath & sProjectName & "\docs") Then
            _Misc.CopyDirectory(sProjectsPath & sProjectName & "\docs", sProjectsPath & sProjectName & "\" & sPublishFolder & "\docs")
        End If

        ' Skin images keep the folder name images_<skin>, so relative references from
        ' style_<skin>.css still resolve in the published copy.
        _Misc.CopyDirectory(sProjectsPath & sProjectName & "\images_" & sSkin, sProjectsPath & sProjectName & "\" & sPublishFolder & "\images_" & sSkin)

        '--copy up images for this project type

        'images, css, js
        Dim dirInfo As New System.IO.DirectoryInfo(sWorkingFolder & "config\static\images")
        Dim infoFiles As IO.FileInfo
        Dim arrFiles As System.IO.FileSystemInfo()

        ' Copies every engine static image into the published images folder, overwriting
        ' same-named project images copied just before. Thumbs.db, the Windows thumbnail cache, is
        ' skipped in any letter case.
        arrFiles = dirInfo.GetFileSystemInfos
        For Each infoFiles In arrFiles
            If UCase(infoFiles.Name) <> "THUMBS.DB" Then
                infoFiles.CopyTo(sProjectsPath & sProjectName & "\" & sPublishFolder & "\images\" & infoFiles.Name, True)
            End If
        Next

        dirInfo = Nothing

        ' Single engine images that generated markup refers to: eval_callout.png for the notice
        ' added in GetStaticPageHTML, and form_cancel.gif for the close icon in the contents
        ' heading built by both skin methods.
        System.IO.File.Copy(sWorkingFolder & "images\commentuser.png", sProjectsPath & sProjectName & "\" & sPublishFolder & "\images\commentuser.png", True)
        System.IO.File.Copy(sWorkingFolder & "images\eval_callout.png", sProjectsPath & sProjectName & "\" & sPublishFolder & "\images\eval_callout.png", True)
        System.IO.File.Copy(sWorkingFolder & "images\form_cancel.gif", sProjectsPath & sProjectName & "\" & sPublishFolder & "\images\form_cancel.gif", True)
        System.IO.File.Copy(sWorkingFolder & "images\publish_delete.gif", sProjectsPath & sProjectName & "\" & sPublishFolder & "\images\publish_delete.gif", True)
        System.IO.File.Copy(sWorkingFolder & "images\callout.png", sProjectsPath & sProjectName & "\" & sPublishFolder & "\images\callout.png", True)

        ' ftiens4.js and ua.js are the tree scripts that read the contents_data.js file written at
        ' the end of CreateStaticContents.
        System.IO.File.Copy(sWorkingFolder & "config\static\ftiens4.js", sProjectsPath & sProjectName & "\" & sPublishFolder & "\ftiens4.js", True)
        System.IO.File.Copy(sWorkingFolder & "config\static\ua.js", sProjectsPath & sProjectName & "\" & sPublishFolder & "\ua.js", True)

        ' contents.htm and _search.htm are copied as templates first, because CreateStaticContents
        ' (frames) and WrapContentsPage (flat) read them back and overwrite them with their
        ' placeholders filled. Generating before this copy would find no template to read.
        System.IO.File.Copy(sWorkingFolder & "config\static\contents.htm", sProjectsPath & sProjectName & "\" & sPublishFolder & "\contents.htm", True)
        System.IO.File.Copy(sWorkingFolder & "config\static\_search.htm", sProjectsPath & sProjectName & "\" & sPublishFolder & "\_search.htm", True)
        System.IO.File.Copy(sWorkingFolder & "config\static\_searchTab.htm", sProjectsPath & sProjectName & "\" & sPublishFolder & "\_searchTab.htm", True)
        System.IO.File.Copy(sWorkingFolder & "config\static\searchengine.js", sProjectsPath & sProjectName & "\" & sPublishFolder & "\searchEngine.js", True)
        System.IO.File.Copy(sWorkingFolder & "config\static\static_functions.js", sProjectsPath & sProjectName & "\" & sPublishFolder & "\static_functions.js", True)
        System.IO.File.Copy(sWorkingFolder & "config\static\static_page.js", sProjectsPath & sProjectName & "\" & sPublishFolder & "\static_page.js", True)
        ' pagestyles.css and style_<skin>.css come from the project folder, while AppStyles.css
        ' and TableLayoutCss.css come from the engine. Generated pages link them by these exact
        ' names.
        System.IO.File.Copy(sProjectsPath & sProjectName & "\pagestyles.css", sProjectsPath & sProjectName & "\" & sPublishFolder & "\pagestyles.css", True)

        System.IO.File.Copy(sProjectsPath & sProjectName & "\style_" & sSkin & ".css", sProjectsPath & sProjectName & "\" & sPublishFolder & "\style_" & sSkin & ".css", True)
        System.IO.File.Copy(sWorkingFolder & "appstyles.css", sProjectsPath & sProjectName & "\" & sPublishFolder & "\AppStyles.css", True)
        System.IO.File.Copy(sWorkingFolder & "TableLayoutCss.css", sProjectsPath & sProjectName & "\" & sPublishFolder & "\TableLayoutCss.css", True)

        ' Passed with a trailing backslash, because the generation methods append the publish
        ' folder name directly to it.
        CreateStaticContents(sProjectsPath & sProjectName & "\", sProjectName, sPublishFolder, sSkin, sFormat)

        ' Full-width red bar and success text, drawn over the progress area once all files exist.
        Response.Write("<div style='position:absolute;top:44px;left:140px;height:16px;width:400px;background-color:#f43114;border-radius:2px'></div><div style='position:absolute;top:24px;left:140px;width:526px;background-color:white;font-family:arial;font-size:8pt'>Static Help Created Successfully...</div>")
        Response.Flush()

        ' An old zip is removed first, then the whole publish folder is packed into
        ' HelpSystem.zip. The zip sits in the project folder, not inside the folder being packed.
        Dim sZipFilename = sProjectsPath & sProjectName & "\" & "HelpSystem.zip"
        If _Misc.FileExists(sZipFilename) = True Then System.IO.File.Delete(sZipFilename)
        _Misc.CreateZipFile(sProjectsPath & sProjectName & "\" & sPublishFolder, sZipFilename, sProjectName)
        Dim sZipFile As String = sProjectName & "/HelpSystem.zip"

        ' Base URL is everything up to and including the slash before "/_engine", so
        ' ".../app/_engine/publish_static.aspx?x" gives ".../app/". If "/_engine" is absent,
        ' LastIndexOf returns -1, the base becomes empty and the links stay relative.
        Dim sBaseLinkURL = Request.Url.AbsoluteUri.Substring(0, Request.Url.AbsoluteUri.LastIndexOf("/_engine") + 1)
        Dim sWebSiteStart As String = sBaseLinkURL & sProjectName & "/" & sPublishFolder & "/default.htm"

        ' default.htm is the entry point in both formats. CreateStaticSkin_Frames always writes
        ' it, and in flat mode CreateStaticPages writes it as a copy of the start page.
        btnOpen.Attributes.Item("onclick") = "window.open('" & sWebSiteStart & "','_blank');"
        lnkManualURL.HRef = sWebSiteStart
        lnkManualZipURL.HRef = sBaseLinkURL & sZipFile
        lnkManualZipURL.InnerHtml = sBaseLinkURL & sZipFile
        lnkManualURL.InnerHtml = sWebSiteStart
        spanManualPath.InnerHtml = sProjectsPath & sProjectName & "\" & sPublishFolder

        ' Reached only when every step above succeeded; an exception earlier leaves the
        ' timestamped backup next to the new folder.
        If System.IO.Directory.Exists(sProjectsPath & sProjectName & "\" & sOrigFolder) = True Then
            System.IO.Directory.Delete(sProjectsPath & sProjectName & "\" & sOrigFolder, True)
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when sPath resolves strictly below sBase. Both full paths end in exactly
    ''' one separator, so base "D:\p\ab" does not accept "D:\p\abc", and the length test rejects the
    ''' base itself. The comparison ignores case as Windows paths do, and any exception from
    ''' GetFullPath, such as illegal characters, yields False.
    ''' </summary>
    Private Function IsInsideFolder(ByVal sBase As String, ByVal sPath As String) As Boolean

        Try
            Dim sBaseFull As String = Path.GetFullPath(If(sBase = "", ".", sBase)).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            ' With an empty base, both sides resolve against the current directory: the base
            ' becomes "." and the path gets a ".\" prefix. Otherwise sPath is resolved as given,
            ' and GetFullPath folds ".." segments before the prefix test.
            Dim sFull As String = Path.GetFullPath(If(sBase = "", ".\", "") & sPath).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Return sFull.StartsWith(sBaseFull, StringComparison.OrdinalIgnoreCase) AndAlso sFull.Length > sBaseFull.Length
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Blacklist check. It starts True, and a blank name or any listed character flips it to False.
    ''' There is no early exit, and characters not in the list pass.
    ''' </summary>
    Function ValidPublishFolder(ByVal sFolder As String) As Boolean

        ValidPublishFolder = True
        If Trim(sFolder) = "" Then ValidPublishFolder = False
        If InStr(sFolder, "\") > 0 Then ValidPublishFolder = False
        If InStr(sFolder, ":") > 0 Then ValidPublishFolder = False
        If InStr(sFolder, "*") > 0 Then ValidPublishFolder = False
        If InStr(sFolder, "?") > 0 Then ValidPublishFolder = False
        If InStr(sFolder, "<") > 0 Then ValidPublishFolder = False
        If InStr(sFolder, ">") > 0 Then ValidPublishFolder = False
        If InStr(sFolder, "|") > 0 Then ValidPublishFolder = False
        If InStr(sFolder, "&") > 0 Then ValidPublishFolder = False
        If InStr(sFolder, "#") > 0 Then ValidPublishFolder = False
        If InStr(sFolder, "+") > 0 Then ValidPublishFolder = False
        If InStr(sFolder, "'") > 0 Then ValidPublishFolder = False
        If InStr(sFolder, "[") > 0 Then ValidPublishFolder = False
        If InStr(sFolder, "]") > 0 Then ValidPublishFolder = False
        If InStr(sFolder, """") > 0 Then ValidPublishFolder = False

    End Function

    ''' <summary>
    ''' Builds all generated content for one publish. It walks the filtered contents XML once to
    ''' produce the tree script in sTreeHeader, the list of page IDs and the start page file. It
    ''' then writes the frames-only index and templates, calls CreateStaticPages and
    ''' CreateStaticSearchIndex, writes contents_data.js, copies merged projects' assets and records
    ''' the action. The connection opened here is passed ByRef to the helpers and closed in Finally.
    ''' </summary>
    Sub CreateStaticContents(ByVal sProjectPath As String, ByVal sProjectName As String, ByVal sPublishFolder As String, ByVal sSkin As String, ByVal sType As String)

        Dim cn As SqlCeConnection
        Dim i, j, k As Integer
        Dim ctlStart As Integer
        Dim arrPageIDs(0) As String
        Dim sContentsHTML, sPageName, sPageURL, sPageID As String
        Dim oXML As XmlTextReader
        Dim sAttrValue, sAttrText, sAttrImageURL, sAttrURL As String
        Dim sXML As String
        Dim sTreeHeader As String
        Dim sTopNodeID As String
        Dim sTopNodeID_, sTreeNodeID As String
        Dim colonpos As Integer
        Dim sFilePath, sStylesheet As String
        Dim arrMerged(0) As String
        Dim iPageCount As Integer
        Dim sr As System.IO.StreamReader
        Dim sMergeProjectName As String
        ' Holds, per XML depth, the script variable name of the most recent node at that depth.
        ' Slot 0 is the root "foldersTree", so a node at depth d attaches to the entry at d-1. The
        ' array has slots for depths 0 to 20.
        Dim arrPageFrame(20) As String
        Dim file_list() As String
        Dim filename As String
        Dim sStartPageEntry As String
        Dim sArrayName As String
        Dim sWhole_slash As String
        Dim sPart_slash As String
        Dim folder_info As IO.FileInfo
        Dim file_info As IO.FileInfo
        Dim sStaticContentsXML As String
        Dim sStaticContentsXML_noHidden As String
        Dim sVarName As String
        Dim sVarValue As String
        Dim sVarArray As String(,) = New String(2, 1) {}
        Dim sr_xml As System.IO.StreamReader
        Dim sFilePath_xml As String
        Dim sXMLHeader As String
        Dim sTargetWindow As String
        Dim sFilterPageID As String

        ' Projects folder, rebuilt by cutting "<name>\" off the project path. For "D:\p\help\"
        ' with name "help", the length is 10-4-1 = 5, giving "D:\p\". Merged project folders are
        ' found under it.
        Dim sFolderPrefix As String = Left(sProjectPath, Len(sProjectPath) - Len(sProjectName) - 1)

        ' Script header with the tree settings and the root folder; one line per node is appended
        ' to it during the walk.
        sTreeHeader = GetTreeHeader(sType, sSkin)

        cn = New Data.SqlServerCe.SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        cn.Open()
        Try

        ' Target letter for leaf links, the same letter that GetTreeHeader sets as GLOBALTARGET
        ' for this format.
        If Strings.UCase(sType) = "FRAMES" Then
            sTargetWindow = "R"
        Else
            sTargetWindow = "S"
        End If

        arrPageFrame(0) = "foldersTree"

        sStaticContentsXML = _Contents_Functions.GetContentsXML(cn)
        ' An optional FilterPageID narrows the contents XML. The same ID is passed on to
        ' variables, index building and the skins, so they all work on the same subset.
        If (Request.QueryString("FilterPageID") <> "") Then
            sFilterPageID = Request.QueryString("FilterPageID")
            sStaticContentsXML = _Contents_Functions.GetXML_applyFilter(sStaticContentsXML, sFilterPageID)
        End If
        ' Project-wide variables as a two-row table: row 1 holds names and row 2 values. Every
        ' loop here reads columns from 1 upward, skips blank names and replaces "[name]"
        ' case-insensitively.
        sVarArray = _Vars.GetVariableValues("", sProjectPath, sSkin, Session, Application, True, True, "static", False, cn, Request, sFilterPageID)

        ' Embedded projects are merged into the XML and their names gathered in arrMerged.
        ' CreateStaticPages treats entry 0 as the project whose page IDs have no prefix, and later
        ' entries as merged projects whose IDs read "name:id".
        sStaticContentsXML = _Contents_Functions.getEmbeddedProjects(sProjectPath, sProjectName, sStaticContentsXML, arrMerged, Session, True)

        ' Locked and admin nodes are dropped from both copies of the XML. The copy kept before
        ' GetXML_noHidden decides which database pages get files. The copy returned by
        ' GetXML_noHidden drives the tree, the search index and page highlighting.
        sStaticContentsXML = _Contents_Functions.GetXML_noLocked(sStaticContentsXML, sSkin)
        sStaticContentsXML = _Contents_Functions.GetXML_noAdmin(sStaticContentsXML)
        sStaticContentsXML_noHidden = _Contents_Functions.GetXML_noHidden(sStaticContentsXML, sSkin)

        Dim sr_XML2 As New IO.StringReader(sStaticContentsXML_noHidden)
        oXML = New XmlTextReader(sr_XML2)
        ' Ignoring DTDs lets the reader parse the text without resolving any document type
        ' declaration.
        oXML.DtdProcessing = DtdProcessing.Ignore

        Do While oXML.Read

            If UCase(oXML.Name) = "NODE" Then

                If oXML.IsStartElement Then

                    ' Value is the page ID, Text the label, ImageUrl an optional icon, and
                    ' externalURL an optional link that replaces the page file.
                    sAttrValue = oXML.GetAttribute("Value")
                    sAttrText = oXML.GetAttribute("Text")
                    sAttrImageURL = oXML.GetAttribute("ImageUrl")
                    sAttrURL = oXML.GetAttribute("externalURL")

                    ' Apostrophes are percent-encoded because the URL ends up inside a
                    ' single-quoted script string.
                    sAttrURL = Replace(sAttrURL, "'", "%27")

                    ' Grows the array by one slot per node while slot 0 stays empty, so UBound
                    ' equals the number of tree nodes. CreateStaticPages uses that count as its
                    ' progress total.
                    iPageCount = UBound(arrPageIDs) + 1
                    ReDim Preserve arrPageIDs(iPageCount)
                    arrPageIDs(iPageCount) = sAttrValue

                    ' Turns the page ID into part of a script variable name by replacing
                    ' punctuation and spaces with underscores. For example, "my page(2)" becomes
                    ' "my_page_2_", used as the variable "xmy_page_2_".
                    sTreeNodeID = sAttrValue
                    sTreeNodeID = sTreeNodeID.Replace("-", "_")
                    sTreeNodeID = sTreeNodeID.Replace("-", "_")
                    sTreeNodeID = sTreeNodeID.Replace("[", "_")
                    sTreeNodeID = sTreeNodeID.Replace("]", "_")
                    sTreeNodeID = sTreeNodeID.Replace(";", "_")
                    sTreeNodeID = sTreeNodeID.Replace(Chr(151), "_")
                    sTreeNodeID = sTreeNodeID.Replace(Chr(150), "_")
                    sTreeNodeID = sTreeNodeID.Replace("~", "_")
                    sTreeNodeID = sTreeNodeID.Replace("!", "_")
                    sTreeNodeID = sTreeNodeID.Replace(":", "_")
                    sTreeNodeID = sTreeNodeID.Replace(" ", "_")
                    sTreeNodeID = sTreeNodeID.Replace("(", "_")
                    sTreeNodeID = sTreeNodeID.Replace(")", "_")
                    sTreeNodeID = sTreeNodeID.Replace("*", "_")
                    sTreeNodeID = sTreeNodeID.Replace("{", "_")
                    sTreeNodeID = sTreeNodeID.Replace("}", "_")

                    ' Internal links given as "page.aspx?pageid=X", in any case, become "X.htm";
                    ' 17 is the length of that prefix. Other external URLs are used unchanged, and
                    ' nodes without one point at their own validated ID file name.
                    If sAttrURL <> "" Then
                        sContentsHTML = sAttrURL
                        If Strings.UCase(Left(sContentsHTML, 17)) = "PAGE.ASPX?PAGEID=" Then
                            sContentsHTML = Replace(sContentsHTML, "page.aspx?pageid=", "", , , vbTextCompare) & ".htm"
                        End If
                    Else
                        sContentsHTML = sAttrValue & ".htm"
                        sContentsHTML = _Misc.ValidateStaticFileName(sContentsHTML)
                    End If

                    ' Labels containing "[" get project variables substituted, so a label
                    ' "[product] Guide" shows the variable's value in the tree.
                    If InStr(sAttrText, "[", vbTextCompare) > 0 Then

                        For ctlStart = 1 To UBound(sVarArray, 2)
                            If sVarArray(1, ctlStart) <> "" Then
                                sVarName = sVarArray(1, ctlStart)
                                sVarValue = sVarArray(2, ctlStart)
                                sAttrText = Replace(sAttrText, "[" & sVarName & "]", sVarValue, , , vbTextCompare)
                            End If

                        Next

                    End If


                    ' Conditional markers in labels are resolved for the current skin and session
                    ' user before escaping.
                    If InStr(sAttrText, "conditional_start", vbTextCompare) > 0 Then
                        sAttrText = _Page.InsertConditionalContent(_Path_Functions.ProjPath(Request), sAttrText, CType(Session(sProjectName & "_skin"), String), CType(Session(sProjectName & "_username"), String), cn)
                    End If

                    ' The label goes into a single-quoted script string that is later rendered as
                    ' HTML. Spaces become non-breaking, apostrophes and double quotes become
                    ' entities, and padding is added on both sides.
                    sAttrText = sAttrText.Replace(" ", "&nbsp;")
                    sAttrText = sAttrText.Replace("'", "&#39;")
                    sAttrText = sAttrText.Replace("""", "&quot;")
                    sAttrText = "&nbsp;" & sAttrText & "&nbsp;"

                    ' A self-closing node has no children and becomes a document link via
                    ' insDoc/gLnk held in docAux. A node with content becomes a folder via
                    ' insFld/gFld, stored in a named variable so its children can attach to it.
                    ' Both kinds attach to the node recorded one level up.
                    If oXML.IsEmptyElement Then
                        sTreeHeader = sTreeHeader & "docAux = insDoc(" & arrPageFrame(oXML.Depth - 1) & ", gLnk('" & sTargetWindow & "', '" & sAttrText & "', '" & sContentsHTML & "'))" & vbCrLf
                        If sAttrImageURL <> "" Then
                            sTreeHeader = sTreeHeader & "docAux.iconSrc = """ & sAttrImageURL & """" & vbCrLf
                        End If

                    Else
                        sTreeHeader = sTreeHeader & "x" & sTreeNodeID & " = insFld(" & arrPageFrame(oXML.Depth - 1) & ", gFld('" & sAttrText & "', '" & sContentsHTML & "'))" & vbCrLf
                        If sAttrImageURL <> "" Then
                            sTreeHeader = sTreeHeader & "x" & sTreeNodeID & ".iconSrc = """ & sAttrImageURL & """" & vbCrLf
                            sTreeHeader = sTreeHeader & "x" & sTreeNodeID & ".iconSrcClosed = """ & sAttrImageURL & """" & vbCrLf
                        End If
                    End If

                    ' Records this node at its depth. Because the XML is read in document order, a
                    ' child always finds its nearest open ancestor at Depth-1. A leaf overwriting
                    ' the slot does no harm, since the next node at that depth overwrites it again
                    ' before any deeper node reads it.
                    arrPageFrame(oXML.Depth) = "x" & sTreeNodeID

                    ' A start page set in the project properties, other than "[FIRST PAGE]", wins
                    ' and is turned into its static file name. Otherwise the first node's target
                    ' becomes the start page, with spaces encoded as %20, since sTopNodeID is
                    ' filled only while still empty.
                    If Session(sProjectName & "_prop_StartPageID") <> "" And UCase(Session(sProjectName & "_prop_StartPageID")) <> "[FIRST PAGE]" Then
                        sTopNodeID = Session(sProjectName & "_prop_StartPageID")
                        sTopNodeID = sTopNodeID & ".htm"
                        sTopNodeID = _Misc.ValidateStaticFileName(sTopNodeID)
                    End If

                    If sTopNodeID = "" Then
                        sTopNodeID = sContentsHTML
                        sTopNodeID = sTopNodeID.Replace(" ", "%20")
                    End If

                End If

            End If
        Loop
        oXML.Close()

        ' Frames format only: writes _keywordindex.htm, whose links target the basefrm iframe of
        ' the frames skin.
        If Strings.UCase(sType) = "FRAMES" Then
            CreateStaticIndexFile(sProjectPath, sProjectName, sPublishFolder, sTopNodeID, sSkin, sVarArray, cn, sFilterPageID)
        End If

        If Strings.UCase(sType) = "FRAMES" Then

            ' Fills [skin] in the copied contents.htm template and writes it back as UTF-8.
            sr = New System.IO.StreamReader(sProjectPath & sPublishFolder & "\contents.htm")
            sContentsHTML = sr.ReadToEnd()
            sr.Close()
            sContentsHTML = Replace(sContentsHTML, "[skin]", sSkin, , , vbTextCompare)

            Dim objStreamWriterContents As New StreamWriter(sProjectPath & sPublishFolder & "\contents.htm", False, System.Text.Encoding.UTF8)
            objStreamWriterContents.Write(sContentsHTML)
            objStreamWriterContents.Close()

            sr = New System.IO.StreamReader(sProjectPath & sPublishFolder & "\_search.htm")
            sContentsHTML = sr.ReadToEnd()
            sr.Close()
            sContentsHTML = Replace(sContentsHTML, "[skin]", sSkin, , , vbTextCompare)

            ' Maps the project's default search condition onto the token the search page expects.
            ' If the property matches none of the three phrases, the placeholder stays as it is.
            If Strings.UCase(Session(sProjectName & "_prop_DefaultSearchCondition")) = "EXACT PHRASE" Then
                sContentsHTML = Replace(sContentsHTML, "[default condition]", "phrase", , , vbTextCompare)
            End If
            If Strings.UCase(Session(sProjectName & "_prop_DefaultSearchCondition")) = "ALL WORDS" Then
                sContentsHTML = Replace(sContentsHTML, "[default condition]", "all", , , vbTextCompare)
            End If
            If Strings.UCase(Session(sProjectName & "_prop_DefaultSearchCondition")) = "ANY WORDS" Then
                sContentsHTML = Replace(sContentsHTML, "[default condition]", "any", , , vbTextCompare)
            End If

            objStreamWriterContents = New StreamWriter(sProjectPath & sPublishFolder & "\_search.htm", False, System.Text.Encoding.UTF8)
            objStreamWriterContents.Write(sContentsHTML)
            objStreamWriterContents.Close()

        End If

        ' Writes every page file. sTopNodeID is the start page file name, compared there to decide
        ' which page also becomes default.htm in flat mode.
        CreateStaticPages(sProjectPath, sProjectName, sPublishFolder, sSkin, sTopNodeID, arrPageIDs, arrMerged, sVarArray, sType, sStaticContentsXML, sStaticContentsXML_noHidden, cn, sFilterPageID)

        CreateStaticSearchIndex(sProjectPath, sProjectName, sPublishFolder, arrMerged, sVarArray, sType, sSkin, sStaticContentsXML_noHidden, cn)

        ' The tree script is written only now, after the walk has appended every node. Flat pages
        ' load it through their contents_data.js script tag.
        Dim objStreamWriter As New StreamWriter(sProjectPath & sPublishFolder & "\contents_data.js", False, System.Text.Encoding.UTF8)
        objStreamWriter.Write(sTreeHeader)
        objStreamWriter.Close()

        ' Starts at 1 because entry 0 is the published project itself. Each merged project's
        ' images and docs land in "<name>_images" and "<name>_docs" inside the publish folder.
        For i = 1 To UBound(arrMerged)
            _Misc.CopyDirectory(sFolderPrefix & arrMerged(i) & "\images", sProjectPath & sPublishFolder & "\" & arrMerged(i) & "_images")
            _Misc.CopyDirectory(sFolderPrefix & arrMerged(i) & "\docs", sProjectPath & sPublishFolder & "\" & arrMerged(i) & "_docs")
        Next

        _Vars.RecordAction(sProjectName, cn, "", "Publish", "Published to Static " & sType, Session, Request)

        Finally
            cn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Writes one .htm file per database page that appears in the contents XML, for the project and
    ''' each merged project. It first produces the frame: the default.htm skin in frames mode, or in
    ''' flat mode a template whose [page] placeholder each page is poured into. Every page then goes
    ''' through GetStaticPageHTML, merged-URL and variable handling, and header hoisting, and is
    ''' written as UTF-8.
    ''' </summary>
    Sub CreateStaticPages(ByVal sProjectPath As String, ByVal sProjectName As String, ByVal sPublishFolder As String, ByVal sSkin As String, ByVal sStartPage As String, ByVal sPageArray() As String, ByVal sMergeArray() As String, ByVal sVarArray(,) As String, ByVal sType As String, ByVal sContentsXML As String, ByVal sContentsXML_noHidden As String, ByRef cn As Data.SqlServerCe.SqlCeConnection, ByVal sFilterPageID As String)

        Dim cnMerge As SqlCeConnection
        Dim i, j, k As Integer
        Dim ctlStart As Integer
        Dim sCurrentPageID As String
        Dim intCount As Integer = 0
        Dim sPageHTML, sFileName, sPageIndex, sStylesheet, sFoundPageCode, sHTML As String
        Dim cmd As SqlCeCommand
        Dim dr As SqlCeDataReader
        Dim sPageName, sPageID, sPageType As String
        Dim sRecID As String
        Dim sVarName, sVarValue As String
        Dim arrVar As String(,) = New String(2, 1) {}
        Dim sPageName_Frame As String
        Dim sPageIndex_Frame As String
        Dim iNumber As Integer
        Dim sr As System.IO.StreamReader
        Dim sFoundPageID As String
        Dim sLocked As String
        Dim ewWidth As String
        Dim sLocation As String
        Dim strOrderBy As String
        Dim sFileNoExt As String
        Dim sStaticContentsXML_noHidden As String
        Dim sWhole_slash As String
        Dim sPart_slash As String
        Dim sPageIDPrefix As String
        Dim sContentsForRecord As String
        Dim sSkin2 As String
        Dim iHighlightPageID As Integer
        Dim sTopNodeID As String
        Dim sIndexHTML As String
        Dim sSearchHTML As String
        Dim sSearchVariableName As String
        Dim sEndStartupPage As String
        Dim sPageFrameHTML As String
        Dim iFilterStart As Integer

        Dim sProjectsPath As String = _Misc.GetProjectsPath(Request)

        Dim sCurrentProjectUsername As String
        sCurrentProjectUsername = CType(Session(sProjectName & "_username"), String)

        If Strings.UCase(sType) = "FRAMES" Then

            ' Frames mode writes default.htm with iframes; the pages are then standalone documents
            ' loaded into the page iframe.
            CreateStaticSkin_Frames(sProjectPath, sProjectName, sPublishFolder, sSkin, sStartPage, cn, sFilterPageID)

        Else
            'create page frame:
            sPageFrameHTML = CreateStaticSkin_Flat(sProjectPath, sProjectName, sPublishFolder, sSkin, sStartPage, cn, sFilterPageID)

            ' Flat mode: the returned frame has its own page links rewritten, then
            ' WrapContentsPage uses it to write the contents, search and index pages.
            ' sPageFrameHTML keeps its [page] placeholder for the loop below.
            sPageFrameHTML = ConvertASPXtoHTM("", sPageFrameHTML, sContentsXML, sProjectPath)
            WrapContentsPage(sProjectPath, sProjectName, sPublishFolder, sPageFrameHTML, cn, sFilterPageID)

        End If

        ' Entry 0 is the published project, opened from the projects folder like the merged ones.
        ' One connection per project is opened and then closed in the Finally below, even when a
        ' page fails.
        For i = 0 To UBound(sMergeArray)
            '--Open project file and read its pages

            cnMerge = New Data.SqlServerCe.SqlCeConnection("Data Source = " & sProjectsPath & sMergeArray(i) & "\data\project.sdf")
            cnMerge.Open()
            Try

            ' Reads every page of the project, but only pages whose ID appears in the contents XML
            ' as Value="id" are written. The closing quote in the search keeps ID "1" from
            ' matching "12", and the match ignores case.
            strOrderBy = "Select * from [_HelpPages]"
            cmd = New SqlCeCommand(strOrderBy, cnMerge)
            dr = cmd.ExecuteReader()

            Do While dr.Read()

                If i > 0 Then
                    sCurrentPageID = sMergeArray(i) & ":" & dr("id")
                Else
                    sCurrentPageID = "" & dr("id")
                End If

                iNumber = InStr(sContentsXML, "Value=""" & sCurrentPageID & """", vbTextCompare)

                If iNumber > 0 Then

                    'get page ID 
                    iFilterStart = _Contents_Functions.GetXMLPagePosition(sCurrentPageID, sContentsXML_noHidden, sFoundPageID)

                    'get page name (create file name from this)
                    sFileName = sCurrentPageID & ".htm"
                    ' The file name is the ID plus ".htm" after ValidateStaticFileName, with
                    ' colons from merged IDs turned into underscores. This matches the underscore
                    ' form that ConvertASPXtoHTM gives to links inside merged pages.
                    sFileName = _Misc.ValidateStaticFileName(sFileName)

                    sFileName = Replace(sFileName, ":", "_")

                    ' When the full path would exceed 255 characters, characters are cut from the
                    ' end of the file name, extension included.
                    If Len(sProjectPath & sPublishFolder & "\" & sFileName) > 255 Then
                        sFileName = Left(sFileName, 255 - Len(sProjectPath) - Len(sPublishFolder))
                    End If

                    ' Progress width scales 375 pixels by pages done over tree nodes, capped at
                    ' 400. With 10 nodes, the 4th page draws Int(375 / 10 * 4) = 150 pixels. Only
                    ' the first 20 characters of the file name are shown.
                    intCount = intCount + 1
                    ewWidth = Int(375 / UBound(sPageArray) * intCount)
                    If ewWidth > 400 Then ewWidth = 400
                    Response.Write("<div style='position:absolute;top:44px;left:140px;height:16px;width:" & ewWidth & "px;background-color:#f43114;border-radius:2px'></div><div style='position:absolute;top:24px;left:140px;width:526px;background-color:white;font-family:arial;font-size:8pt'>" & intCount & " of " & UBound(sPageArray) & ": Creating Static Page '" & Left(sFileName, 20) & "'</div>")
                    Response.Flush()

                    ' html and PageName go through CStr, so those columns must not be null; type
                    ' is concatenated to "" and tolerates null.
                    sHTML = CStr(dr("html"))
                    sPageName = CStr(dr("PageName"))
                    sPageType = "" & dr("type")

                    ' Turns the stored page body into its static form. iFilterStart is the node
                    ' position and sFoundPageID the top node ID, both found in the XML without
                    ' hidden nodes.
                    sHTML = GetStaticPageHTML(sProjectPath, sProjectName, sProjectsPath, sCurrentPageID, sPageName, iFilterStart, sFoundPageID, sHTML, sFileName, sType, sPageType, sVarArray, sSkin, sContentsXML, sContentsXML_noHidden, cnMerge)

                    ' Pages from merged projects also pass through ConvertStaticMergeURLs. They
                    ' then get the merged project's own variables, read over its own connection in
                    ' dynamic mode.
                    If i > 0 Then

                        sHTML = _Page.ConvertStaticMergeURLs(sHTML, sMergeArray(i))
                        arrVar = _Vars.GetVariableValues(sHTML, sProjectPath, sSkin, Session, Application, False, True, "dynamic", False, cnMerge, Request, "")
                        For ctlStart = 1 To UBound(arrVar, 2)
                            If arrVar(1, ctlStart) <> "" Then
                                sVarName = arrVar(1, ctlStart)
                                sVarValue = arrVar(2, ctlStart)
                                sHTML = Replace(sHTML, "[" & sVarName & "]", sVarValue, , , vbTextCompare)
                            End If
                        Next

                    End If

                    ' Flat mode only: the page body fills [page] of the shared frame, then the
                    ' per-page placeholders are set. These are the browser title "project - page",
                    ' the node position for the tree highlight, the page name, and the top node ID
                    ' for MenuItemSelected.
                    If Strings.UCase(sType) = "FLAT" Then

                        sHTML = Replace(sPageFrameHTML, "[page]", sHTML, , , vbTextCompare)
                        sPageName_Frame = _Contents_Functions.GetXMLPageName(sCurrentPageID, sContentsXML)

                        sHTML = Replace(sHTML, "[pagetitle]", sProjectName & " - " & sPageName_Frame, , , vbTextCompare)
                        sHTML = Replace(sHTML, "[HighlightPageID]", iFilterStart, , , vbTextCompare)
                        sHTML = Replace(sHTML, "[page name]", sPageName_Frame, , , vbTextCompare)
                        sHTML = Replace(sHTML, "[TopNodeID]", sFoundPageID, , , vbTextCompare)
                    End If

                    ' Moves a "<!-- Header: ... -->" comment into <head>. This runs after the page
                    ' has its final <head>, which in flat mode is the frame's.
                    sHTML = AddStaticHeaderContent(sHTML)

                    Dim srStaticFile As New StreamWriter(sProjectPath & sPublishFolder & "\" & sFileName, False, System.Text.Encoding.UTF8)
                    srStaticFile.Write(sHTML)
                    srStaticFile.Close()

                    ' Spaces are encoded to match sStartPage, which was %20-encoded when chosen in
                    ' CreateStaticContents; the comparison below also ignores case.
                    sFileName = sFileName.Replace(" ", "%20")

                    ' Only flat mode copies the start page to default.htm; in frames mode
                    ' default.htm is the skin written earlier.
                    If UCase(sFileName) = UCase(sStartPage) Then
                        If UCase(sType) = "FLAT" Then
                            srStaticFile = New StreamWriter(sProjectPath & sPublishFolder & "\default.htm", False, System.Text.Encoding.UTF8)
                            srStaticFile.Write(sHTML)
                            srStaticFile.Close()
                        End If
                    End If

                End If
            Loop

            Finally
                ' Guarded because a failure can come before the command or reader is created.
                If dr IsNot Nothing Then dr.Close()
                If cmd IsNot Nothing Then cmd.Dispose()
                cnMerge.Close()
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Finds the first "&lt;!-- Header:" comment and takes its body, where 12 skips the marker. It
    ''' removes every identical comment and inserts the body just after "&lt;head&gt;". InStr gives
    ''' the 1-based start p of "&lt;head&gt;", so inserting at zero-based p + 5 lands right after
    ''' its "&gt;". "&lt;!-- Header:&lt;meta x&gt;--&gt;" thus becomes "&lt;meta x&gt;" inside the
    ''' head.
    ''' </summary>
    Function AddStaticHeaderContent(ByVal sHTML As String) As String

        'if page contains <!-- Header: -->, move that tag into the head:
        Dim iStart, iEnd As Integer
        Dim sSubString As String

        iStart = InStr(sHTML, "<!-- Header:", vbTextCompare)
        If iStart > 0 Then
            iEnd = InStr(iStart, sHTML, "-->")
            If iEnd > 0 Then
                sSubString = Mid(sHTML, iStart + 12, iEnd - iStart - 12)
                sHTML = Replace(sHTML, "<!-- Header:" & sSubString & "-->", "", , , vbBinaryCompare)
                sHTML = sHTML.Insert(InStr(sHTML, "<head>", vbTextCompare) + 5, sSubString)
            End If
        End If

        AddStaticHeaderContent = sHTML

    End Function

    ''' <summary>
    ''' Writes searchIndex.js, which holds "profiles", a script array with one string per listed
    ''' page in the form "name|text||file". For each project, every database page is matched against
    ''' the nodes of the contents XML passed in, the copy without hidden nodes. Each match gets its
    ''' variables substituted and its tags stripped, then all matches are sorted by label and
    ''' written as UTF-8.
    ''' </summary>
    Function CreateStaticSearchIndex(ByVal sProjectPath As String, ByVal sProjectName As String, ByVal sPublishFolder As String, ByVal sMergeArray() As String, ByVal sVarArray(,) As String, ByVal sType As String, ByVal sSkin As String, ByVal sContentsXML As String, ByRef cn As Data.SqlServerCe.SqlCeConnection)

        Dim cnMerge As SqlCeConnection
        Dim i, j, k, iPageCount, iCount, iDiv, iHREF As Integer
        Dim arrVar As String(,) = New String(2, 1) {}
        Dim arrSearchIndex(0) As String
        Dim arrTemp() As String
        Dim dr As SqlCeDataReader
        Dim cmd As SqlCeCommand
        Dim oXML As XmlTextReader
        Dim sSearchData, sSearchIndexFilename, sSearchPageName, sSearchHTML, sSearchFilename, sSearchID, sSearchWindow, sPageHTML As String
        Dim sVarName, sVarValue As String
        Dim sProjectsPath As String = _Misc.GetProjectsPath(Request)

        iPageCount = 0

        Response.Write("<div style='position:absolute;top:44px;left:140px;height:16px;width:375px;background-color:#f43114;border-radius:2px'></div><div style='position:absolute;top:24px;left:140px;width:526px;background-color:white;font-family:arial;font-size:8pt'>Creating Search Index</div>")
        Response.Flush()

        sSearchIndexFilename = sProjectPath & sPublishFolder & "\searchIndex.js"

        ' Opens the array literal; each entry ends with a comma, and the last one is trimmed after
        ' the loop.
        sSearchData &= "profiles = new Array(" & vbCrLf

        'build the search profiles
        For i = 0 To UBound(sMergeArray)

            cnMerge = New Data.SqlServerCe.SqlCeConnection("Data Source = " & sProjectsPath & sMergeArray(i) & "\data\project.sdf")
            cnMerge.Open()

            sSearchHTML = "Select * from [_HelpPages]"
            cmd = New SqlCeCommand(sSearchHTML, cnMerge)
            dr = cmd.ExecuteReader()

            Do While dr.Read()

                If i > 0 Then
                    sSearchID = sMergeArray(i) & ":" & dr("id")
                Else
                    sSearchID = "" & dr("id")
                End If

                sSearchFilename = sSearchID & ".htm"

                sSearchWindow = "" & dr("created by")

                sPageHTML = "" & dr("html")

                ' Embedded pages are expanded first, so their text is searchable under the page
                ' that embeds them.
                If InStr(sPageHTML, "[page:", vbTextCompare) > 0 Then
                    sPageHTML = _Contents_Functions.getEmbeddedPages(sPageHTML, sMergeArray(i), sProjectsPath, sContentsXML, cnMerge, Request, Session)
                End If

                ' The contents XML is parsed again for every database row. A page listed under
                ' several nodes produces one entry per node.
                Dim sr_XML2 As New IO.StringReader(sContentsXML)
                oXML = New XmlTextReader(sr_XML2)
                oXML.DtdProcessing = DtdProcessing.Ignore

                Do While oXML.Read
                    If UCase(oXML.Name) = "NODE" And oXML.IsStartElement Then
                        If UCase(oXML.GetAttribute("Value")) = UCase(sSearchID) Then

                            sSearchPageName = oXML.GetAttribute("Text")
                            ' A node with an external URL is indexed under that URL instead of the
                            ' page file.
                            If oXML.GetAttribute("externalURL") <> "" Then
                                sSearchFilename = oXML.GetAttribute("externalURL")
                            Else
                                sSearchFilename = _Misc.ValidateStaticFileName(sSearchFilename)
                            End If

                            ' Page-level variables are applied first, then project variables.
                            ' Project variables are also applied to the label, so results read the
                            ' same way the tree does.
                            arrVar = _Vars.GetPageVariableValues(sPageHTML, sProjectName, sProjectPath, sSearchID, sSearchPageName, sContentsXML, Session, "static", cn, Request)
                            For iCount = 1 To UBound(arrVar, 2)
                                If arrVar(1, iCount) <> "" Then
                                    sVarName = arrVar(1, iCount)
                                    sVarValue = arrVar(2, iCount)
                                    sPageHTML = Replace(sPageHTML, "[" & sVarName & "]", sVarValue, , , vbTextCompare)
                                End If
                            Next

                            ' search label (top-left):
                            For iCount = 1 To UBound(sVarArray, 2)
                                If sVarArray(1, iCount) <> "" Then
                                    sVarName = sVarArray(1, iCount)
                                    sVarValue = sVarArray(2, iCount)
                                    sSearchPageName = Replace(sSearchPageName, "[" & sVarName & "]", sVarValue, , , vbTextCompare)
                                    sPageHTML = Replace(sPageHTML, "[" & sVarName & "]", sVarValue, , , vbTextCompare)
                                End If
                            Next

                            ' StripTags also removes double quotes, so the text cannot end the
                            ' script string early.
                            If sPageHTML <> "" Then
                                sPageHTML = StripTags(sPageHTML)
                            End If

                            ' A backslash would start an escape inside the script string, and the
                            ' pipe is the field separator of each entry, so both become "?".
                            sPageHTML = Replace(sPageHTML, "\", "?")
                            sPageHTML = Replace(sPageHTML, "|", "?")

                            If sPageHTML <> "" Then

                                ' Pages left with no text are not indexed. Entries use "~html~"
                                ' and "~file~" as markers so they can be split again after
                                ' sorting.
                                iPageCount = UBound(arrSearchIndex) + 1
                                ReDim Preserve arrSearchIndex(iPageCount)
                                arrSearchIndex(iPageCount) = sSearchPageName & "~html~" & sPageHTML & "~file~" & sSearchFilename

                            End If

                        End If
                    End If
                Loop
                oXML.Close()
            Loop
            dr.Close()
            cmd.Dispose()

            cnMerge.Close()

        Next

        ' Sorting compares whole entries, so results are ordered by label. The empty slot 0 holds
        ' Nothing, which sorts first, so the loop from index 1 still sees every entry.
        System.Array.Sort(arrSearchIndex)

        Dim sSearchPageHTML As String
        Dim iPos1, iPos2, iTempCount As Integer

        For i = 1 To UBound(arrSearchIndex)

            ' Splits an entry back into label, text and file; 6 is the length of each marker. The
            ' entry "Intro~html~Hello~file~intro.htm" gives "Intro", "Hello" and "intro.htm".
            iPos1 = InStr(arrSearchIndex(i), "~html~")
            iPos2 = InStr(arrSearchIndex(i), "~file~")

            If iPos1 <> 0 Then
                sSearchPageName = Mid(arrSearchIndex(i), 1, iPos1 - 1)
                sSearchPageHTML = Mid(arrSearchIndex(i), iPos1 + 6, iPos2 - iPos1 - 6)
                sSearchFilename = Mid(arrSearchIndex(i), iPos2 + 6)

                ' The label is escaped for a double-quoted script string, backslashes first and
                ' then quotes; the text was cleaned earlier. The example above is written as
                ' "Intro|Hello||intro.htm",.
                sSearchData &= """" & Replace(Replace(sSearchPageName, "\", "\\"), """", "\""") & "|" & sSearchPageHTML & "||" & sSearchFilename & ""","
                iCount = iCount + 1
            End If

        Next

        ' Drops the last character. That is the final comma, or, when there are no entries, the
        ' line feed after "new Array(", which still yields an empty array.
        sSearchData = Left(sSearchData, Len(sSearchData) - 1)
        sSearchData &= ");"

        Dim objStreamWriter As New StreamWriter(sSearchIndexFilename, False, System.Text.Encoding.UTF8)
        objStreamWriter.Write(sSearchData)
        objStreamWriter.Close()

    End Function

    ''' <summary>
    ''' Produces plain text for searching. Each tag becomes a space so the words on both sides stay
    ''' apart, CR is dropped, LF and &amp;nbsp; become spaces, and double quotes are removed. Runs
    ''' of spaces are then collapsed by repeated replace passes, at most 1000 of them.
    ''' </summary>
    Function StripTags(ByVal HTML As String) As String

        Dim i, iPos1, iPos2 As Integer
        Dim sTemp As String
        Dim HTMLStripRegexPattern As String

        HTMLStripRegexPattern = "<[^>]*>"

        Dim myRegex As New Regex(HTMLStripRegexPattern)

        sTemp = myRegex.Replace(HTML, " ")

        sTemp = sTemp.Replace(vbCr, "")
        sTemp = sTemp.Replace(vbLf, " ")
        sTemp = sTemp.Replace("&nbsp;", " ")
        sTemp = sTemp.Replace("""", "")

        '--Loop to remove duplicate spaces (ignore more than 1000 loops)

        iPos1 = InStr(sTemp, "  ", vbTextCompare)

Stripstart:

        If iPos1 Then

            i = i + 1
            If i > 1000 Then GoTo StripEnd

            ' Each pass turns pairs of spaces into single spaces, roughly halving every run, so
            ' even long runs need only a few passes.
            sTemp = sTemp.Replace("  ", " ")

            iPos1 = InStr(sTemp, "  ", vbTextCompare)

            GoTo Stripstart

        End If

StripEnd:

        Return sTemp

    End Function

    ''' <summary>
    ''' Writes the frames entry page default.htm from skin_&lt;skin&gt;.htm. The skin's head gets
    ''' the title, scripts and styles, and the body gets resize, mouse and margin attributes.
    ''' [contents] becomes an iframe on contents.htm plus a hidden search box, [page] an iframe
    ''' named basefrm on the start page, and [contents heading] a row of tab labels. Project
    ''' variables are substituted last, and [page name] becomes a span.
    ''' </summary>
    Sub CreateStaticSkin_Frames(ByVal sProjectPath As String, ByVal sProjectName As String, ByVal sPublishFolder As String, ByVal sSkin As String, ByVal sStartPage As String, ByRef cn As Data.SqlServerCe.SqlCeConnection, ByVal sFilterPageID As String)

        Dim sStyle_Frames As String
        Dim sTitle As String
        Dim sContentsFrameHTML, sBodyFrameHTML As String
        Dim sr As StreamReader
        Dim iCount As Integer
        Dim arrVar As String(,) = New String(2, 1) {}
        Dim sVarName, sVarValue As String
        Dim sTab_bglight As String
        Dim sTabs, sBrowserTitle As String
        Dim sPageFrameHTML As String
        Dim sWorkingFolder As String
        Dim sSkinFilename As String
        Dim sSkinHTML As String
        Dim sr_Skin As System.IO.StreamReader
        Dim sStyleFilename As String
        Dim sContentsTabs As String
        Dim sNewFolder As String

        '--Get the working folder
        sWorkingFolder = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)

        'Get the Skin file
        sSkinFilename = sProjectPath & "skin_" & sSkin & ".htm"

        'Get the Skin html
        sr_Skin = New System.IO.StreamReader(sSkinFilename)
        sSkinHTML = sr_Skin.ReadToEnd
        sr_Skin.Close()

        sSkinHTML = _Page.ReplaceTag(sSkinHTML, "img", "imghome", "[home]", True)

        'add welcome back user message
        sSkinHTML = Replace(sSkinHTML, "[welcome user]", "", , , vbTextCompare)

        ' The frames browser title property. For a publish folder other than "static", any
        ' "[project name]" in it is replaced by the folder name; otherwise it is left for the
        ' variable pass below.
        sBrowserTitle = Session(sProjectName & "_prop_FramesBrowserTitle")

        If UCase(sPublishFolder) <> "STATIC" Then
            sBrowserTitle = Replace(sBrowserTitle, "[project name]", sPublishFolder, , , vbTextCompare)
        End If

        sStyle_Frames &= "<title>" & sBrowserTitle & "</title>" & vbCrLf
        sStyle_Frames &= "<script src=""static_page.js"" type=""text/javascript""></script>" & vbCrLf
        sStyle_Frames &= "<script language=""JavaScript"" src=""static_functions.js""></script>" & vbCrLf
        sStyle_Frames &= "<meta http-equiv=""X-UA-Compatible"" content=""IE=EmulateIE9""/>" & vbCrLf
        sStyle_Frames &= "<meta http-equiv=""content-type"" content=""text/html; charset=utf-8"" />" & vbCrLf
        sStyle_Frames &= "<link rel=""shortcut icon"" href=""images/favicon.ico"" type=""image/x-icon"" />" & vbCrLf
        sStyle_Frames &= "<script type=""text/javascript"">" & vbCrLf
        sStyle_Frames &= "function display_contents()" & vbCrLf
        sStyle_Frames &= "{" & vbCrLf
        sStyle_Frames &= "document.getElementById(""tbl_legacy_contents"").style.display=""none"";" & vbCrLf
        sStyle_Frames &= "document.getElementById(""div_javascript_contents"").style.display="""";" & vbCrLf
        sStyle_Frames &= "}" & vbCrLf
        sStyle_Frames &= "</script>" & vbCrLf
        sStyle_Frames &= "<link href=""AppStyles.css"" type=""text/css"" rel=""StyleSheet""/>" & vbCrLf
        sStyle_Frames &= "<link href=""pagestyles.css"" type=""text/css"" rel=""StyleSheet""/>" & vbCrLf

        ' The block is inserted right after the skin's "<head>" tag, matched in any case.
        sSkinHTML = Replace(sSkinHTML, "<head>", "<head>" & sStyle_Frames, , , vbTextCompare)

        'add IE10 dialog fix:
        sSkinHTML = "<!-- saved from url=(0014)about:internet -->" & vbCrLf & sSkinHTML

        'add doctype
        sSkinHTML = "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf & vbCrLf & sSkinHTML

        '--Add onload and onresize
        sSkinHTML = _Page.SetTagAttribute(sSkinHTML, "body", "", "onload", "window_resize();document.getElementById('tblmain').style.display='';")

        ' The onload value set above reruns window_resize and reveals tblmain once loaded;
        ' onresize reruns window_resize alone.
        sSkinHTML = _Page.SetTagAttribute(sSkinHTML, "body", "", "onresize", "window_resize();")

        '--Add margin 0
        sSkinHTML = _Page.SetTagAttribute(sSkinHTML, "body", "", "style", "margin:0px;overflow:hidden")

        ' Mouse movement and button release in the body are forwarded to startMoving and
        ' stopMoving from the copied scripts.
        sSkinHTML = _Page.SetTagAttribute(sSkinHTML, "body", "", "onmousemove", "startMoving(event);")
        sSkinHTML = _Page.SetTagAttribute(sSkinHTML, "body", "", "onmouseup", "stopMoving();")

        ' The contents column holds a legacy link table and the iframe holding contents.htm. The
        ' inline display_contents() call, declared in the head, hides the table and shows the
        ' iframe as soon as it runs.
        sContentsFrameHTML = ""
        sContentsFrameHTML &= "<div id=""divcontents"" style=""width: 100%;height:100%"">"
        sContentsFrameHTML &= "<table id=""tbl_legacy_contents"" cellpadding=""10"" cellspacing=""0"" border=""0""><tr><td><a href=""contents_legacy.htm"">Contents</a></td></tr></table>"
        sContentsFrameHTML &= "<div id=""div_javascript_contents"" class=""divtree"" style=""height:100%;width:100%"">"
        sContentsFrameHTML &= "<iframe id=""fra_contents"" name=""fra_contents"" allowtransparency=true style=""width:100%;height:100%"" frameborder=""0"" src=""contents.htm""></iframe>"
        sContentsFrameHTML &= "<script>display_contents()</script>"
        sContentsFrameHTML &= "</div>"

        ' Hidden search box; key presses go to SearchKeyPress, and the button passes the typed
        ' text to DisplaySearch.
        sContentsFrameHTML &= "<div id=""divStaticSearchTab"" style=""display:none""><div class=""SearchTabSearchLabel"">Search:</div><input id=""txtsearch"" class=""SearchTabTextbox"" onkeypress=""return SearchKeyPress(this.value, event);"" /><input type=""button"" value=""Search"" onclick=""DisplaySearch(document.getElementById('txtsearch').value, '', '')""/></div>"

        sContentsFrameHTML &= "</div>"

        sSkinHTML = Replace(sSkinHTML, "[contents]", sContentsFrameHTML, , , vbTextCompare)

        ' The page iframe is named basefrm, the target of the keyword index links, and opens the
        ' start page. loadStartupPage runs 400 ms after this script is reached.
        sBodyFrameHTML = "<iframe id=""basefrm"" name=""basefrm"" style=""width:100%;height:600px"" frameborder=""0"" allowtransparency=""true"" src=""" & sStartPage & """></iframe><script>setTimeout('loadStartupPage()', 400)</script>"

        sSkinHTML = Replace(sSkinHTML, "[page]", sBodyFrameHTML, , , vbTextCompare)

        ' Tab labels with [translation:...] placeholders; only the contents label is visible at
        ' first.
        sContentsTabs = "<table style=""width:100%"" cellpadding=""0"" cellspacing=""0"" border=""0""><tr>"
        sContentsTabs &= "<td id=""tdcontentslabel"" align=""left"">[translation:contents]</td>"
        sContentsTabs &= "<td id=""tdindexlabel"" style=""display:none"">[translation:Index]</td>"
        sContentsTabs &= "<td id=""tdsearchtablabel"" style=""display:none"">[translation:Search]</td>"
        sContentsTabs &= "<td id=""tdCloseContentsWindow"" style=""width:16px;display:none""><img style=""CURSOR:hand"" onclick=""DisplayContents()"" src=""images/form_cancel.gif"" alt=""""/></td>"
        sContentsTabs &= "</tr></table>"

        sSkinHTML = Replace(sSkinHTML, "[contents heading]", sContentsTabs, , , vbTextCompare)

        ' Runs on the fully assembled skin, so every variable placeholder present by now is
        ' resolved. The loop mirrors the one in CreateStaticContents.
        arrVar = _Vars.GetVariableValues(sSkinHTML, sProjectPath, sSkin, Session, Application, True, True, "static", True, cn, Request, sFilterPageID)

        For iCount = 1 To UBound(arrVar, 2)
            If arrVar(1, iCount) <> "" Then
                sVarName = arrVar(1, iCount)
                sVarValue = arrVar(2, iCount)
                sSkinHTML = Replace(sSkinHTML, "[" & sVarName & "]", sVarValue, , , vbTextCompare)
            End If
        Next

        'page name:
        If InStr(sSkinHTML, "[page name]", vbTextCompare) > 0 Then
            ' [page name] becomes a span with id VarPageName.
            sSkinHTML = Replace(sSkinHTML, "[page name]", "<span id=""VarPageName""></span>", , , vbTextCompare)
        End If

        ' Overwrites default.htm as UTF-8.
        Dim objStreamWriter As New StreamWriter(sProjectPath & sPublishFolder & "\default.htm", False, System.Text.Encoding.UTF8)
        objStreamWriter.Write(sSkinHTML)
        objStreamWriter.Close()

    End Sub

    ''' <summary>
    ''' Returns, without writing anything, the flat page template: the skin's body wrapped in a full
    ''' HTML document whose head loads the tree scripts and contents_data.js. Placeholders such as
    ''' [page], [HighlightPageID] and [TopNodeID] stay for CreateStaticPages and WrapContentsPage to
    ''' fill. [contents] becomes the script tree, a hidden keyword index and a hidden search box.
    ''' </summary>
    Function CreateStaticSkin_Flat(ByVal sProjectPath As String, ByVal sProjectName As String, ByVal sPublishFolder As String, ByVal sSkin As String, ByVal sStartPage As String, ByRef cn As Data.SqlServerCe.SqlCeConnection, ByVal sFilterPageID As String) As String

        Dim sStyle_Flat As String
        Dim sTabs As String
        Dim i As Integer
        Dim sTitle, sSearch, sTitleTab As String
        Dim intNumTabs As Integer
        Dim sPageFolder, sPageFrameHTML As String
        Dim sr As StreamReader
        Dim arrVar As String(,) = New String(2, 1) {}
        Dim sVarName, sVarValue As String
        Dim sTab_Colour, sBody_Colour, sSitename, sSitename_URL, sTab_bglight, sTab_BGDark, sBrowserTitle As String
        Dim iBodyTagFrom, iBodyTagTo As Integer
        Dim sSearchLabel As String
        Dim sContentsTabs As String
        Dim sContentsFrameHTML, sBodyFrameHTML As String

        Dim sWorkingFolder, sSkinFilename, sSkinHTML As String
        Dim sr_Skin As System.IO.StreamReader
        Dim sStyleFilename As String

        'Get the working folder
        sWorkingFolder = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)

        'Get the Skin file
        sSkinFilename = sProjectPath & "skin_" & sSkin & ".htm"

        'Get the Skin html
        sr_Skin = New System.IO.StreamReader(sSkinFilename)
        sSkinHTML = sr_Skin.ReadToEnd
        sr_Skin.Close()

        sSkinHTML = _Page.ReplaceTag(sSkinHTML, "img", "imghome", "[home]", True)

        'add welcome back user message
        sSkinHTML = Replace(sSkinHTML, "[welcome user]", "", , , vbTextCompare)

        'get body content only
        iBodyTagFrom = InStr(sSkinHTML, "<body", vbTextCompare)
        ' Keeps only what lies between the body tags; if either tag is missing, the whole skin is
        ' used as the body.
        iBodyTagTo = InStr(sSkinHTML, "</body>", vbTextCompare)
        If iBodyTagFrom > 0 And iBodyTagTo > 0 Then
            ' Moves from "<body" to the end of its opening tag so the tag's attributes are
            ' dropped; "<body class=a>X</body>" yields "X".
            iBodyTagFrom = InStr(iBodyTagFrom, sSkinHTML, ">")
            sSkinHTML = Mid(sSkinHTML, iBodyTagFrom + 1, iBodyTagTo - iBodyTagFrom - 1)
        End If

        ' The body is wrapped in two skin_back divs, and [link] is removed.
        sSkinHTML = "<div id=""skin_back"" style=""width:100%"" class=""skin_back""><div id=""skin_back2"" style=""width:100%"" class=""skin_back2"">" & sSkinHTML & "</div></div>"
        sSkinHTML = Replace(sSkinHTML, "[link]", "", , , vbTextCompare)

        If UCase(sPublishFolder) = "STATIC" Or InStr(sPublishFolder, "/") > 0 Then
            sPageFolder = sProjectName
        Else
            sPageFolder = sPublishFolder
        End If

        '--Now reconstruct whole HTML
        sPageFrameHTML = "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf & vbCrLf
        sPageFrameHTML &= "<!-- saved from url=(0014)about:internet -->" & vbCrLf
        sPageFrameHTML &= "<HTML><HEAD>" & vbCrLf
        sPageFrameHTML &= "<link href=""AppStyles.css"" type=""text/css"" rel=""StyleSheet""/>" & vbCrLf
        sPageFrameHTML &= "<link href=""TableLayoutCss.css"" type=""text/css"" rel=""StyleSheet""/>" & vbCrLf
        sPageFrameHTML &= "<link href=""pagestyles.css"" type=""text/css"" rel=""StyleSheet""/>" & vbCrLf
        sPageFrameHTML &= "<link href=""style_" & sSkin & ".css"" type=""text/css"" rel=""StyleSheet""/>" & vbCrLf
        sPageFrameHTML &= "<link rel=""shortcut icon"" href=""images/favicon.ico"" type=""image/x-icon"" />" & vbCrLf
        sPageFrameHTML &= "<meta http-equiv=""X-UA-Compatible"" content=""IE=EmulateIE9""/>" & vbCrLf
        sPageFrameHTML &= "<title>" & Session(sProjectName & "_prop_FlatBrowserTitle") & "</title>" & vbCr & vbLf
        sPageFrameHTML &= "<script src=""static_page.js"" type=""text/javascript""></script>" & vbCrLf
        sPageFrameHTML &= "<script language=""JavaScript"" src=""static_functions.js""></script>" & vbCrLf
        sPageFrameHTML &= "<meta http-equiv=""content-type"" content=""text/html; charset=utf-8"" />" & vbCrLf
        sPageFrameHTML &= "<script src=""ua.js""></script>" & vbCrLf
        sPageFrameHTML &= "<script src=""ftiens4.js""></script>" & vbCrLf
        sPageFrameHTML &= "<script src=""contents_data.js""></script>" & vbCrLf
        sPageFrameHTML &= "<script type=""text/javascript"">" & vbCrLf
        sPageFrameHTML &= "<!--" & vbCrLf
        sPageFrameHTML &= "function display_contents()" & vbCrLf
        sPageFrameHTML &= "{" & vbCrLf
        sPageFrameHTML &= "initializeDocument();" & vbCrLf
        sPageFrameHTML &= "document.getElementById(""tbl_legacy_contents"").style.display=""none"";" & vbCrLf
        sPageFrameHTML &= "document.getElementById(""div_javascript_contents"").style.display="""";" & vbCrLf
        sPageFrameHTML &= "//highlight the page" & vbCrLf
        ' [HighlightPageID] is filled per page with the node position, so display_contents opens
        ' the page's ancestor folders and highlights its tree entry. WrapContentsPage fills it
        ' with 1 for its pages.
        sPageFrameHTML &= "docObj = findObj([HighlightPageID]);" & vbCrLf
        sPageFrameHTML &= "docObj.forceOpeningOfAncestorFolders();" & vbCrLf
        sPageFrameHTML &= "highlightObjLink(docObj)" & vbCrLf
        sPageFrameHTML &= "}" & vbCrLf
        sPageFrameHTML &= "-->" & vbCrLf
        sPageFrameHTML &= "</script>" & vbCrLf
        sPageFrameHTML &= "</HEAD>" & vbCrLf
        ' loadStartupPage and MenuItemSelected run on load, with [TopNodeID] filled per page.
        sPageFrameHTML &= "<body class=""skin_body"" onload=""loadStartupPage();MenuItemSelected('[TopNodeID]');"">" & vbCrLf

        sSitename = "</BODY></HTML>"

        sSkinHTML = sPageFrameHTML & sSkinHTML & sSitename


        'contents
        sContentsFrameHTML = ""
        sContentsFrameHTML &= "<div id=""divcontents"" style=""width: 100%;"">"
        sContentsFrameHTML &= "<table id=""tbl_legacy_contents"" cellpadding=""0"" cellspacing=""0"" border=""0""><tr><td><a href=""contents_legacy.htm"">Display Legacy Contents</a><br><br></td></tr></table>"
        ' The script tree is added only when the skin text does not contain td_contents_hidden;
        ' the legacy link table is always present.
        If InStr(sSkinHTML, "td_contents_hidden", vbTextCompare) = 0 Then
            sContentsFrameHTML &= "<div id=""div_javascript_contents"" class=""static_tree"" style=""padding-bottom:14px;padding-top:0px;overflow:auto""><script><!--" & vbCrLf & "display_contents()" & vbCrLf & "--></script></div>"
        End If
        ' The keyword index is built once and embedded, hidden, in every flat page. It uses an
        ' empty target argument, unlike the frames index, which targets basefrm.
        sContentsFrameHTML &= "<div id=""div_javascript_index"" class=""divtree"" style=""display:none"">" & _Misc.BuildIndex(sProjectName, sProjectPath, Session, Application, "", "static", cn, Request, sFilterPageID) & "</div>"

        sContentsFrameHTML &= "<div id=""divStaticSearchTab"" style=""display:none""><div class=""SearchTabSearchLabel"">Search:</div><input id=""txtsearch"" class=""SearchTabTextbox"" onkeypress=""return SearchKeyPress(this.value, event);"" /><input type=""button"" value=""Search"" onclick=""DisplaySearch(document.getElementById('txtsearch').value, '', '')""/></div>"

        sContentsFrameHTML &= "</div>"
        sSkinHTML = Replace(sSkinHTML, "[contents]", sContentsFrameHTML, , , vbTextCompare)


        sContentsTabs = "<table style=""width:100%"" cellpadding=""0"" cellspacing=""0"" border=""0""><tr>"
        sContentsTabs &= "<td id=""tdcontentslabel"" align=""left"">[translation:contents]</td>"
        sContentsTabs &= "<td id=""tdindexlabel"" style=""display:none"">[translation:Index]</td>"
        sContentsTabs &= "<td id=""tdsearchtablabel"" style=""display:none"">[translation:Search]</td>"
        sContentsTabs &= "<td id=""tdCloseContentsWindow"" style=""width:16px;display:none""><img style=""CURSOR:hand"" onclick=""DisplayContents()"" src=""images/form_cancel.gif"" alt=""""/></td>"
        sContentsTabs &= "</tr></table>"

        sSkinHTML = Replace(sSkinHTML, "[contents heading]", sContentsTabs, , , vbTextCompare)

        sSkinHTML = _Page.SetTagAttribute(sSkinHTML, "body", "", "onmousemove", "startMoving(event);")
        sSkinHTML = _Page.SetTagAttribute(sSkinHTML, "body", "", "onmouseup", "stopMoving();")

        ' Variables are resolved over the whole template, including text added after the skin was
        ' read.
        arrVar = _Vars.GetVariableValues(sSkinHTML, sProjectPath, sSkin, Session, Application, True, True, "static", True, cn, Request, sFilterPageID)
        For i = 1 To UBound(arrVar, 2)
            If arrVar(1, i) <> "" Then
                sVarName = arrVar(1, i)
                sVarValue = arrVar(2, i)
                sSkinHTML = Replace(sSkinHTML, "[" & sVarName & "]", sVarValue, , , vbTextCompare)
            End If
        Next

        ' Runs after the variable pass, so any remaining "[translation_contents label]" becomes
        ' the literal "Contents".
        sSkinHTML = Replace(sSkinHTML, "[translation_contents label]", "Contents", , , vbTextCompare)

        Return (sSkinHTML)

    End Function

    ''' <summary>
    ''' Turns a stored page body into its static form in a fixed order. The steps are notices, popup
    ''' links, tabs, embedded pages, sticky-note removal, hiding dataset tables, page header,
    ''' project variables, page variables, conditional content and toggle panels. Frames mode then
    ''' wraps the result in a complete document, while flat mode wraps it in a table that
    ''' CreateStaticPages places into the frame. Page links are rewritten to .htm last.
    ''' </summary>
    Function GetStaticPageHTML(ByVal sProjectPath As String, ByVal sProjectName As String, ByVal sProjectsPath As String, ByVal sPageID As String, ByVal sPageLabel As String, ByVal iNodeNumber As Integer, ByVal sTopNodeID As String, ByVal sPageHTML As String, ByVal sFileName As String, ByVal sType As String, ByVal sPageType As String, ByVal sVarArray(,) As String, ByVal sSkin As String, ByVal sContentsXML As String, ByVal sContentsXML_noHidden As String, ByRef cn As Data.SqlServerCe.SqlCeConnection) As String

        Dim intCount As Integer
        Dim sTag As String
        Dim sStartEval As String
        Dim iPos As Integer
        Dim iRecPanelDepth As Integer
        Dim sPage_Frame As String
        Dim sNewPageFrame As String
        Dim arrVar As String(,) = New String(2, 1) {}
        Dim bCreateStaticIndex As Boolean = False
        Dim sVarName, sVarValue As String
        Dim sCurrentProjectUsername As String

        GetStaticPageHTML = sPageHTML

        'add evaluation message if it is
        If Strings.UCase(Application("key")) = "EVAL" Or Application("key") = "" Then
            ' Depending on the application key, a notice box using eval_callout.png replaces
            ' </body>, or is appended when the page has no closing body tag.
            sStartEval = "<br><br><br><br><br><br><div style='width:175px;height:204px;background:transparent url(images/eval_callout.png) no-repeat top left'><div style='padding-left:32px;padding-right:20px;padding-top:33px'><font face=arial size=2>This Help System was created with the evaluation version of " & Application("AppName") & ".</font></div></div>"
            If InStr(sPageHTML, "</body>", vbTextCompare) > 0 Then
                sPageHTML = Replace(sPageHTML, "</body>", sStartEval, , , vbTextCompare)
            Else
                sPageHTML &= sStartEval
            End If
        End If

        ' Depending on the application name, a page whose project has no subscription code in
        ' session gets a notice line appended.
        If Strings.UCase(Application("AppName")) = "SOLVEFEN.COM" And Session(sProjectName & "_SubscriptionCode") = "" Then
            sPageHTML &= "<br/><br/><span style=""padding-bottom: 5px; background-color: #666666; padding-left: 5px; padding-right: 5px; color: #dddddd;   padding-top: 5px;border: black 1px solid;"">This help system was created with the trial version of SolveFen.com.</span>"
        End If

        sCurrentProjectUsername = CType(Session(sProjectName & "_username"), String)


        sPageHTML = _Page.ProcessPopupLinks(sPageHTML, True, Request)

        ' Tabs are processed only when the page has both a table and a ~TABS marker.
        If InStr(sPageHTML, "<table", vbTextCompare) > 0 And InStr(sPageHTML, "~TABS", vbTextCompare) > 0 Then
            sPageHTML = _Page.ProcessTabs(sPageHTML)
        End If

        ' Embedded pages are resolved against the contents XML without hidden nodes.
        If InStr(sPageHTML, "[page:", vbTextCompare) > 0 Then
            sPageHTML = _Contents_Functions.getEmbeddedPages(sPageHTML, sProjectName, sProjectsPath, sContentsXML_noHidden, cn, Request, Session)
        End If

        sPageHTML = _Page.RemoveStickyNotes(sPageHTML)

        '--Hide the datasets from public
        If InStr(sPageHTML, "id=""tbldataset_find""", vbTextCompare) > 0 Then
            ' Dataset search and detail tables stay in the markup but are hidden with
            ' display:none.
            sPageHTML = _Page.SetTagAttribute(sPageHTML, "table", "tbldataset_find", "style", "display:none")
        End If

        If InStr(sPageHTML, "id=""tbldataset_detail""", vbTextCompare) > 0 Then
            sPageHTML = _Page.SetTagAttribute(sPageHTML, "table", "tbldataset_detail", "style", "display:none")
        End If

        sPageHTML = _Page.AddPageHeader(sPageHTML, cn, sPageType, "false")

        '--If contains variables: set flag so pagename will also contain variable
        If InStr(sContentsXML_noHidden, "[", vbBinaryCompare) > 0 Then bCreateStaticIndex = True

        ' Project variables are applied to the page body. When the contents XML contains "["
        ' anywhere, they are also applied HTML-encoded to that XML and to the page label, so the
        ' page-variable lookup below sees resolved labels. Both are ByVal, so these changes stay
        ' inside this call.
        For intCount = 1 To UBound(sVarArray, 2)

            If sVarArray(1, intCount) <> "" Then
                sVarName = sVarArray(1, intCount)
                sVarValue = sVarArray(2, intCount)
                sPageHTML = Replace(sPageHTML, "[" & sVarName & "]", sVarValue, , , vbTextCompare)

                If bCreateStaticIndex = True Then
                    sVarValue = Server.HtmlEncode(sVarValue)
                    sContentsXML_noHidden = Replace(sContentsXML_noHidden, "[" & sVarName & "]", sVarValue, , , vbTextCompare)
                    sPageLabel = Replace(sPageLabel, "[" & sVarName & "]", sVarValue, , , vbTextCompare)
                End If

            End If
        Next

        ' Page-level variables are read after project variables are applied, so they see the
        ' substituted text.
        arrVar = _Vars.GetPageVariableValues(sPageHTML, sProjectName, sProjectPath, sPageID, sPageLabel, sContentsXML_noHidden, Session, "static", cn, Request)
        For intCount = 1 To UBound(arrVar, 2)

            If arrVar(1, intCount) <> "" Then
                sVarName = arrVar(1, intCount)
                sVarValue = arrVar(2, intCount)
                sPageHTML = Replace(sPageHTML, "[" & sVarName & "]", sVarValue, , , vbTextCompare)
            End If
        Next

        ' Conditional content is evaluated for this skin and the project's session user.
        sPageHTML = _Page.InsertConditionalContent(sProjectPath, sPageHTML, sSkin, sCurrentProjectUsername, cn)

        sPageHTML = _Page.ProcessTogglePanels(sPageHTML)

        ' Frames mode: each page becomes a complete document that loads the shared styles and
        ' static_page.js, and carries meta tags against caching and robot indexing.
        If Strings.UCase(sType) = "FRAMES" Then

            Dim sTitle As String

            sTitle = "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf & vbCrLf
            sTitle &= "<!-- saved from url=(0014)about:internet -->" & vbCrLf

            sTitle &= "<html><head>"

            sTitle = sTitle & "<title>" & sPageLabel & " - " & sProjectName & "</title>"

            sTitle &= "<link href=""AppStyles.css"" type=""text/css"" rel=""stylesheet""/>"
            sTitle &= "<link href=""pagestyles.css"" type=""text/css"" rel=""stylesheet""/>"

            sTitle = sTitle & "<link href=""style_" & sSkin & ".css"" type=""text/css"" rel=""stylesheet""/>"

            sTitle &= "<link href=""TableLayoutCss.css"" type=""text/css"" rel=""stylesheet""/>"
            sTitle &= "<script type=""text/javascript"" src=""static_page.js""></script>"
            sTitle &= "<META HTTP-EQUIV=""Cache-Control"" CONTENT=""no-cache"">"
            sTitle &= "<META HTTP-EQUIV=""Pragma"" CONTENT=""no-cache"">"
            sTitle &= "<meta http-equiv=""expires"" content=""FRI, 13 APR 1999 01:00:00 GMT"">"
            sTitle &= "<META name=""ROBOTS"" content=""NOINDEX, NOFOLLOW, NOARCHIVE"">"
            sTitle &= "</head>"

            ' A node position of -1 means the page is not in the tree, so it gets no onload
            ' highlight calls.
            If iNodeNumber = -1 Then
                'This page is NOT found in the contents tree:
                sTitle &= "<body class=""page_body"">"
            Else
                ' The label is escaped for a single-quoted script argument: backslashes are
                ' doubled first, then apostrophes are escaped, so "a'b" becomes "a\'b" without
                ' double escaping. MenuItemSelected is called on the parent document, the frames
                ' skin page that holds basefrm.
                sTitle = sTitle & "<body onload=""HighlightSearchText();HighlightPage('" & iNodeNumber & "','" & Replace(Replace(sPageLabel, "\", "\\"), "'", "\'") & "');parent.MenuItemSelected('" & sTopNodeID & "');"" class=""page_body"">"
            End If

            sPageHTML = sTitle & sPageHTML & "</body></html>"

        Else
            ' Flat mode returns only a table cell, which CreateStaticPages drops into the frame's
            ' [page] placeholder.
            sPageHTML = "<table style=""width:100%"" cellpadding=""0"" cellspacing=""0""><tr><td class=""page_body"">" & sPageHTML & "</td></tr></table>"
        End If

        ' Links are rewritten only when the page has an anchor and contains "pageid=" somewhere.
        If InStr(sPageHTML, "<a", vbTextCompare) > 0 And InStr(sPageHTML, "pageid=", vbTextCompare) > 0 Then
            sPageHTML = ConvertASPXtoHTM(sPageID, sPageHTML, sContentsXML, sProjectPath)
        End If

        GetStaticPageHTML = sPageHTML

    End Function

    Public Function AddDummytoImages(ByVal sPageHTML As String) As String

        Dim sDummy As String

        ' Timestamp query that changes with each call, appended to image URLs below.
        sDummy = "?dummy=" & Format(Now, "yyyyMMddHHmmssss")

        ' Appends the query to double-quoted src values of .gif, .jpg and .png files:
        ' src="a/b.gif" becomes src="a/b.gif?dummy=" followed by the timestamp.
        sPageHTML = System.Text.RegularExpressions.Regex.Replace(sPageHTML, "src\s*=\s*""(\S+).gif""", "src=""$1.gif" & sDummy & """")

        sPageHTML = System.Text.RegularExpressions.Regex.Replace(sPageHTML, "src\s*=\s*""(\S+).jpg""", "src=""$1.jpg" & sDummy & """")

        sPageHTML = System.Text.RegularExpressions.Regex.Replace(sPageHTML, "src\s*=\s*""(\S+).png""", "src=""$1.png" & sDummy & """")

        sPageHTML = System.Text.RegularExpressions.Regex.Replace(sPageHTML, "url(\s*(\S+).gif)", "url$1" & sDummy)

        sPageHTML = System.Text.RegularExpressions.Regex.Replace(sPageHTML, "url(\s*(\S+).jpg)", "url$1" & sDummy)

        sPageHTML = System.Text.RegularExpressions.Regex.Replace(sPageHTML, "url(\s*(\S+).png)", "url$1" & sDummy)

        Return (sPageHTML)

    End Function

    ''' <summary>
    ''' Rewrites anchors whose href holds "default.aspx?pageid=" into static file links. The ID is
    ''' lowercased, ".htm" is added and any "#fragment" is kept, so "default.aspx?pageid=Intro#top"
    ''' becomes "intro.htm#top". At most 200 anchors are visited per call. sTarget is reused below
    ''' to hold the extracted ID.
    ''' </summary>
    Function ConvertASPXtoHTM(ByVal sPageID As String, ByVal sPageHTML As String, ByVal sContentsXML As String, ByVal sProjectPath As String, Optional ByVal sTarget As String = "") As String

        Dim sHTML As String
        Dim oXML As XmlTextReader
        Dim iStartPos, iFoundEndPos, iFoundStartPos, iFoundEndHRef, iFoundLenPos As Integer
        Dim sLink As String
        Dim sAttrValue As String
        Dim sDoubleQuote As String
        Dim sSingleQuote As String
        Dim sTargetAttr As String
        Dim iMergePos As Integer
        Dim sMRProjectID As String
        Dim iCount As Integer

        sHTML = sPageHTML

        If sTarget <> "" Then
            sTargetAttr = "target=""" & sTarget & " """
        End If

        '--Merged project links--
        iMergePos = InStr(sPageID, ":")
        ' For a merged page ID such as "sub:5", links inside the page get "sub_" before the target
        ' ID. This matches the underscore file names CreateStaticPages writes for merged pages.
        If iMergePos > 0 Then
            sMRProjectID = Mid(sPageID, 1, iMergePos - 1)
            sHTML = Replace(sHTML, "href=""default.aspx?pageid=", "href=""default.aspx?pageid=" & sMRProjectID & "_", , , vbTextCompare)
            sHTML = Replace(sHTML, "href='default.aspx?pageid=", "href='default.aspx?pageid=" & sMRProjectID & "_", , , vbTextCompare)
        End If

        'replace data page links:
        iFoundStartPos = InStr(1, sHTML, "<a", vbTextCompare)

Getnext:

        iCount = iCount + 1
        If iCount > 200 Then GoTo Getlinkend

        If iFoundStartPos Then

            ' End of the opening tag, plus one so the slice includes its ">".
            iFoundEndPos = InStr(iFoundStartPos, sHTML, ">", vbTextCompare) + 1

            sLink = Mid(sHTML, iFoundStartPos, iFoundEndPos - iFoundStartPos)

            sAttrValue = _Page.GetTagAttribute(sLink, 1, "a", "", "href")
            If InStr(sAttrValue, "default.aspx?pageid=", vbTextCompare) > 0 Then

                'get page name and put into link
                sTarget = Replace(sAttrValue, "default.aspx?pageid=", "", , , vbTextCompare)

                ' A fragment is cut off before lowercasing and added back from the original value,
                ' so it keeps its case.
                iFoundLenPos = InStr(sTarget, "#")
                If iFoundLenPos > 0 Then
                    sTarget = Mid(sTarget, 1, iFoundLenPos - 1)
                End If

                sTarget = LCase(sTarget)

                ' The replacement looks for href="..." with double quotes around exactly the value
                ' read from the tag.
                sLink = Replace(sLink, "href=""" & sAttrValue & """", "href=""" & sTarget & ".htm" & If(iFoundLenPos > 0, Mid(sAttrValue, InStr(sAttrValue, "#")), "") & """", , , vbTextCompare)

                ' Splices the rewritten tag into the page; the next search starts one character
                ' after this anchor in the updated text.
                sHTML = Mid(sHTML, 1, iFoundStartPos - 1) & sLink & Mid(sHTML, iFoundEndPos)

            End If

            iFoundStartPos = InStr(iFoundStartPos + 1, sHTML, "<a", vbTextCompare)

            GoTo Getnext

        End If

Getlinkend:

        Return (sHTML)

    End Function

    ''' <summary>
    ''' Opening of contents_data.js: the tree settings USETEXTLINKS, STARTALLOPEN, HIGHLIGHT,
    ''' HIGHLIGHT_BG and ICONPATH (images/, where the engine icons were copied), plus the per-format
    ''' link target. Flat mode also sets USEFRAMES and PRESERVESTATE. It then creates the root
    ''' folder foldersTree, which CreateStaticContents uses as the depth-0 parent.
    ''' </summary>
    Public Function GetTreeHeader(ByVal sType As String, ByVal sSkin As String) As String

        Dim sHTML As String

        sHTML = ""
        sHTML &= "USETEXTLINKS = 1" & vbCrLf
        sHTML &= "STARTALLOPEN = 0" & vbCrLf
        sHTML &= "HIGHLIGHT = 1" & vbCrLf
        sHTML &= "HIGHLIGHT_BG = '#808080'" & vbCrLf

        sHTML &= "ICONPATH = 'images/'" & vbCrLf

        If Strings.UCase(sType) = "FRAMES" Then
            sHTML &= "GLOBALTARGET = 'R'" & vbCrLf
        Else
            sHTML &= "USEFRAMES = 0" & vbCrLf
            sHTML &= "PRESERVESTATE = 1" & vbCrLf
            sHTML &= "GLOBALTARGET = 'S'" & vbCrLf
        End If

        sHTML &= "foldersTree = gFld('', '')" & vbCrLf
        sHTML &= "foldersTree.iconSrc = ICONPATH + 'ftv2blank.gif'" & vbCrLf
        ' The tree ID includes the day and time, so it differs between publishes.
        sHTML &= "foldersTree.treeID = 'Tree1" & Format(Now, "ddhhmmss") & "'"
        sHTML &= vbCrLf & vbCrLf

        Return sHTML

    End Function

    ''' <summary>
    ''' Writes _keywordindex.htm for frames mode: a minimal document with a transparent background
    ''' and the project styles, around the keyword index built with basefrm as its link target.
    ''' </summary>
    Public Sub CreateStaticIndexFile(ByVal sProjectPath As String, ByVal sProjectName As String, ByVal sPublishFolder As String, ByVal sStartPage As String, ByVal sSkin As String, ByVal sVarArray(,) As String, ByRef cn As Data.SqlServerCe.SqlCeConnection, ByVal sFilterPageID As String)

        Dim sTitle As String
        Dim sEndIndex As String
        Dim sStaticIndexPage As String

        sTitle = "<!-- saved from url=(0014)about:internet -->" & vbCrLf
        sTitle &= "<HTML><HEAD>" & vbCrLf
        sTitle = sTitle & "<title>Index - " & sProjectName & "</title>" & vbCrLf
        sTitle &= "<link href=""pagestyles.css"" type=""text/css"" rel=""StyleSheet""/>" & vbCrLf
        sTitle &= "<link href=""AppStyles.css"" type=""text/css"" rel=""StyleSheet""/>" & vbCrLf
        sTitle = sTitle & "<link href=""style_" & sSkin & ".css"" type=""text/css"" rel=""StyleSheet""/>" & vbCrLf
        sTitle &= "<meta http-equiv=""content-type"" content=""text/html; charset=utf-8"" />" & vbCrLf
        sTitle &= "</HEAD>" & vbCrLf
        sTitle &= "<BODY style=""background-color:transparent"" topmargin=""0"" bottommargin=""0"" leftmargin=""0"" rightmargin=""0"">" & vbCrLf
        sEndIndex = "</BODY></HTML>"

        sStaticIndexPage = sTitle & _Misc.BuildIndex(sProjectName, sProjectPath, Session, Application, "basefrm", "static", cn, Request, sFilterPageID) & sEndIndex

        Dim objStreamWriterContents As New StreamWriter(sProjectPath & sPublishFolder & "\_keywordindex.htm", False, System.Text.Encoding.UTF8)
        objStreamWriterContents.Write(sStaticIndexPage)
        objStreamWriterContents.Close()

    End Sub

    ''' <summary>
    ''' Writes flat mode's three special pages, each poured into the frame template's [page]. They
    ''' are contents.htm with a script tree, _search.htm built from the copied template's element
    ''' with id "body", and _index.htm with the keyword index. [HighlightPageID] is set to 1 so the
    ''' frame's highlight script has a node to find. The copied contents.htm template is overwritten
    ''' entirely.
    ''' </summary>
    Function WrapContentsPage(ByVal sProjectPath As String, ByVal sProjectName As String, ByVal sPublishFolder As String, ByVal sSkinHTML As String, ByRef cn As Data.SqlServerCe.SqlCeConnection, ByVal sFilterPageID As String) As Boolean

        Dim sContentsHTML As String
        Dim sr As StreamReader
        Dim objStreamWriterContents As StreamWriter
        Dim sSearchHTML As String
        Dim doc As HtmlDocument

        sContentsHTML = "<table cellspacing=""0"" cellpadding=""10"" border=""0"">"
        sContentsHTML = sContentsHTML & "<tr><td><strong>Contents</strong></td></tr>"
        sContentsHTML = sContentsHTML & "<tr><td class=""divtree""><script>initializeDocument()</script></td></tr>"
        sContentsHTML = sContentsHTML & "</table>"

        sContentsHTML = Replace(sSkinHTML, "[page]", sContentsHTML, , , vbTextCompare)
        sContentsHTML = Replace(sContentsHTML, "[pagetitle]", "Contents - " & sProjectName, , , vbTextCompare)
        sContentsHTML = Replace(sContentsHTML, "[HighlightPageID]", "1", , , vbTextCompare)

        objStreamWriterContents = New StreamWriter(sProjectPath & sPublishFolder & "\contents.htm", False, System.Text.Encoding.UTF8)
        objStreamWriterContents.Write(sContentsHTML)
        objStreamWriterContents.Close()

        sr = New System.IO.StreamReader(sProjectPath & sPublishFolder & "\_search.htm")
        sSearchHTML = sr.ReadToEnd()

        doc = New HtmlDocument()
        doc.LoadHtml(sSearchHTML)
        ' Requires the search template to contain an element with id "body". Only its inner markup
        ' is kept, since the frame supplies the rest of the document.
        sSearchHTML = doc.GetElementbyId("body").InnerHtml

        sSearchHTML = "<table style=""width:100%"" cellpadding=""0"" cellspacing=""0""><tr><td class=""page_body"">" & sSearchHTML & "</td></tr></table>"
        sr.Close()

        sSearchHTML = Replace(sSkinHTML, "[page]", sSearchHTML, , , vbTextCompare)
        ' The search page fills [browser title], where the other two pages fill [pagetitle].
        sSearchHTML = Replace(sSearchHTML, "[browser title]", "Search - " & sProjectName, , , vbTextCompare)
        sSearchHTML = Replace(sSearchHTML, "[HighlightPageID]", "1", , , vbTextCompare)

        ' Same mapping of the default search condition as in frames mode.
        If Strings.UCase(Session(sProjectName & "_prop_DefaultSearchCondition")) = "EXACT PHRASE" Then
            sSearchHTML = Replace(sSearchHTML, "[default condition]", "phrase", , , vbTextCompare)
        End If
        If Strings.UCase(Session(sProjectName & "_prop_DefaultSearchCondition")) = "ALL WORDS" Then
            sSearchHTML = Replace(sSearchHTML, "[default condition]", "all", , , vbTextCompare)
        End If
        If Strings.UCase(Session(sProjectName & "_prop_DefaultSearchCondition")) = "ANY WORDS" Then
            sSearchHTML = Replace(sSearchHTML, "[default condition]", "any", , , vbTextCompare)
        End If

        ' [page name] labels each special page: "search" here and "index" below.
        sSearchHTML = Replace(sSearchHTML, "[page name]", "search", , , vbTextCompare)

        objStreamWriterContents = New StreamWriter(sProjectPath & sPublishFolder & "\_search.htm", False, System.Text.Encoding.UTF8)
        objStreamWriterContents.Write(sSearchHTML)
        objStreamWriterContents.Close()

        Dim sIndexHTML As String
        ' Built with an empty target argument, like the hidden index in the flat frame.
        sIndexHTML = _Misc.BuildIndex(sProjectName, sProjectPath, Session, Application, "", "static", cn, Request, sFilterPageID)

        sIndexHTML = Replace(sSkinHTML, "[page]", sIndexHTML, , , vbTextCompare)
        sIndexHTML = Replace(sIndexHTML, "[pagetitle]", "Index - " & sProjectName, , , vbTextCompare)
        sIndexHTML = Replace(sIndexHTML, "[HighlightPageID]", "1", , , vbTextCompare)
        sIndexHTML = Replace(sIndexHTML, "[page name]", "index", , , vbTextCompare)

        objStreamWriterContents = New StreamWriter(sProjectPath & sPublishFolder & "\_index.htm", False, System.Text.Encoding.UTF8)
        objStreamWriterContents.Write(sIndexHTML)
        objStreamWriterContents.Close()

    End Function

End Class
