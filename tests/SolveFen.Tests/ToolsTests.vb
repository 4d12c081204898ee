''' <summary>T1-T6: the Tools menu and its pages (about, backup, more, properties, users), as a project's admin uses them.</summary>
<Collection("web host")>
Public Class ToolsTests

    Private ReadOnly site As WebHost

    Public Sub New(ByVal site As WebHost)
        Me.site = site
    End Sub

    ''' <summary>A new project, and an admin session in it that evaluates the given edition.</summary>
    Private Function Admin(ByVal project As String, Optional ByVal edition As String = "Enterprise Edition") As Browser
        ' The project is made in one evaluating session. The returned session then evaluates the
        ' requested edition, so a Lite test gets a Lite admin in a normally created project.
        site.CreateProject(site.EvaluatingBrowser(), project)
        Dim browser = site.EvaluatingBrowser(edition)
        browser.Get(project & "/default.aspx?username=admin")
        Return browser
    End Function

    <Fact>
    Public Sub T1_EveryMenuLinkReachesItsPage()
        Dim browser = Admin("I17Menu")
        ' Each entry is "controlId pageName", split at the space: for example, "imgusers
        ' tools_users" clicks imgusers and expects tools_users.aspx.
        For Each link In {"LinkBackup tools_backup", "imgusers tools_users", "linkVariables tools_variables", "LinkPageTemplates tools_PageTemplates",
                          "linkTranslation tools_translations", "LinkMoreTools tools_more", "linkProperties tools_Properties",
                          "LinkSecurityGroups tools_SecurityGrouplist", "linkSkins tools_skins", "linkStyles tools_Styles", "linkAbout tools_about"}
            Dim parts = link.Split(" "c)
            ' The menu is fetched again for each link, so Post always has the menu's form.
            browser.Get("_engine/tools.aspx?projectname=I17Menu")
            ' Image buttons post their click as name.x and name.y coordinates (for example
            ' imgusers.x=1, imgusers.y=1); link buttons post back through __EVENTTARGET.
            If parts(0).StartsWith("img") Then browser.Post(parts(0) & ".x=1", parts(0) & ".y=1") Else browser.Post("__EVENTTARGET=" & parts(0))
            Assert.EndsWith("/_engine/" & parts(1) & ".aspx?projectname=I17Menu", browser.Address)
        Next
    End Sub

    <Fact>
    Public Sub T1_ALiteEditionGreysWhatTheCodeGreys()
        Dim browser = Admin("I17Lite", "Lite Edition")
        Dim menu = browser.Get("_engine/tools.aspx?projectname=I17Lite")
        For Each link In {"linkTranslation", "LinkPageTemplates", "linkSkins", "LinkSecurityGroups", "linkStyles"}
            ' A greyed link carries the Lite title and the grey colour in the same tag.
            Assert.Matches("<a id=""" & link & """ title=""This function is disabled for the Lite Edition""[^>]*color:#8e8c8c", menu)
        Next
        ' Properties stays a working postback link in the Lite edition.
        Assert.Contains("__doPostBack(&#39;linkProperties&#39;", menu)
        browser.Post("__EVENTTARGET=linkSkins")
        ' Clicking a greyed link leaves the browser on the menu.
        Assert.EndsWith("/_engine/tools.aspx?projectname=I17Lite", browser.Address)
        Dim properties = browser.Get("_engine/tools_Properties.aspx?projectname=I17Lite")
        For Each list In {"lstDraftMode", "lstAllowScripts", "lstDefaultCommentStatus"}
            ' These three property lists are disabled and faded in the Lite edition.
            Assert.Matches("<select disabled=""disabled"" name=""" & list & """[^>]*opacity:.3", properties)
        Next
    End Sub

    <Fact>
    Public Sub T2_AboutShowsTheEditionAndDaysLeftAndRefusesAnInvalidKey()
        Dim browser = Admin("I17About")
        Assert.Matches("Enterprise Edition Evaluation: \d+ Days Left", browser.Get("_engine/tools_about.aspx?projectname=I17About"))
        ' A twelve-digit key is refused.
        Assert.Contains("The key entered is not valid", browser.Post("__EVENTTARGET=btnActivate", "txtActivationKey=123456789012"))
        ' Sqlite3 prints nothing when no row matches, so an empty string means no product key was
        ' stored.
        Assert.Equal("", site.ApplicationProperty("Product Key"))
    End Sub

    <Fact>
    Public Sub T2_ResetClearsTheKeysAndTheEvaluationStart()
        Dim browser = Admin("I17Reset")
        ' Two extra keys, both with the value I17, are added so the reset has something to clear.
        site.Sql("_engine/config/Application.sdf", "INSERT INTO _ApplicationProperties VALUES ('Named Users Key', 'I17'), ('Authors Key', 'I17')")
        Try
            browser.Get("_engine/tools_about.aspx?projectname=I17Reset")
            Dim page = browser.Post("__EVENTTARGET=btnActivate", "txtActivationKey=RESET")
            Assert.Contains("Evaluation has been reset to 30 days.", page)
            Assert.Contains("Evaluation: 30 Days Left", page)
            ' Empty output means none of the four properties remains.
            Assert.Equal("", site.Sql("_engine/config/Application.sdf", "SELECT name FROM _ApplicationProperties WHERE name IN ('eval start', 'Product Key', 'Named Users Key', 'Authors Key')"))
        Finally
            ' Leftover rows are removed by their I17 value.
            site.Sql("_engine/config/Application.sdf", "DELETE FROM _ApplicationProperties WHERE value = 'I17'")
            ' The evaluation is started again, because the shared host's other tests rely on "eval
            ' start" being set; the next line checks it.
            site.EvaluatingBrowser()
        End Try
        Assert.True(IsDate(site.ApplicationProperty("eval start")))
    End Sub

    <Fact>
    Public Sub T3_BackupZipsTheProjectWithEntriesRelativeToItsFolder()
        Dim browser = Admin("I17Backup")
        browser.Get("_engine/tools_backup.aspx?projectname=I17Backup")
        ' Documents are ticked and images are not.
        Assert.Contains("I17Backup.dhc.zip</a>", browser.Post("__EVENTTARGET=btnCreateBackup", "chkIncludeDocs=on"))
        Using zip As New Compression.ZipArchive(File.OpenRead(site.FilePath("I17Backup.dhc.zip")))
            ' Entry separators are normalized to "/" so the names compare the same whichever
            ' separator the zip uses.
            Dim names = zip.Entries.Select(Function(entry) entry.FullName.Replace("\", "/")).ToList()
            Assert.Contains("data/project.sdf", names)
            Assert.Contains("pagestyles.css", names)
            Assert.DoesNotContain(names, Function(name) name.StartsWith("images/")) ' images were not ticked
        End Using
    End Sub

    <Fact>
    Public Sub T4_MoreToolsResetViewsAndRatingsAndSetTheDefaultFontSize()
        Dim browser = Admin("I17More")
        ' Every page gets non-zero views, rating count and rating score.
        site.Sql("I17More/data/project.sdf", "UPDATE _HelpPages SET views = 7, RateCount = 3, RateScore = 12")
        browser.Get("_engine/tools_more.aspx?projectname=I17More")
        Assert.Contains("Successfully Reset Page Views.", browser.Post("btnResetPageViews=Reset Page Views"))
        ' The form is fetched again so the second Post has the page's current hidden fields.
        browser.Get("_engine/tools_more.aspx?projectname=I17More")
        Assert.Contains("Successfully Reset Page Ratings.", browser.Post("btnResetRatings=Reset Ratings"))
        ' Sqlite3 prints 1 for a true comparison, so "1" means all three sums are zero.
        Assert.Equal("1", site.Sql("I17More/data/project.sdf", "SELECT SUM(views) + SUM(RateCount) + SUM(RateScore) = 0 FROM _HelpPages"))
        ' The default font size shown before the change is 10.
        Assert.Contains("value=""10""", browser.Get("_engine/tools_more.aspx?projectname=I17More"))
        browser.Post("btnSetDefaultFontSize=Set", "txtDefaultFontSize=13")
        ' Setting 13 rewrites the page_body rule in pagestyles.css.
        Assert.Contains(".page_body { font-family: ""Segoe UI"", Arial, sans-serif; font-size: 13pt;", File.ReadAllText(site.FilePath("I17More/pagestyles.css")))
    End Sub

    <Fact>
    Public Sub T5_PropertiesAreSavedReadBackAndTakeEffect()
        Dim browser = Admin("I17Props")
        browser.Get("_engine/tools_Properties.aspx?projectname=I17Props")
        browser.Post("btnok=OK", "txtStartPage=welcome", "lstDefaultSkin=indigo", "lstHelpFormat=Flat", "lstDefaultSearchCondition=Any Words",
                     "lstUsersDataset= ", "lstRestrictedProject=True", "lstDraftMode=On", "lstAllowScripts=True", "lstDefaultCommentStatus=Pending",
                     "txtFramesBrowserTitle=I17 frames", "txtFlatBrowserTitle=I17 flat", "txtDocumentExtensions=pdf", "txtSMTPServer=localhost",
                     "txtSMTPUserName=mailer", "txtSMTPPassword=secret", "lstSMTPEnableSSL=True", "txtSMTPPort=2525")
        ' OK returns to the Tools menu.
        Assert.EndsWith("/_engine/tools.aspx?projectname=I17Props", browser.Address)
        ' A fresh GET shows that each value was saved and read back.
        Dim page = browser.Get("_engine/tools_Properties.aspx?projectname=I17Props")
        For Each shown In {"selected=""selected"" value=""Flat""", "selected=""selected"" value=""Any Words""", "selected=""selected"" value=""Pending""",
                           "value=""I17 flat""", "value=""pdf""", "value=""mailer""", "value=""secret""", "value=""2525"""}
            Assert.Contains(shown, page)
        Next
        ' With draft mode On, the admin's shell offers Save as draft.
        Assert.Contains("onclick=""Save(&#39;draft&#39;)""", browser.Get("I17Props/default.aspx"))
        ' A fresh session, never logged in, sees the project as a reader.
        Dim reader = site.EvaluatingBrowser().Get("I17Props/default.aspx")
        Assert.Contains("This help system is restricted", reader)
        ' Flat format renders no frame_page element.
        Assert.DoesNotContain("id=""frame_page""", reader) ' flat format
    End Sub

    <Fact>
    Public Sub T6_UsersAreAddedEditedCopiedDeletedAndANewUserCanLogIn()
        Dim browser = Admin("I17Users")
        Const Db = "I17Users/data/project.sdf"
        browser.Get("_engine/tools_userdetail.aspx?action=ADD&projectname=I17Users")
        browser.Post("btnok=OK", "txtUserName=reader1", "txtFullName=Reader", "txtpassword=pw1", "lstSecurityGroup=Public")
        ' After the add the browser is back on the user list, which holds the new user's edit link
        ' HTML-encoded (&amp;).
        Assert.Contains("tools_userdetail.aspx?username=reader1&amp;projectname=I17Users", browser.Html) ' back on the list
        browser.Get("_engine/tools_userdetail.aspx?username=reader1&projectname=I17Users")
        ' The edit changes the full name and the password.
        browser.Post("btnok=OK", "txtFullName=Reader One", "txtpassword=pw2", "lstSecurityGroup=Public")
        ' The copy form prefills the user name with "Copy of reader1".
        Assert.Contains("value=""Copy of reader1""", browser.Get("_engine/tools_userdetail.aspx?action=COPY&username=reader1&projectname=I17Users"))
        browser.Post("btnok=OK", "txtUserName=reader2", "txtFullName=Reader Two", "txtpassword=pw3", "lstSecurityGroup=Public")
        ' Sqlite3 joins columns with "|" and rows with a newline, so both users appear in username
        ' order.
        Assert.Equal("reader1|Reader One|Public|False" & vbLf & "reader2|Reader Two|Public|False",
                     site.Sql(Db, "SELECT username, [full name], [security group], author FROM _Users WHERE username LIKE 'reader%' ORDER BY username"))
        ' The delete link's token is the third argument of the list's DeleteRecord call for
        ' reader2.
        Dim token = Regex.Match(browser.Get("_engine/tools_users.aspx?projectname=I17Users"), "DeleteRecord\('reader2','I17Users','([^']+)'").Groups(1).Value
        browser.Get("_engine/tools_users.aspx?deleterecord=reader2&projectname=I17Users&token=" & token)
        Assert.Equal("", site.Sql(Db, "SELECT username FROM _Users WHERE username = 'reader2'"))
        ' The new password logs reader1 in, and the page shows the full name.
        Assert.Contains("Reader One", site.EvaluatingBrowser().Get("I17Users/default.aspx?username=reader1&password=pw2"))
        ' The old password no longer logs in.
        Assert.DoesNotContain("Reader One", site.EvaluatingBrowser().Get("I17Users/default.aspx?username=reader1&password=pw1"))
    End Sub

    <Fact>
    Public Sub T6_AnAuthorOverTheEditionsLimitIsRefused()
        Dim browser = Admin("I17Limit")
        ' The evaluation allows 5 authors; with the admin there are 6.
        site.Sql("I17Limit/data/project.sdf", "INSERT INTO _Users VALUES ('a1','','','Admin','True'), ('a2','','','Admin','True'), ('a3','','','Admin','True'), ('a4','','','Admin','True'), ('a5','','','Admin','True')")
        browser.Get("_engine/tools_userdetail.aspx?action=ADD&projectname=I17Limit")
        ' A sixth author is refused.
        Assert.Contains("Max Authors Exceeded", browser.Post("btnok=OK", "txtUserName=a6", "txtFullName=", "txtpassword=", "lstSecurityGroup=Admin", "chkAuthor=on"))
        browser.Get("_engine/tools_userdetail.aspx?action=ADD&projectname=I17Limit")
        ' A non-author user is still added under the limit.
        browser.Post("btnok=OK", "txtUserName=r1", "txtFullName=", "txtpassword=", "lstSecurityGroup=Public")
        ' Only r1 is stored: the refused a6 left no row.
        Assert.Equal("r1", site.Sql("I17Limit/data/project.sdf", "SELECT username FROM _Users WHERE username IN ('a6', 'r1')"))
    End Sub

    <Fact>
    Public Sub T6_PagesNameUtf8SoABrowserPostsNonAsciiNamesIntact()
        ' Without a charset a browser reads the page, and encodes its form, as windows-1252: "Éva" was stored with a replacement character.
        Using response = System.Net.WebRequest.Create(site.Url("_engine/tools_users.aspx?projectname=I17Charset")).GetResponse()
            Assert.Contains("charset=utf-8", response.ContentType)
        End Using
    End Sub

End Class
