''' <summary>V2-V5: a reader logs in and out, searches, uses the index, comments and rates pages.</summary>
<Collection("web host")>
Public Class ReadingTests

    ''' <summary>
    ''' Host shared by the xUnit "web host" collection. xUnit passes the one instance to the
    ''' constructor and runs the collection's tests one after another, so each test uses a project
    ''' name of its own.
    ''' </summary>
    Private ReadOnly site As WebHost

    Public Sub New(ByVal site As WebHost)
        Me.site = site
    End Sub

    ''' <summary>A project from the template whose start page holds the given text after its own.</summary>
    Private Function Project(ByVal name As String, Optional ByVal startPageText As String = "") As Browser
        ' Creates the project as an evaluating user, then appends startPageText to the 'welcome'
        ' page's html with SQL's || concatenation. Finally it opens the shell with username=admin,
        ' so the browser it returns acts as the admin. With the default empty text the page keeps
        ' the template's html.
        Dim admin = site.EvaluatingBrowser()
        site.CreateProject(admin, name)
        site.Sql(name & "/data/project.sdf", "UPDATE _HelpPages SET html = html || '" & startPageText & "' WHERE ID = 'welcome'")
        admin.Get(name & "/default.aspx?username=admin")
        Return admin
    End Function

    ''' <summary>Posts the fields to the engine's ajax page, as the project's script does.</summary>
    Private Shared Function Ajax(ByVal browser As Browser, ByVal projectName As String, ParamArray ByVal fields() As String) As String
        ' The project name is added after the caller's fields, and the engine's answer is returned
        ' unchanged.
        Return browser.Ajax(fields.Concat({"projectname=" & projectName}).ToArray())
    End Function

    ''' <summary>
    ''' A browser that opens the shell without a username, so it sees the project as a public
    ''' reader; its Html then holds that shell.
    ''' </summary>
    Private Function Reader(ByVal projectName As String) As Browser
        Dim browser = site.EvaluatingBrowser()
        browser.Get(projectName & "/default.aspx")
        Return browser
    End Function

    Private Sub AddReader(ByVal projectName As String)
        ' The user 'reader' has the password 'secret' in lower case and the full name 'Rita
        ' Reader', which the login and comment tests expect.
        site.Sql(projectName & "/data/project.sdf", "INSERT INTO _Users VALUES ('reader', 'secret', 'Rita Reader', 'Public', 'False')")
    End Sub

    Private Function LogIn(ByVal browser As Browser, ByVal projectName As String, ByVal password As String) As String
        ' The login page is loaded first so that the following Post goes to its form.
        browser.Get("_engine/login.aspx?projectname=" & projectName)
        Return browser.Post("txtusername=reader", "txtpassword=" & password, "btnlogin=Login")
    End Function

    <Fact>
    Public Sub V2_ARestrictedProjectShowsTheLoginPromptUntilAReaderLogsInAndAfterTheyLogOut()
        Project("I12aLogin")
        AddReader("I12aLogin")
        ' Restriction is switched on directly in the properties table, after the project and its
        ' reader exist.
        site.Sql("I12aLogin/data/project.sdf", "UPDATE _Properties SET value = 'True' WHERE property = 'Restricted'")
        Dim browser = Reader("I12aLogin")
        Assert.Contains("src=""../_engine/login.aspx?projectname=I12aLogin""", browser.Html)
        Assert.Contains("class=""PageWrapper"" style=""display:none;""", browser.Html)
        Assert.Contains("The username or password is not valid.", LogIn(browser, "I12aLogin", "wrong"))
        Assert.Contains("The username or password is not valid.", LogIn(browser, "I12aLogin", "SECRET")) ' passwords keep their case
        ' A correct login answers with a script that moves the parent window to the shell. The
        ' browser does not run it, so the test loads the shell itself.
        Assert.Contains("parent.window.location.href=""../I12aLogin/default.aspx""", LogIn(browser, "I12aLogin", "secret"))
        Dim page = browser.Get("I12aLogin/default.aspx")
        Assert.Contains("Welcome Rita Reader", page)
        Assert.DoesNotContain("login.aspx", page)
        ' Only the tdpagewrapper cell's opening tag is checked, since other elements may still
        ' carry display:none.
        Assert.DoesNotContain("style=""display:none;""", Regex.Match(page, "<td id=""tdpagewrapper""[^>]*>").Value)
        Ajax(browser, "I12aLogin", "action=LOGOUT")
        Assert.Contains("src=""../_engine/login.aspx?projectname=I12aLogin""", browser.Get("I12aLogin/default.aspx"))
    End Sub

    <Fact>
    Public Sub V3_SearchFindsAPageByItsTextAndLinksToIt()
        Project("I12aSearch")
        Dim browser = Reader("I12aSearch")
        Assert.Contains("onclick=""DisplaySearchTab()""", browser.Html) ' the skin's contents tabs
        ' pageid=_search_ makes page.aspx show results. With an empty filter and condition,
        ' 'start' matches only the welcome page, which is linked and has the word highlighted.
        Dim results = browser.Get("I12aSearch/page.aspx?pageid=_search_&searchtext=start&filter=&condition=")
        Assert.Contains("Found 1 results matching your search", results)
        Assert.Contains("parent.loadpage('welcome')", results)
        Assert.Contains("<span class=""SearchResultsHighlight"">start</span>", results)
        Assert.Contains("id=""lstSearchFilter""", results)
    End Sub

    <Fact>
    Public Sub V3_ASearchThatFindsNothingOrLooksInAnUnknownSectionShowsNoResultsAndASectionOrAConditionNarrowsIt()
        Dim admin = Project("I12aFilter", "<span class=""conditional_start"">IF USER admin</span>Authors only<span class=""conditional_end"">end if</span>")
        ' Adds a Guide section holding a Setup page, so 'start' now appears twice: in the welcome
        ' text and in Setup's 'How to start the setup.'
        site.Sql("I12aFilter/data/project.sdf",
                 "UPDATE _contents SET [contents xml] = replace([contents xml], '<Node Text=""Welcome"" Value=""welcome"" />', " &
                 "'<Node Text=""Welcome"" Value=""welcome"" /><Node Text=""Guide"" Value=""guide""><Node Text=""Setup"" Value=""setup"" /></Node>'); " &
                 "INSERT INTO _HelpPages (ID, PageName, html) VALUES ('guide', 'Guide', '<p>Guide</p>'), ('setup', 'Setup', '<p>How to start the setup.</p>')")
        Dim browser = Reader("I12aFilter")
        Dim search = "I12aFilter/page.aspx?pageid=_search_&condition=allwords&searchtext="
        ' 'nowhere' gives 0 and an unknown section gives 0. filter=guide keeps only Setup, the
        ' page under Guide, giving 1, and searchall gives both pages, 2.
        Assert.Contains("Found 0 results", browser.Get(search & "nowhere"))
        Assert.Contains("Found 0 results", browser.Get(search & "start&filter=nosuchsection"))
        Dim section = browser.Get(search & "start&filter=guide")
        Assert.Contains("Found 1 results", section)
        Assert.Contains("parent.loadpage('setup')", section)
        Assert.Contains("Found 2 results", browser.Get(search & "start&filter=searchall"))
        ' 'authors' appears only inside the IF USER admin block, so the reader finds 0 and the
        ' admin browser from Project finds 1.
        Assert.Contains("Found 0 results", browser.Get(search & "authors"))
        Assert.Contains("Found 1 results", admin.Get(search & "authors"))
    End Sub

    <Fact>
    Public Sub V4_TheIndexListsEachKeywordWithItsPage()
        Project("I12aIndex")
        ' The keywords are comma-separated, and each word becomes its own index link to the
        ' welcome page, opened in frame_page.
        site.Sql("I12aIndex/data/project.sdf", "UPDATE _HelpPages SET keywords = 'greeting, zeta' WHERE ID = 'welcome'")
        Dim index = Ajax(Reader("I12aIndex"), "I12aIndex", "action=INDEX")
        Assert.Contains("<div class=""keywordindex"">", index)
        Assert.Matches("<a href=""page.aspx\?pageid=welcome""[^>]*target=""frame_page"">\s*greeting\s*</a>", index)
        Assert.Matches("greeting\s*</a><br><a href=""page.aspx\?pageid=welcome""[^>]*>zeta\s*</a>", index) ' sorted by the words alone
    End Sub

    <Fact>
    Public Sub V4_V5_EveryClientFunctionTheReadingVariablesCallIsDefinedInTheEngineScript()
        Project("I12aScript", "[welcome user][search][index][contents tabs][expand contents][rate page][was this helpful][comments]")
        Dim page = Reader("I12aScript").Get("I12aScript/page.aspx?pageid=welcome")
        Dim script = New Browser(site).Get("_engine/project.js")
        ' Collects, once each, the first function called in every on-event attribute, allowing a
        ' leading 'return ' and 'parent.'. For example, onclick="parent.loadpage('x')" yields
        ' loadpage.
        Dim called = Regex.Matches(page, "on(?:click|keypress|keyup|mouseover|mouseout|change)=""(?:return )?(?:parent\.)?(\w+)\(").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).Distinct().ToList()
        ' These two checks make sure the variables' markup was really found, so the loop cannot
        ' pass on an empty list.
        Assert.Contains("ExpandContents", called)
        Assert.Contains("ProcessStarSelection", called)
        ' Apart from window and document, every name needs a 'function name(' definition in
        ' project.js.
        For Each name In called.Where(Function(f) f <> "window" And f <> "document")
            Assert.True(script.Contains("function " & name & "("), name & " is not defined in project.js")
        Next
    End Sub

    <Fact>
    Public Sub V5_AReaderCommentsAndTheAdminHidesAndDeletesTheComment()
        Dim admin = Project("I12aComment", "[comments]")
        Dim browser = Reader("I12aComment")
        ' The reader is not logged in, so the comment appears under the heading Anonymous.
        Ajax(browser, "I12aComment", "action=ADDCOMMENT", "pageid=welcome", "comment=Clear and short")
        Dim page = browser.Get("I12aComment/page.aspx?pageid=welcome")
        Assert.Contains("<div class=""comment_body"">Clear and short</div>", page)
        Assert.Contains("<span class=""comment_heading"">Anonymous</span>", page)
        ' The comment's number is read from its row's trComment id for the admin's actions below.
        Dim id = Regex.Match(page, "id=""trComment(\d+)""").Groups(1).Value
        Assert.Contains("ChangeCommentStatus('" & id & "')", admin.Get("I12aComment/page.aspx?pageid=welcome"))
        ' Once hidden, the comment is gone from the reader's page but still on the admin's.
        ' Deleting it then leaves the table empty, and Sql returns the count as text.
        Ajax(admin, "I12aComment", "action=CHANGECOMMENTSTATUS", "commentid=" & id, "status=Hidden")
        Assert.DoesNotContain("Clear and short", browser.Get("I12aComment/page.aspx?pageid=welcome"))
        Assert.Contains("Clear and short", admin.Get("I12aComment/page.aspx?pageid=welcome"))
        Ajax(admin, "I12aComment", "action=DELETECOMMENT", "commentid=" & id)
        Assert.Equal("0", site.Sql("I12aComment/data/project.sdf", "SELECT count(*) FROM _Comments"))
    End Sub

    <Fact>
    Public Sub V5_RatingsShowTheirAverageAndWasThisHelpfulIsStoredHidden()
        Project("I12aRate", "[rate page][was this helpful][comments]")
        Dim browser = Reader("I12aRate")
        ' Two ratings, 5 and 2, go to the same page, which must then show both in its count and
        ' their average in the star strip's width.
        Ajax(browser, "I12aRate", "action=RATEPAGE", "pageid=welcome", "stars=5")
        Ajax(browser, "I12aRate", "action=RATEPAGE", "pageid=welcome", "stars=2")
        Dim page = browser.Get("I12aRate/page.aspx?pageid=welcome")
        Assert.Contains("id=""divorangestars"" style=""background-image:url(../_engine/images/yellowstars.png);width:80px", page) ' 7 stars / 2 ratings, rounded
        Assert.Contains("title=""2 Ratings""", page)
        Assert.Contains("AddHelpfulComment('welcome','no',", page)
        ' A 'no' answer is stored with status hidden and the username sent. Sql joins the selected
        ' columns with '|', and the hidden comment stays off the reader's page.
        Ajax(browser, "I12aRate", "action=ADDHELPFULCOMMENT", "pageid=welcome", "helpful=no", "comment=Too short", "username=public")
        Assert.Equal("no|hidden|public", site.Sql("I12aRate/data/project.sdf", "SELECT helpful, status, username FROM _Comments WHERE comment = 'Too short'"))
        Assert.DoesNotContain("Too short", browser.Get("I12aRate/page.aspx?pageid=welcome"))
    End Sub

    <Fact>
    Public Sub V5_ACommentOnARestrictedProjectCarriesTheLoggedInReadersName()
        Project("I12aClosed", "[comments]")
        AddReader("I12aClosed")
        site.Sql("I12aClosed/data/project.sdf", "UPDATE _Properties SET value = 'True' WHERE property = 'Restricted'")
        Dim browser = Reader("I12aClosed")
        LogIn(browser, "I12aClosed", "secret")
        ' The login's redirect script is not run, so the shell is loaded before commenting.
        browser.Get("I12aClosed/default.aspx")
        Ajax(browser, "I12aClosed", "action=ADDCOMMENT", "pageid=welcome", "comment=Seen from inside")
        ' The comment takes the logged-in reader's username and full name instead of Anonymous.
        Assert.Equal("reader|Rita Reader", site.Sql("I12aClosed/data/project.sdf", "SELECT username, fullname FROM _Comments"))
        Assert.Contains("<span class=""comment_heading"">Rita Reader</span>", browser.Get("I12aClosed/page.aspx?pageid=welcome"))
        ' A new browser without a login still gets the login frame.
        Assert.Contains("login.aspx?projectname=I12aClosed", Reader("I12aClosed").Html)
    End Sub

End Class
