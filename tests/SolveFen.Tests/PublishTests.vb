Imports System.IO.Compression

''' <summary>P1-P5: the publish dialog and its outputs, from a project with several pages.</summary>
<Collection("web host")>
Public Class PublishTests

    ''' <summary>
    ''' The shared site of the "web host" collection, where each test makes its own project.
    ''' </summary>
    Private ReadOnly site As WebHost

    Public Sub New(ByVal site As WebHost)
        Me.site = site
    End Sub

    ''' <summary>A project with the pages Welcome, Getting Started (holding Install and Configure), as its admin sees it.</summary>
    Private Function ProjectWithPages(ByVal name As String) As Browser
        Dim browser = site.EvaluatingBrowser()
        site.CreateProject(browser, name)
        ' Three pages are added. The contents XML is rewritten so Welcome is followed by a Getting
        ' Started node holding Install and Configure. The replace matches only the exact Welcome
        ' node text, and any other text leaves the contents unchanged.
        site.Sql(name & "/data/project.sdf",
            "INSERT INTO _HelpPages (ID, PageName, html, type, keywords) VALUES " &
            "('start', 'Getting Started', '<p>Start with zebras.</p>', '', 'zebra'), " &
            "('install', 'Install', '<p>Install the giraffe kit.</p>', '', 'giraffe'), " &
            "('configure', 'Configure', '<p>Configure the okapi settings.</p>', '', 'okapi'); " &
            "UPDATE _Contents SET [contents xml] = replace([contents xml], '<Node Text=""Welcome"" Value=""welcome"" />', " &
            "'<Node Text=""Welcome"" Value=""welcome"" /><Node Text=""Getting Started"" Value=""start"">" &
            "<Node Text=""Install"" Value=""install"" /><Node Text=""Configure"" Value=""configure"" /></Node>')")
        ' The project is opened as admin before the publish dialog is loaded for it.
        browser.Get(name & "/default.aspx?username=admin")
        browser.Get("_engine/publish.aspx?projectname=" & name)
        Return browser
    End Function

    ''' <summary>
    ''' Each part is searched from the index where the previous part was found, not after its end.
    ''' So consecutive equal or overlapping parts may match at the same place. In "abcab", "ab" is
    ''' found at 0 and then "b" at 1.
    ''' </summary>
    Private Shared Sub InOrder(ByVal text As String, ParamArray ByVal parts() As String)
        Dim at = 0
        For Each part In parts
            Dim found = text.IndexOf(part, at)
            Assert.True(found >= 0, part & " missing or out of order")
            at = found
        Next
    End Sub

    Private Function Unzipped(ByVal zip As String, ByVal entry As String) As String
        ' Each zip is extracted once into a sibling "-unzipped" folder, and later calls for the
        ' same zip read from it. P5 reads two entries of one zip this way.
        Dim folder = site.FilePath(Path.GetFileName(zip) & "-unzipped")
        If Not Directory.Exists(folder) Then ZipFile.ExtractToDirectory(site.FilePath(zip), folder)
        Return File.ReadAllText(Path.Combine(folder, entry))
    End Function

    <Fact>
    Public Sub P1_TheDialogListsEarlierOutputsAndDeletesOne()
        Dim browser = ProjectWithPages("I18Dialog")
        Dim earlier = site.FilePath("I18Dialog/earlier")
        Directory.CreateDirectory(earlier)
        ' Two empty files are enough for the dialog to list "earlier" as an earlier output with a
        ' delete link.
        File.WriteAllText(Path.Combine(earlier, "default.htm"), "")
        File.WriteAllText(Path.Combine(earlier, "AppStyles.css"), "")
        Assert.Contains("DeletePublishFolder('I18Dialog','earlier')", browser.Get("_engine/publish.aspx?projectname=I18Dialog"))
        ' as the dialog's DeletePublishFolder posts it
        Call New WebClient().UploadValues(site.Url("_engine/ajaxaction.aspx"), New Specialized.NameValueCollection From {{"action", "DELETEPUBLISHFOLDER"}, {"projectname", "I18Dialog"}, {"foldername", "earlier"}})
        Assert.False(Directory.Exists(earlier))
        Assert.DoesNotContain("'earlier'", browser.Get("_engine/publish.aspx?projectname=I18Dialog"))
    End Sub

    <Fact>
    Public Sub P2_StaticHelpInFramesAndFlatFormatHoldsThePagesContentsIndexAndSearch()
        Dim browser = ProjectWithPages("I18Static")
        ' The response names the published default.htm, inside the project folder.
        Assert.Contains("I18Static/framed/default.htm", browser.Post("btnPublishStatic=Publish", "txtPublishFolder=framed", "lstHelpFormat=Frames"))
        Assert.Contains("giraffe kit", File.ReadAllText(site.FilePath("I18Static/framed/install.htm")))
        Assert.Contains("src=""welcome.htm""", File.ReadAllText(site.FilePath("I18Static/framed/default.htm")))
        Assert.Contains("href=""style_indigo.css""", File.ReadAllText(site.FilePath("I18Static/framed/default.htm"))) ' the skin's own look
        ' The contents script must hold the Welcome link, then the Getting Started folder variable
        ' xstart, then Install added into xstart. This matches the tree built in ProjectWithPages.
        InOrder(File.ReadAllText(site.FilePath("I18Static/framed/contents_data.js")),
                "gLnk('R', '&nbsp;Welcome&nbsp;', 'welcome.htm')", "xstart = insFld(foldersTree", "insDoc(xstart, gLnk('R', '&nbsp;Install&nbsp;', 'install.htm'))")
        Assert.Contains("<a href=""configure.htm"" title=""Page: Configure"" target=""basefrm"">okapi", File.ReadAllText(site.FilePath("I18Static/framed/_keywordindex.htm")))
        Assert.Contains("Configure the okapi settings. ||configure.htm", File.ReadAllText(site.FilePath("I18Static/framed/searchIndex.js")))
        For Each script In {"ftiens4.js", "ua.js", "searchEngine.js", "static_functions.js", "static_page.js"}
            Assert.True(File.Exists(site.FilePath("I18Static/framed/" & script)), script)
        Next
        ' Code page 28591 maps each byte to one character, so the zip's stored entry names can be
        ' found as plain text.
        Assert.Contains("contents_data.js", File.ReadAllText(site.FilePath("I18Static/HelpSystem.zip"), Text.Encoding.GetEncoding(28591)))
        browser.Get("_engine/publish.aspx?projectname=I18Static")
        browser.Post("btnPublishStatic=Publish", "txtPublishFolder=flat", "lstHelpFormat=Flat")
        Dim page = File.ReadAllText(site.FilePath("I18Static/flat/install.htm"))
        ' Each flat page carries in order the tree script, the skin header, the contents, the
        ' keyword index, the search box and then the page's own text.
        InOrder(page, "<script src=""ftiens4.js""></script>", "class=""skin_header""", "display_contents()", "<div class=""keywordindex"">", "id=""txtsearch""", "giraffe kit")
        Assert.Contains("id=""divSearchResults""", File.ReadAllText(site.FilePath("I18Static/flat/_search.htm")))
        Assert.DoesNotContain("findObj([HighlightPageID])", File.ReadAllText(site.FilePath("I18Static/flat/_index.htm"))) ' a script error on the index page
    End Sub

    <Fact>
    Public Sub P3_ThePdfManualHoldsThePagesInContentsOrderWithBookmarksAndPageNumbers()
        Dim browser = ProjectWithPages("I18Pdf")
        Assert.Contains("PDF Created Successfully", browser.Post("btnPublishPDF=Publish", "txtPDFTitle=Zoo Manual"))
        Dim pdf = File.ReadAllBytes(site.FilePath("I18Pdf/docs/manual.pdf"))
        Dim latin1 = Text.Encoding.GetEncoding(28591)
        Dim words As New Text.StringBuilder
        ' Decoding as Latin-1 keeps one character per byte, so the match indexes are byte offsets
        ' into the PDF.
        For Each stream As Match In Regex.Matches(latin1.GetString(pdf), "stream\r?\n(.*?)\r?\nendstream", RegexOptions.Singleline)
            ' The first two bytes of each stream, the zlib header of a Flate stream, are skipped
            ' because DeflateStream reads raw deflate data.
            Using inflated As New DeflateStream(New MemoryStream(pdf, stream.Groups(1).Index + 2, stream.Groups(1).Length - 2), CompressionMode.Decompress), reader As New StreamReader(inflated, latin1)
                For Each line In reader.ReadToEnd().Split(ChrW(10))
                    For Each hex As Match In Regex.Matches(line, "<([0-9A-F]*)> Tj")
                        ' Each Tj hex string is decoded two digits per character, so <5A6F6F>
                        ' gives "Zoo".
                        words.Append(String.Concat(Enumerable.Range(0, hex.Groups(1).Length \ 2).Select(Function(i) ChrW(Convert.ToInt32(hex.Groups(1).Value.Substring(i * 2, 2), 16)))))
                    Next
                    ' Each line ending in Td moves the text position, and a "|" is appended there.
                    ' This keeps separately placed runs, such as page numbers, apart in the
                    ' collected text.
                    If line.EndsWith(" Td") Then words.Append("|")
                Next
            End Using
        Next
        ' Title, chapter headings and contents entries come first, then runs of separated page
        ' numbers. After them come the page texts in contents order and the keyword index with its
        ' numbers.
        InOrder(words.ToString(), "Zoo Manual", "Chapter 1: Welcome", "Chapter 2: Getting Started", "Install", "Configure", "|1|2|2|2|3",
                "This is the start page", "Start with zebras.", "Install the giraffe kit.", "Configure the okapi settings.", "zebra", "|2|2|2")
        ' The outline holds a bookmark titled with the Getting Started page.
        Assert.Contains("/Title (Getting Started)", latin1.GetString(pdf))
    End Sub

    <Fact>
    Public Sub P4_TheSingleHtmlFileHoldsAllPagesInContentsOrder()
        Dim browser = ProjectWithPages("I18Single")
        browser.Post("btnPublishStatic=Publish", "txtPublishFolder=single", "lstHelpFormat=Single HTML File")
        ' The single file holds every page's text in contents order.
        InOrder(File.ReadAllText(site.FilePath("I18Single/single/default.htm")), "This is the start page", "Start with zebras.", "Install the giraffe kit.", "Configure the okapi settings.")
        Assert.True(File.Exists(site.FilePath("I18Single/HelpSystem.zip")))
    End Sub

    <Fact>
    Public Sub P5_TheWordManualIsZippedWithItsDocFiles()
        Dim browser = ProjectWithPages("I18Word")
        ' Configure is given two comma-separated keywords, so the Word output can show each one.
        site.Sql("I18Word/data/project.sdf", "UPDATE _HelpPages SET keywords = 'okapi,settings' WHERE ID = 'configure'")
        Assert.Contains("Word Manual Created Successfully", browser.Post("btnPublishWord=Publish"))
        InOrder(Unzipped("I18Word/docs/WordManual.zip", "WordManual.doc"), "This is the start page", "Start with zebras.", "Install the giraffe kit.", "Configure the okapi settings.")
        Assert.Contains("okapi", Unzipped("I18Word/docs/WordManual.zip", "Index.doc"))
        ' Each keyword appears wrapped in dashes and followed by a comma.
        Assert.Contains("-okapi-,-settings-,", Unzipped("I18Word/docs/WordManual.zip", "WordManual.doc")) ' each keyword of the page
    End Sub

    <Fact>
    Public Sub StaticHelpOfAFilterPageHoldsOnlyItsSubtree()
        Dim browser = ProjectWithPages("I18Filter")
        ' A direct request with FilterPageID=start publishes only the start page and the pages
        ' under it.
        browser.Get("_engine/publish_static.aspx?projectname=I18Filter&FilterPageID=start&publishfolder=part&format=Flat")
        Assert.True(File.Exists(site.FilePath("I18Filter/part/configure.htm")))
        Assert.False(File.Exists(site.FilePath("I18Filter/part/welcome.htm")))
        Assert.DoesNotContain("welcome.htm", File.ReadAllText(site.FilePath("I18Filter/part/contents_data.js")))
    End Sub

    <Fact>
    Public Sub AnInvalidPublishFolderIsRefused()
        Dim browser = ProjectWithPages("I18Invalid")
        ' A colon makes the folder name invalid, and the refusal leaves no such folder behind.
        Assert.Contains("The Publish folder is not valid", browser.Post("btnPublishStatic=Publish", "txtPublishFolder=a:b", "lstHelpFormat=Frames"))
        Assert.False(Directory.Exists(site.FilePath("I18Invalid/a:b")))
        ' a single HTML file is written into a folder inside the project, never into the project's own folder
        Assert.Contains("The publish folder must be inside the project folder.", browser.Get("_engine/publish_pdf.aspx?projectname=I18Invalid&type=SingleHTMLFile&publishfolder="))
        ' The project's data file must still exist after the request with an empty publish folder.
        Assert.True(File.Exists(site.FilePath("I18Invalid/data/project.sdf")))
    End Sub

End Class
