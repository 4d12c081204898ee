''' <summary>A6-A8: the editor's insert dialogs, images and global replace, through the HTTP calls that the shell and its dialogs make.</summary>
<Collection("web host")>
Public Class InsertDialogsTests

    ''' <summary>
    ''' The host is shared by the whole "web host" collection, so every project here has its own
    ''' i14-prefixed name.
    ''' </summary>
    Private ReadOnly site As WebHost

    Public Sub New(ByVal site As WebHost)
        Me.site = site
    End Sub

    ''' <summary>The shell's SAVEPAGE of the editor's HTML.</summary>
    Private Shared Sub Save(ByVal browser As Browser, ByVal project As String, ByVal html As String)
        ' The html value is sent as given and becomes the welcome page that Page renders,
        ' placeholders included.
        browser.Ajax("action=SAVEPAGE", "projectname=" & project, "pageid=welcome", "pagehtml=" & html)
    End Sub

    ''' <summary>The welcome page as a user sees it in the page frame.</summary>
    Private Function Page(ByVal project As String, ByVal username As String) As String
        ' A fresh Browser, not the admin's, so the page is rendered for the given username:
        ' default.aspx picks the user, then page.aspx renders the welcome page in that visit.
        Dim browser As New Browser(site)
        browser.Get(project & "/default.aspx?username=" & username)
        Return browser.Get(project & "/page.aspx?pageid=welcome")
    End Function

    ''' <summary>The HTML that a dialog gives back to the editor: getRadWindow().close("...") after a postback.</summary>
    Private Shared Function Closed(ByVal html As String) As String
        ' The lazy match stops at the first "); and Regex.Unescape turns escapes such as \" and \n
        ' back into characters. The result is "" when the page has no close call.
        Return Regex.Unescape(Regex.Match(html, "getRadWindow\(\)\.close\(""(.*?)""\);").Groups(1).Value)
    End Function

    <Fact>
    Public Sub A6_WhatTheInsertDialogsOfferIsSavedIntoThePageAndRendered()
        Dim browser = site.AdminBrowser("i14insert")
        site.Sql("i14insert/data/project.sdf", "INSERT INTO _Variables VALUES ('i14var', 'the value of i14var')")
        ' The object's text holds a newline and an apostrophe, the two characters that would break
        ' a single-quoted script string.
        File.WriteAllText(site.FilePath("i14insert/PageObject_Box.htm"), "<!--A box-->" & vbLf & "<div class=""box"">It's a box</div>")
        Assert.Contains("{""Name"":""InsertVariable"",""Text"":""Insert Variable""}", browser.Html) ' a tool of the editor's toolbar
        Dim variables = browser.Get("_engine/InsertVariable.aspx?projectname=i14insert")
        Assert.Contains("onclick=""insertObject(this)"" title=""the value of i14var""><input type=""hidden"" value=""[i14var]""/>", variables)
        Dim objects = browser.Get("_engine/InsertPageObject.aspx?projectname=i14insert")
        Dim literal = WebUtility.HtmlDecode(Regex.Match(objects, "insertObject\('([^']*)'\)").Groups(1).Value) ' the project's object, as a string
        Assert.DoesNotMatch("['\n]", literal) ' a valid script string
        ' Unescaping the literal must give back the file's text exactly.
        Dim box = Regex.Unescape(literal)
        Assert.Equal(File.ReadAllText(site.FilePath("i14insert/PageObject_Box.htm")), box)
        ' A built-in object, found by its title and decoded from its hidden value.
        Dim note = WebUtility.HtmlDecode(Regex.Match(objects, "insertObject\(this\)"" title=""A shaded box for a note""><input type=""hidden"" value=""([^""]*)""").Groups(1).Value)
        Assert.Contains("linkpage.aspx", browser.Get("_engine/linkpage.aspx?projectname=i14insert"))
        Assert.Contains("Value%3d%22welcome%22", browser.Html) ' the tree to pick the linked page from
        ' The checkbox name carries an index (CheckBoxList1$n), so it is read from the page rather
        ' than assumed.
        Dim mobile = Regex.Match(browser.Get("_engine/InsertCondition.aspx?projectname=i14insert"), "name=""(CheckBoxList1\$\d+)"" value=""mobile""").Groups(1).Value
        ' The placeholder is replaced so the test can look for this text in the rendered page.
        Dim skin = Closed(browser.Post(mobile & "=mobile", "btnInsert=Insert")).Replace("Enter Conditional Content Here", "Mobile only")
        ' [i14var] renders as the variable's value, and the link to default.aspx?pageid=welcome
        ' renders as page.aspx?pageid=welcome.
        Save(browser, "i14insert", "<p>[i14var]</p>" & box & note & "<a href=""default.aspx?pageid=welcome"">Welcome</a>" & skin)
        Dim shown = Page("i14insert", "public")
        Assert.Contains("<p>the value of i14var</p><!--A box-->" & vbLf & "<div class=""box"">It's a box</div><!--A shaded box for a note--><table class=""note""", shown)
        Assert.Contains("<a href=""page.aspx?pageid=welcome"">Welcome</a>", shown)
        Assert.DoesNotContain("Mobile only", shown) ' the reader's skin is indigo
    End Sub

    <Fact>
    Public Sub A6_AConditionByUserOrBySqlShowsItsTextToThoseUsersAndHidesItFromOthers()
        Dim browser = site.AdminBrowser("i14users")
        browser.Get("_engine/InsertCondition.aspx?projectname=i14users")
        ' Each dialog is loaded by a Get before its Insert post; the user condition checks the
        ' first user box, admin.
        Dim byName = Closed(browser.Post("chkUsers$0=admin", "btnInsertUserCondition=Insert")).Replace("Enter Conditional Content Here", "For admin")
        browser.Get("_engine/InsertCondition.aspx?projectname=i14users")
        Dim bySql = Closed(browser.Post("txtSQLStatement=SELECT [username] FROM _Users WHERE [security group] = ""Public""", "btnInsertSQLCondition=Insert")).Replace("Enter Conditional Content Here", "For the public")
        Save(browser, "i14users", byName & bySql)
        ' Each call to Page makes its own browser, so the two views do not share a session.
        Dim adminSees = Page("i14users", "admin"), publicSees = Page("i14users", "public")
        Assert.Contains("For admin", adminSees)
        Assert.DoesNotContain("For the public", adminSees)
        Assert.Contains("For the public", publicSees)
        Assert.DoesNotContain("For admin", publicSees)
    End Sub

    <Fact>
    Public Sub A7_AnUploadedOrPastedImageIsStoredUnderTheProjectsImagesAndInserted()
        Dim browser = site.AdminBrowser("i14images")
        ' An image from the engine serves as the upload's bytes, and the download proves it is
        ' stored unchanged under the project's images folder.
        Dim image = File.ReadAllBytes(site.FilePath("_engine/images/checkmark.png"))
        browser.Get("_engine/QuickImageUpload.aspx?projectname=i14images")
        browser.PostMultipart("File1", "shot.png", image, "btnUpload=Upload")
        Assert.Contains("parent.$find(""editor1"").pasteHtml(""<img src='images/shot.png'/>"");", browser.Html)
        Assert.Equal(image, New WebClient().DownloadData(site.Url("i14images/images/shot.png")))
        ' A pasted image arrives as a base64 data URL and must be stored with the same bytes.
        browser.Ajax("action=SAVEPASTEIMAGE", "projectname=i14images", "filename=pasted_1.png", "ImageStream=data:image/png;base64," & Convert.ToBase64String(image))
        Assert.Equal(image, New WebClient().DownloadData(site.Url("i14images/images/pasted_1.png")))
    End Sub

    <Fact>
    Public Sub A8_GlobalReplaceChangesThePagesThatHoldTheText_AndLeavesTheOthersUntouched()
        Dim browser = site.AdminBrowser("i14replace")
        ' This page lacks the search text, so it must come back unchanged. The search "START page"
        ' also matches "start page", which makes exactly one page updated.
        Dim before = site.Sql("i14replace/data/project.sdf", "SELECT html FROM _HelpPages WHERE id = 'pdf_contents'")
        browser.Get("_engine/GlobalReplace.aspx?projectname=i14replace")
        Assert.Contains("1 pages updated.", browser.Post("txtSearchText=START page", "txtReplaceText=home page", "__EVENTTARGET=btnReplaceAll"))
        Assert.Contains("This is the home page of your help system.", Page("i14replace", "public"))
        Assert.Equal(before, site.Sql("i14replace/data/project.sdf", "SELECT html FROM _HelpPages WHERE id = 'pdf_contents'"))
    End Sub

    <Fact>
    Public Sub A8_ALockedDemoProjectRefusesGlobalReplace()
        site.CreateProject(site.EvaluatingBrowser(), "i14demo")
        ' An empty locked.txt is enough to lock the project.
        File.WriteAllText(site.FilePath("i14demo/data/locked.txt"), "")
        Dim browser = site.EvaluatingBrowser()
        browser.Get("i14demo/default.aspx?username=admin")
        browser.Get("_engine/GlobalReplace.aspx?projectname=i14demo")
        Assert.Contains("This demo project cannot be modified.", browser.Post("txtSearchText=start page", "txtReplaceText=home page", "__EVENTTARGET=btnReplaceAll"))
        ' The refused replace leaves the start page's text as it was.
        Assert.Contains("This is the start page", Page("i14demo", "public"))
    End Sub

End Class
