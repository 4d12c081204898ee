''' <summary>
''' A web host of the hosted tests' own, serving its own copy of the install folder in hosted mode:
''' "Application Name" is SolveFen.com in its Application.sdf, which holds the hosted admin's account.
''' Hosted mode is application-wide, and clearing the test server deletes the served projects, so
''' these tests keep away from the folder that the other web tests share.
''' </summary>
Public Class HostedSite
    Implements IDisposable

    ''' <summary>
    ''' Every test in HostedTests gets this one instance through IClassFixture, so accounts and
    ''' projects added by one test stay in place for the later ones; the per-test prefixes (h1, h2,
    ''' H3…) keep their names apart.
    ''' </summary>
    Public ReadOnly Site As New WebHost

    ''' <summary>
    ''' The application name is set before the admin account is inserted and before any test signs
    ''' in, so every request this host serves runs in hosted mode.
    ''' </summary>
    Public Sub New()
        Site.Sql("_engine/config/Application.sdf", "UPDATE _ApplicationProperties SET value = 'SolveFen.com' WHERE name = 'Application Name'")
        ' The admin is stored like any test account: blank edition, blank code and the stored form
        ' of "pw", so SignIn("admin") works with the default password.
        HostedTests.AddAccount(Site, "admin", "", "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs once, after the class's last test, and disposes the host that owns the served
        ' folder.
        Site.Dispose()
    End Sub

End Class

''' <summary>H1–H5: the hosted service's accounts, project info, subscriptions and test-server clearing.</summary>
Public Class HostedTests
    Implements IClassFixture(Of HostedSite)

    Private ReadOnly site As WebHost
    ''' <summary>
    ''' Path relative to the host's folder; the account queries of this class all go to this
    ''' database.
    ''' </summary>
    Private Const Accounts As String = "_engine/config/Application.sdf"

    Public Sub New(ByVal hosted As HostedSite)
        site = hosted.Site
    End Sub

    ''' <summary>An account as sign-up stores it; its password is "pw".</summary>
    Friend Shared Sub AddAccount(ByVal site As WebHost, ByVal name As String, ByVal edition As String, ByVal code As String)
        ' The statement is built by concatenation, so name, edition and code must hold no single
        ' quote. The password column gets the stored form, not plain text. A blank edition is what
        ' the account pages show as a trial, with 15 days left.
        site.Sql(Accounts, "INSERT INTO _Accounts (AccountName, password, [hosted edition], code) VALUES ('" & name & "', '#cHc=', '" & edition & "', '" & code & "')")
    End Sub

    Private Function SignIn(ByVal account As String, Optional ByVal password As String = "pw") As Browser
        ' The Get comes first so that the sign-in Post is a postback of that page; the returned
        ' browser then acts as the signed-in account for later Get, Post and Ajax calls.
        Dim browser = site.EvaluatingBrowser()
        browser.Get("_engine/default.aspx")
        browser.Post("txtSigninAccountName=" & account, "txtSigninPassword=" & password, "SignIn=Sign In")
        Return browser
    End Function

    Private Shared Function RowIndex(ByVal page As String, ByVal firstCell As String) As String
        ' Returns the data-index of the row whose first cell is exactly firstCell, which the
        ' accounts grid posts back as its selection. The cell text is escaped, so a dot or plus
        ' matches literally. For <tr data-index="3" class="x"><td>h2owner</td> it gives "3", and
        ' it gives "" when no row matches.
        Return Regex.Match(page, "<tr data-index=""(\d+)""[^>]*><td>" & Regex.Escape(firstCell) & "</td>").Groups(1).Value
    End Function

    <Fact>
    Public Sub H1_SignUpMailsTheWelcomeSignsInAndOutAndListsTheAccountsOwnProjects()
        Dim browser = site.EvaluatingBrowser()
        browser.Get("_engine/default.aspx?page=signup")
        ' &#39; is the encoded quote around each button id in the rendered handler.
        For Each button In {"SignIn", "btnCreateAccount", "btnChangeAccountPassword"} ' Enter in each hosted form presses its own button
            Assert.Contains("WebForm_FireDefaultButton(event, &#39;" & button & "&#39;)", browser.Html)
        Next
        ' The sink listens only inside this Using, so the sign-up post must be made here for its
        ' mail to be caught; WaitFor gives back the message holding the text.
        Using mail As New MailSink(25)
            Dim page = browser.Post("txtSignupName=Ann Lee", "txtSignupEmail=h1ann@mail.example", "txtSignupPassword=secret", "txtSignupConfirmPassword=secret", "btnCreateAccount=Create Account")
            Assert.Contains("Welcome <span id=""spanWelcomeUsername"">h1ann@mail.example</span>", page)
            Dim sent = mail.WaitFor("Password: secret")
            Assert.Contains("To: h1ann@mail.example", sent)
            Assert.Contains("Dear Ann Lee,", sent)
        End Using
        ' Sign-up stores the password in the same encoded form that AddAccount writes directly;
        ' the expected value pins that form for "secret".
        Assert.Equal("#c2VjcmV0", site.Sql(Accounts, "SELECT password FROM _Accounts WHERE AccountName = 'h1ann@mail.example'"))
        site.CreateProject(browser, "H1Owned")
        Assert.Contains("<td>H1Owned</td>", browser.Get("_engine/default.aspx"))
        ' After sign-out the sign-in panel is shown again (display left empty), and the next Get
        ' no longer lists the account's project.
        Assert.Contains("id=""divSignIn"" style=""display:;""", browser.Post("__EVENTTARGET=lnkSignOut"))
        Assert.DoesNotContain("H1Owned", browser.Get("_engine/default.aspx"))
        ' A second account must not see the first account's project, and signing back in lists it
        ' again, so ownership outlasts the session.
        AddAccount(site, "h1other", "", "")
        Assert.DoesNotContain("H1Owned", SignIn("h1other").Html)
        Assert.Contains("<td>H1Owned</td>", SignIn("h1ann@mail.example", "secret").Html)
    End Sub

    <Fact>
    Public Sub H1_ASignInWithAWrongPasswordIsRefused()
        AddAccount(site, "h1wrong", "", "")
        ' A refused sign-in keeps the welcome panel hidden.
        Dim page = SignIn("h1wrong", "other").Html
        Assert.Contains("The username or password are not valid.", page)
        Assert.Contains("id=""divWelcome"" style=""display:none;""", page)
        Assert.Contains("The username or password are not valid.", SignIn("h1wrong", "PW").Html) ' passwords keep their case
    End Sub

    <Fact>
    Public Sub H1_AnAccountChangesItsPasswordGivingTheOldOne()
        AddAccount(site, "h1change", "", "")
        Dim browser = SignIn("h1change")
        ' A wrong old password and a confirmation that does not match both leave the stored
        ' password unchanged; only the third post, which has both right, replaces it.
        Assert.Contains("The old password is not valid.", browser.Post("txtoldpassword=wrong", "txtnewpassword=next", "txtnewpassword_confirm=next", "btnChangeAccountPassword=Change Password"))
        Assert.Contains("The passwords do not match.", browser.Post("txtoldpassword=pw", "txtnewpassword=next", "txtnewpassword_confirm=other", "btnChangeAccountPassword=Change Password"))
        Assert.Equal("#cHc=", site.Sql(Accounts, "SELECT password FROM _Accounts WHERE AccountName = 'h1change'"))
        Assert.Contains("Your password has been changed.", browser.Post("txtoldpassword=pw", "txtnewpassword=next", "txtnewpassword_confirm=next", "btnChangeAccountPassword=Change Password"))
        Assert.Equal("#bmV4dA==", site.Sql(Accounts, "SELECT password FROM _Accounts WHERE AccountName = 'h1change'"))
        Assert.Contains("spanWelcomeUsername"">h1change<", SignIn("h1change", "next").Html)
    End Sub

    <Fact>
    Public Sub H2_TheAdminListsActsAsAndClearsEmptyAccounts()
        ' h2empty has an edition and a code but no project, so it is the account that clearing
        ' removes. h2owner owns a project and has a blank edition, so it is listed as a trial.
        ' "Lite Edition" with code FREE shows as "Lite Edition (Free)".
        AddAccount(site, "h2owner", "", "")
        AddAccount(site, "h2empty", "Lite Edition", "FREE")
        site.CreateProject(SignIn("h2owner"), "H2Owned")
        Dim admin = SignIn("admin")
        Dim list = admin.Get("_engine/HostedAccounts.aspx")
        Assert.Contains("<td>h2empty</td><td><span>Lite Edition (Free)</span></td>", list)
        Assert.Contains("<td>h2owner</td><td><span style=""color:#65bb61"">Trial 15 days left</span></td>", list)
        Dim cleared = admin.Post("btnClearEmptyAccounts=Delete")
        Assert.Contains("The following accounts were deleted:", cleared)
        Assert.Contains("<br/>h2empty<br/>", cleared)
        Assert.DoesNotContain("<td>h2empty</td>", cleared)
        Assert.Contains("<td>h2owner</td>", cleared)
        Assert.Equal("h2owner", site.Sql(Accounts, "SELECT AccountName FROM _Accounts WHERE AccountName LIKE 'h2%'"))
        list = admin.Get("_engine/HostedAccounts.aspx")
        ' Posting the row index together with Show Projects makes the admin act as that account:
        ' the page welcomes h2owner and lists its project.
        Dim page = admin.Post("grid_accounts=" & RowIndex(list, "h2owner"), "btnShowAccountProjects=Show Projects")
        Assert.Contains("spanWelcomeUsername"">h2owner<", page)
        Assert.Contains("<td>H2Owned</td>", page)
        ' The bytes are kept so that Finally can restore the database even if an assertion fails;
        ' otherwise the project would stay unreadable for later tests.
        Dim sdf = site.FilePath("H2Owned/data/project.sdf"), data = IO.File.ReadAllBytes(sdf)
        IO.File.WriteAllText(sdf, "not a database") ' a project that cannot be read keeps every account
        Try
            ' The delete button is posted from the accounts page, so that page is loaded first.
            admin = SignIn("admin")
            admin.Get("_engine/HostedAccounts.aspx")
            Assert.Contains("No accounts were deleted.", admin.Post("btnClearEmptyAccounts=Delete"))
        Finally
            IO.File.WriteAllBytes(sdf, data)
        End Try
        Assert.Equal("h2owner", site.Sql(Accounts, "SELECT AccountName FROM _Accounts WHERE AccountName = 'h2owner'"))
    End Sub

    <Fact>
    Public Sub H2_AnAccountsDetailsAreShownAndSaved()
        AddAccount(site, "h2detail", "", "")
        Dim admin = SignIn("admin")
        ' accountname picks the account the admin edits; without it, as further down, the page
        ' shows the signed-in account's own details.
        Dim detail = admin.Get("_engine/HostedAccountDetail.aspx?accountname=h2detail")
        Assert.Contains(">h2detail</div>", detail)
        Assert.DoesNotContain("value=""pw""", detail) ' the password is not sent back to the browser
        Dim page = admin.Post("txtFullName=Dee Tail", "txtCompany=Acme", "txtPassword=new", "lstAccountEdition=Professional Edition", "txtSubscriptionCode=P-1", "btnSaveAccountDetails=Save")
        Assert.Contains("parent.window.location.href=""HostedAccounts.aspx""", page)
        ' Sql returns a row's columns joined by '|'. The admin's save leads the parent back to the
        ' accounts list, while an account saving its own details is sent to default.aspx.
        Assert.Equal("Dee Tail|Acme|#bmV3|Professional Edition|P-1", site.Sql(Accounts, "SELECT [full name], company, password, [hosted edition], code FROM _Accounts WHERE AccountName = 'h2detail'"))
        Dim own = SignIn("h2detail", "new")
        Assert.Contains("value=""Dee Tail""", own.Get("_engine/HostedAccountDetail.aspx"))
        Assert.Contains("parent.window.location.href=""default.aspx""", own.Post("txtFullName=Dee", "txtPassword=new", "btnSaveAccountDetails=Save"))
        Assert.Equal("Dee", site.Sql(Accounts, "SELECT [full name] FROM _Accounts WHERE AccountName = 'h2detail'"))
        own.Post("txtFullName=Dee Lee", "btnSaveAccountDetails=Save") ' a blank password box keeps the password
        Assert.Equal("Dee Lee|#bmV3", site.Sql(Accounts, "SELECT [full name] || '|' || password FROM _Accounts WHERE AccountName = 'h2detail'"))
    End Sub

    <Fact>
    Public Sub H3_ProjectInfoSavesTheHostedAccountTheLockAndTheWebConfigSwitch()
        AddAccount(site, "h3owner", "", "")
        site.CreateProject(SignIn("h3owner"), "H3Info")
        ' A web.config in the project makes the dialog show the switch checked. Saving without
        ' chkWebConfigEnabled turns it off by renaming the file to "web.config (disabled)".
        File.WriteAllText(site.FilePath("H3Info/web.config"), "<configuration/>")
        Dim admin = SignIn("admin")
        Dim info = admin.Get("_engine/ProjectInfo.aspx?projectname=H3Info&account=h3owner")
        Assert.Contains("<option selected=""selected"" value=""h3owner"">", info)
        Assert.Contains("id=""chkWebConfigEnabled"" type=""checkbox"" name=""chkWebConfigEnabled"" checked=""checked""", info)
        ' One save reassigns the project to admin, locks it (locked.txt) and disables the config.
        ' The manage page then shows the lock image and then admin in the project's row.
        Assert.Contains("parent.window.location.href=""default.aspx""", admin.Post("lstHostedAccount=admin", "chkLocked=on", "btnChangeProjectInfo=Save"))
        Assert.Equal("admin", site.Sql("H3Info/data/project.sdf", "SELECT value FROM _Properties WHERE property = 'Hosted Account'"))
        Assert.True(File.Exists(site.FilePath("H3Info/data/locked.txt")))
        Assert.True(File.Exists(site.FilePath("H3Info/web.config (disabled)")))
        Assert.Contains("<td>H3Info</td><td><img src=""images/projectlock.png""/></td><td>admin</td>", admin.Get("_engine/default.aspx"))
        Assert.Contains("radopen('ProjectInfo.aspx", New Browser(site).Get("_engine/default.js")) ' a dialog in the manage page, which its Save reloads as the parent
    End Sub

    <Fact>
    Public Sub H3_TheHostAnswersEveryRequestWhileTheWebConfigIsTurnedOffAndOn()
        Dim admin = SignIn("admin")
        site.CreateProject(admin, "H3Switch")
        File.WriteAllText(site.FilePath("H3Switch/web.config"), "<configuration/>")
        For i = 1 To 6
            admin.Get("_engine/ProjectInfo.aspx?projectname=H3Switch&account=admin")
            ' Odd passes post without the checkbox and so disable the config, and even passes post
            ' it and re-enable it. Six passes make three off-and-on cycles and end with i = 6
            ' enabled, which is why web.config exists afterwards.
            admin.Post({"lstHostedAccount=admin", "btnChangeProjectInfo=Save"}.Concat(If(i Mod 2 = 0, {"chkWebConfigEnabled=on"}, New String() {})).ToArray())
            Assert.Contains("<td>H3Switch</td>", admin.Get("_engine/default.aspx")) ' Save reloads the manage page at once
            ' After every switch the project page must still render.
            Assert.Contains("ToolbarSubHeading", admin.Get("H3Switch/default.aspx?username=admin"))
        Next
        Assert.True(File.Exists(site.FilePath("H3Switch/web.config")))
    End Sub

    <Fact>
    Public Sub H4_TheSubscribePageTheTrialDaysAndTheHostedEditionChange()
        AddAccount(site, "h4trial", "", "")
        Dim browser = SignIn("h4trial")
        ' A blank edition is a trial, and the subscribe link carries the account name into the
        ' item name; &amp; is the encoded ampersand of that link's query.
        Assert.Contains("15 days left to evaluate.", browser.Html)
        Assert.Contains("hosted_subscribe.aspx?accountname=h4trial", browser.Html)
        Assert.Contains("&amp;item_name=SolveFen.com Pro (h4trial)", browser.Get("_engine/hosted_subscribe.aspx?accountname=h4trial"))
        site.CreateProject(browser, "H4Trial")
        Assert.Contains("15 days left to evaluate", browser.Get("H4Trial/default.aspx?username=admin"))
        ' The edition changes per project through the shell's Ajax call; the project page then
        ' names Lite Edition in the toolbar heading and selects it in the edition list.
        browser.Ajax("action=CHANGEHOSTEDEDITION", "edition=Lite Edition", "projectname=H4Trial")
        Dim page = browser.Get("H4Trial/default.aspx?username=admin")
        Assert.Contains("ToolbarSubHeading"">Lite Edition<", page)
        Assert.Contains("<option selected value=""Lite Edition"">", page)
    End Sub

    <Fact>
    Public Sub H4_TheAccountsEditionLimitsItsProjectsAndStorage()
        AddAccount(site, "h4lite", "Lite Edition", "FREE")
        Dim browser = SignIn("h4lite")
        site.CreateProject(browser, "H4Lite1")
        site.CreateProject(browser, "H4Lite2")
        ' A Lite account may hold two projects: the third is refused and its folder is never made,
        ' and the first shows storage counted against 50 megs.
        Assert.Contains("Your subscription allows 2 projects.", site.CreateProject(browser, "H4Lite3"))
        Assert.False(Directory.Exists(site.FilePath("H4Lite3")))
        Assert.Contains("megs of 50megs", browser.Get("H4Lite1/default.aspx?username=admin"))
    End Sub

    <Fact>
    Public Sub H4_RemovingExpiredProjectsRemovesThoseFiveDaysPastTheTrial()
        Dim admin = SignIn("admin")
        site.CreateProject(admin, "H4Expired")
        site.CreateProject(admin, "H4Running")
        ' The trial start is written straight into each project's database. With 15 trial days
        ' plus 5 days' grace, a start 21 days ago is past the limit and removed, while one 20 days
        ' ago is exactly at it and kept.
        site.Sql("H4Expired/data/project.sdf", "INSERT INTO _Properties VALUES ('Hosted Trial Start', '" & Date.Today.AddDays(-21).ToString("yyyy-MM-dd") & "')")
        site.Sql("H4Running/data/project.sdf", "INSERT INTO _Properties VALUES ('Hosted Trial Start', '" & Date.Today.AddDays(-20).ToString("yyyy-MM-dd") & "')")
        ' The remove link is a postback, so the manage page is loaded first.
        admin.Get("_engine/default.aspx")
        Assert.Contains("1 expired projects removed.", admin.Post("__EVENTTARGET=lnkRemoveExpiredProjects"))
        Assert.False(Directory.Exists(site.FilePath("H4Expired")))
        Assert.True(Directory.Exists(site.FilePath("H4Running")))
    End Sub

    <Fact>
    Public Sub H5_ClearingTheTestServerDeletesTheUnlockedProjectsOnlyUnderATestHostName()
        Dim admin = SignIn("admin")
        site.CreateProject(admin, "H5Cleared")
        site.CreateProject(admin, "H5Locked")
        File.WriteAllText(site.FilePath("H5Locked/data/locked.txt"), "locked")
        ' Under the site's own host name the page refuses to clear anything.
        Assert.Contains("Access Denied.", admin.Get("_engine/DeleteAllProjects.aspx"))
        ' Each step posts the hidden fields of the page before it: a GET, then Clear, which lists
        ' what would go, then the Delete confirmation. Skipping a step leaves the next post
        ' without its form state.
        Dim page = AsTestHost(Nothing)
        page = AsTestHost(page, "btnClearOffProjects=Clear")
        ' The list to confirm holds the unlocked project and leaves out the one with locked.txt.
        Assert.Contains("H5Cleared", page)
        Assert.DoesNotContain("H5Locked", page)
        Assert.Contains(" Projects Deleted.", AsTestHost(page, "btnConfirmDelete=Delete"))
        Assert.False(Directory.Exists(site.FilePath("H5Cleared")))
        Assert.True(Directory.Exists(site.FilePath("H5Locked")))
        ' The template folder survives the clear.
        Assert.True(Directory.Exists(site.FilePath("template_help system")))
    End Sub

    ''' <summary>DeleteAllProjects.aspx asked for under the test host name trialsite.example, with the last page's hidden fields.</summary>
    Private Function AsTestHost(ByVal lastPage As String, ParamArray ByVal fields() As String) As String
        ' The connection still goes to the test host's URL; only the Host header changes, so the
        ' server sees the test host name.
        Dim request = CType(WebRequest.Create(site.Url("_engine/DeleteAllProjects.aspx")), HttpWebRequest)
        request.Host = "trialsite.example"
        If lastPage IsNot Nothing Then
            ' The form is the given fields, already as name=value, followed by every hidden input
            ' of lastPage with its value HTML-decoded and then URL-escaped; value="a&amp;b" is
            ' posted as a%26b. The pattern needs the attributes in the order type, name, id,
            ' value.
            Dim form = fields.Concat(Regex.Matches(lastPage, "<input type=""hidden"" name=""([^""]*)"" id=""[^""]*"" value=""([^""]*)""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value & "=" & Uri.EscapeDataString(WebUtility.HtmlDecode(m.Groups(2).Value))))
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            ' The body is written and its stream closed before GetResponse sends the request.
            Using writer As New StreamWriter(request.GetRequestStream())
                writer.Write(String.Join("&", form))
            End Using
        End If
        ' A response with an error status raises a WebException instead of returning a page.
        Using response = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function

End Class
