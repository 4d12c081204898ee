''' <summary>M1, M2, M4, V1, V10: the web app served by the web host, as a browser uses it.</summary>
<Collection("web host")>
Public Class WebAppTests

    Private ReadOnly site As WebHost

    Public Sub New(ByVal site As WebHost)
        Me.site = site
    End Sub

    <Fact>
    Public Sub M1_DefaultHtmLeadsToTheManagePageWhichListsTheProjects()
        ' The template folder is copied under a new name, so the manage page has a project to
        ' list.
        InstallCopy.Run("cp", "-r """ & site.FilePath("template_help system") & """ """ & site.FilePath("Listed") & """")
        Dim browser As New Browser(site)
        Assert.Contains("_engine/default.aspx", browser.Get("default.htm"))
        Dim page = browser.Get("_engine/default.aspx")
        Assert.Contains(">Listed<", page)
        ' The template itself is not listed as a project.
        Assert.DoesNotContain(">template_help system<", page)
    End Sub

    <Fact>
    Public Sub M1_ManagePageShowsItsErrorBoxWhenTheApplicationDatabaseCannotBeOpened()
        Dim database = site.FilePath("_engine/config/Application.sdf")
        ' The application database is moved aside. Finally moves it back, because the host and its
        ' folder are shared with the other tests.
        File.Move(database, database & ".moved")
        Try
            ' A new session is used, without starting an evaluation.
            Assert.Contains("Cannot open application database.", New Browser(site).Get("_engine/default.aspx"))
        Finally
            File.Move(database & ".moved", database)
        End Try
    End Sub

    <Fact>
    Public Sub M2_EvaluateStartsTheEvaluation()
        Dim browser As New Browser(site)
        Assert.Contains("keyprompt.aspx", browser.Get("_engine/default.aspx"))
        browser.Get("_engine/keyprompt.aspx")
        ' Evaluate answers with a script that reloads the manage page.
        Assert.Contains("parent.window.location.href=""default.aspx""", browser.Post("__EVENTTARGET=btnEvaluate", "lstEvalEdition=Enterprise Edition"))
        Assert.True(IsDate(site.ApplicationProperty("eval start")))
        ' After the evaluation has started, the manage page no longer sends the session to the key
        ' prompt.
        Assert.DoesNotContain("keyprompt.aspx", browser.Get("_engine/default.aspx"))
    End Sub

    <Fact>
    Public Sub M2_AnInvalidKeyIsRefused()
        Dim browser As New Browser(site)
        browser.Get("_engine/keyprompt.aspx")
        ' The key prompt's button is btnActivateNow, while the about page uses btnActivate.
        Assert.Contains("The key entered is not valid", browser.Post("__EVENTTARGET=btnActivateNow", "txtActivationKey=123456789012"))
        Assert.Equal("", site.ApplicationProperty("Product Key"))
        Assert.Contains("keyprompt.aspx", browser.Get("_engine/default.aspx"))
    End Sub

    <Fact>
    Public Sub M4_AProjectCreatedFromTheTemplateOpens()
        Dim browser = site.EvaluatingBrowser()
        ' Enter in the name box presses Create (the form's first submit button is the hidden OK of the password prompt)
        Assert.Contains("onkeypress=""javascript:return window.WebForm_FireDefaultButton(event, &#39;btnCreateProject&#39;)""", browser.Get("_engine/default.aspx"))
        ' CreateProject returns the creation's response, a script that opens the new project as
        ' admin in the top window.
        Assert.Contains("window.open(""../Created/default.aspx?username=admin"", ""_top"")", site.CreateProject(browser, "Created"))
        Dim page = browser.Get("Created/default.aspx?username=admin")
        Assert.Contains("page.aspx?pageid=welcome", page)
        Assert.Contains("ShowTools('Created')", page)
    End Sub

    <Fact>
    Public Sub V1_AProjectShowsItsStartPageInFramesAndInFlatFormat()
        Dim browser = site.EvaluatingBrowser()
        site.CreateProject(browser, "Viewed")
        Dim frames = browser.Get("Viewed/default.aspx?username=admin")
        Assert.Contains("id=""frame_page""", frames)
        ' The contents tree is URL-encoded in the page, so it is decoded before the Node text is
        ' matched.
        Assert.Contains("<Node Text=""Welcome"" Value=""welcome""", WebUtility.UrlDecode(frames)) ' the contents tree
        Assert.Contains("This is the start page", browser.Get("Viewed/page.aspx?pageid=welcome"))
        ' The help format is switched in the database, with no form involved.
        site.Sql("Viewed/data/project.sdf", "UPDATE _Properties SET value = 'FLAT' WHERE property = 'Help Format'")
        Dim flat = browser.Get("Viewed/default.aspx?username=public")
        Assert.Contains("This is the start page", flat)
        Assert.DoesNotContain("id=""frame_page""", flat)
    End Sub

    <Fact>
    Public Sub V10_AProjectPageWithoutAnEditionShowsTheKeyPrompt()
        site.CreateProject(site.EvaluatingBrowser(), "Prompted")
        ' A session that never evaluated an edition opens the project.
        Dim page = New Browser(site).Get("Prompted/default.aspx")
        Assert.Contains("keyprompt.aspx?projectname=Prompted", page)
        ' The shell is still rendered with its page frame, alongside the key prompt.
        Assert.Contains("id=""frame_page""", page)
    End Sub

End Class
