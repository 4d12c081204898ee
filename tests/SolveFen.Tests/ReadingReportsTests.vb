''' <summary>V6-V9: attachments, reports, skins and variable prompts of a project, read over the web host.</summary>
<Collection("web host")>
Public Class ReadingReportsTests

    ''' <summary>
    ''' The shared site of the "web host" collection. These tests use I12-prefixed project names.
    ''' </summary>
    Private ReadOnly site As WebHost

    Public Sub New(ByVal site As WebHost)
        Me.site = site
    End Sub

    <Fact>
    Public Sub V6_AFileAttachedToAPageDownloads()
        Dim browser = site.AdminBrowser("I12Download")
        Directory.CreateDirectory(site.FilePath("I12Download/data/welcome"))
        File.WriteAllText(site.FilePath("I12Download/data/welcome/guide.txt"), "the attached guide")
        ' The file parameter is a URL-encoded path relative to the project folder. The response
        ' body is exactly the file's text.
        Assert.Equal("the attached guide", browser.Get("I12Download/page.aspx?pageid=welcome&file=data%2fwelcome%2fguide.txt"))
        ' a file outside the project folder is not sent; the page shows
        Assert.Contains("This is the start page", browser.Get("I12Download/page.aspx?pageid=welcome&file=../_engine/config/Application.sdf"))
    End Sub

    <Fact>
    Public Sub V7_TheReportsPageListsTheReportsAndShowsOne()
        Dim browser = site.AdminBrowser("I12Reports")
        Dim report = site.FilePath("_engine/reports/I12 Report.htm")
        ' Reports in _engine/reports are listed for every project, and [project name] is replaced
        ' with the project's name.
        File.WriteAllText(report, "<h1>Report of [project name]</h1>")
        Try
            Dim list = browser.Get("I12Reports/page.aspx?pageid=reports")
            ' The list links each report by its file name without .htm.
            Assert.Contains("<a href='page.aspx?pageid=reports&sys=I12 Report'>", list)
            Assert.Contains("<a href='../_engine/reports/broken_links.aspx?projectname=I12Reports'>", list)
            Assert.Contains("<h1>Report of I12Reports</h1>", browser.Get("I12Reports/page.aspx?pageid=reports&sys=I12%20Report"))
        Finally
            ' The report file is deleted even on failure, so other projects' report lists don't
            ' keep it.
            File.Delete(report)
        End Try
    End Sub

    <Fact>
    Public Sub V7_TheBrokenLinksReportShowsTheBrokenLinks()
        Dim browser = site.AdminBrowser("I12Broken")
        ' The welcome page gets seven links: an unknown page, a known page, a missing anchor, an
        ' anchor, a link to that anchor, a missing PDF and an existing image.
        site.Sql("I12Broken/data/project.sdf", "UPDATE _HelpPages SET html = '<a href=""default.aspx?pageid=nosuch"">a</a><a href=""default.aspx?pageid=welcome"">b</a>" &
                 "<a href=""#gone"">c</a><a name=""here""></a><a href=""#here"">d</a><a href=""docs/missing.pdf"">e</a><a href=""images/preview.png"">f</a>' WHERE id = 'welcome'")
        Dim report = browser.Get("_engine/reports/broken_links.aspx?projectname=I12Broken")
        Dim broken = Regex.Matches(report, "class=""BrokenLinkURL"">([^<]*)<").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
        ' Exactly three links are broken, in page order. The missing file is reported as a full
        ' URL under the site.
        Assert.Equal(New String() {"default.aspx?pageid=nosuch", "#gone", site.Url("I12Broken/docs/missing.pdf")}, broken)
        ' The report links to the page that holds the broken links.
        Assert.Contains("<a href=""../../I12Broken/page.aspx?pageid=welcome"">Welcome</a>", report)
    End Sub

    <Fact>
    Public Sub V7_TheSystemReportsListUnusedImagesAndPendingComments()
        Dim browser = site.AdminBrowser("I12System")
        ' The admin page's HTML is URL-encoded here. Decoded, it holds the pending comments report
        ' entry with its [project name] placeholder.
        Assert.Contains("externalURL=""../_engine/reports_pendingcomments.aspx?projectname=[project name]""", WebUtility.UrlDecode(browser.Html))
        Dim images = browser.Get("_engine/reports_unusedimages.aspx?projectname=I12System")
        Assert.Contains(">preview.png</a>", images)
        ' The cover page image is named by the PDF cover page, so it doesn't count as unused.
        Assert.DoesNotContain(">pdf coverpage heading.png</a>", images) ' named by the PDF cover page
        site.Sql("I12System/data/project.sdf", "INSERT INTO _Comments (pageid, comment, [created date], status, fullname) VALUES " &
                 "('welcome', 'Please approve', datetime('now'), 'Pending', 'Bob'), ('welcome', 'Shown', datetime('now'), 'Visible', 'Amy')")
        Dim comments = browser.Get("_engine/reports_pendingcomments.aspx?projectname=I12System")
        Assert.Contains("<a href=""../I12System/default.aspx?pageid=welcome"" target=""_top"">Welcome</a> Bob: Please approve", comments)
        Assert.DoesNotContain("Shown", comments)
    End Sub

    <Fact>
    Public Sub V8_TheSkinListChangesTheSkinAndTheQueryNamesOne()
        Dim browser = site.AdminBrowser("I12Skin")
        Assert.Contains("onchange=""changeskin('indigo')""", browser.Get("I12Skin/default.aspx"))
        ' The ajax action changes the project's stored skin to mobile, and later page loads
        ' without a skin in the query use it.
        browser.Ajax("action=CHANGESKIN", "projectname=I12Skin", "skin=mobile")
        Dim mobile = browser.Get("I12Skin/default.aspx")
        Assert.Contains("<b>I12Skin</b>", mobile)
        Assert.Contains("<option selected=""selected"" value=""mobile"">", mobile)
        ' A skin in the query string overrides the stored skin for that request.
        Assert.Contains("<span class=""skin_title"">I12Skin</span>", browser.Get("I12Skin/default.aspx?skin=indigo"))
    End Sub

    <Fact>
    Public Sub V8_MobilePreviewAndAMobileBrowserGetTheMobileSkin()
        Dim browser = site.AdminBrowser("I12Mobile")
        Dim preview = browser.Get("_engine/MobilePreview.aspx?projectname=I12Mobile&skin=indigo&username=admin")
        Assert.Contains("src=""../I12Mobile/default.aspx?username=public&amp;skin=mobile""", preview)
        ' The preview frames the public mobile view. Its button reopens the project in the given
        ' skin and user.
        Assert.Contains("window.open(&#39;../I12Mobile/default.aspx?skin=indigo&amp;username=admin&#39;,&#39;_self&#39;)", preview)
        Assert.Contains("<b>I12Mobile</b>", browser.Get("I12Mobile/default.aspx?username=public&skin=mobile"))
        Dim request = CType(WebRequest.Create(site.Url("I12Mobile/default.aspx")), HttpWebRequest)
        ' A plain request with a phone's user agent and no skin in the query gets the mobile skin.
        request.UserAgent = "Mozilla/5.0 (iPhone; CPU iPhone OS 17_0 like Mac OS X) Mobile/15E148"
        Dim phone As String
        Using response = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
            phone = reader.ReadToEnd()
        End Using
        Assert.Contains("<b>I12Mobile</b>", phone)
        Assert.Contains("This is the start page", phone) ' flat: the page is in the skin, not in a frame
        Assert.DoesNotContain("id=""frame_page""", phone)
    End Sub

    <Fact>
    Public Sub V9_APromptedVariableIsAskedForSavedAndShown()
        Dim browser = site.AdminBrowser("I12Prompt")
        ' The value "prompt:" followed by text marks the variable as one to ask for, with that
        ' text as the question. The welcome page uses it as [company].
        site.Sql("I12Prompt/data/project.sdf", "INSERT INTO _Variables VALUES ('company', 'prompt:Your company name'); " &
                 "UPDATE _HelpPages SET html = '<p>By [company].</p>' WHERE id = 'welcome'")
        Assert.Contains("../_engine/VarPrompts.aspx?projectname=I12Prompt", browser.Get("I12Prompt/default.aspx"))
        Assert.Contains("Your company name", browser.Get("_engine/VarPrompts.aspx?projectname=I12Prompt"))
        Assert.Contains("parent.window.location.href=""../I12Prompt/default.aspx""", browser.Post("var_company=Acme & Sons", "btnOK=OK"))
        ' The saved value is stored HTML-encoded, so "&" is kept as "&amp;".
        Assert.Equal("Acme &amp; Sons", site.Sql("I12Prompt/data/project.sdf", "SELECT [variable value] FROM _Variables WHERE [variable name] = 'company'"))
        Assert.Contains("<p>By Acme &amp; Sons.</p>", browser.Get("I12Prompt/page.aspx?pageid=welcome"))
        ' Once the variable has a value, the project no longer points to the prompt page.
        Assert.DoesNotContain("VarPrompts.aspx", browser.Get("I12Prompt/default.aspx"))
    End Sub

End Class
