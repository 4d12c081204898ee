''' <summary>M1, M2, M4, V1, V10: the web app served by the web host, as a browser uses it.</summary>
<Collection("web host")>
Public Class WebAppTests

    Private ReadOnly site As WebHost

    Public Sub New(ByVal site As WebHost)
        Me.site = site
    End Sub

    ''' <summary>A new session in which the key prompt's Evaluate has started the evaluation.</summary>
    Private Function EvaluatingBrowser() As Browser
        Dim browser As New Browser(site)
        browser.Get("_engine/keyprompt.aspx")
        browser.Post("__EVENTTARGET=btnEvaluate", "lstEvalEdition=Enterprise Edition")
        Return browser
    End Function

    ''' <summary>"Create project" on the manage page's New tab, from the Help System template.</summary>
    Private Shared Function CreateProject(ByVal browser As Browser, ByVal name As String) As String
        browser.Get("_engine/default.aspx")
        Return browser.Post("txtTemplate=template_help system", "txtCreateProjectName=" & name, "btnCreateProject=Create")
    End Function

    Private Function ApplicationProperty(ByVal name As String) As String
        Return InstallCopy.Run("sqlite3", """" & site.FilePath("_engine/config/Application.sdf") & """ ""SELECT value FROM _ApplicationProperties WHERE name = '" & name & "'""").Trim()
    End Function

    <Fact>
    Public Sub M1_DefaultHtmLeadsToTheManagePageWhichListsTheProjects()
        InstallCopy.Run("cp", "-r """ & site.FilePath("template_help system") & """ """ & site.FilePath("Listed") & """")
        Dim browser As New Browser(site)
        Assert.Contains("_engine/default.aspx", browser.Get("default.htm"))
        Dim page = browser.Get("_engine/default.aspx")
        Assert.Contains(">Listed<", page)
        Assert.DoesNotContain(">template_help system<", page)
    End Sub

    <Fact>
    Public Sub M1_ManagePageShowsItsErrorBoxWhenTheApplicationDatabaseCannotBeOpened()
        Dim database = site.FilePath("_engine/config/Application.sdf")
        File.Move(database, database & ".moved")
        Try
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
        Assert.Contains("parent.window.location.href=""default.aspx""", browser.Post("__EVENTTARGET=btnEvaluate", "lstEvalEdition=Enterprise Edition"))
        Assert.True(IsDate(ApplicationProperty("eval start")))
        Assert.DoesNotContain("keyprompt.aspx", browser.Get("_engine/default.aspx"))
    End Sub

    <Fact>
    Public Sub M2_AnInvalidKeyIsRefused()
        Dim browser As New Browser(site)
        browser.Get("_engine/keyprompt.aspx")
        Assert.Contains("The key entered is not valid", browser.Post("__EVENTTARGET=btnActivateNow", "txtActivationKey=123456789012"))
        Assert.Equal("", ApplicationProperty("Product Key"))
        Assert.Contains("keyprompt.aspx", browser.Get("_engine/default.aspx"))
    End Sub

    <Fact>
    Public Sub M4_AProjectCreatedFromTheTemplateOpens()
        Dim browser = EvaluatingBrowser()
        Assert.Contains("window.open(""../Created/default.aspx?username=admin"", ""_top"")", CreateProject(browser, "Created"))
        Dim page = browser.Get("Created/default.aspx?username=admin")
        Assert.Contains("page.aspx?pageid=welcome", page)
        Assert.Contains("ShowTools('Created')", page)
    End Sub

    <Fact>
    Public Sub V1_AProjectShowsItsStartPageInFramesAndInFlatFormat()
        Dim browser = EvaluatingBrowser()
        CreateProject(browser, "Viewed")
        Dim frames = browser.Get("Viewed/default.aspx?username=admin")
        Assert.Contains("id=""frame_page""", frames)
        Assert.Contains("<Node Text=""Welcome"" Value=""welcome""", WebUtility.UrlDecode(frames)) ' the contents tree
        Assert.Contains("This is the start page", browser.Get("Viewed/page.aspx?pageid=welcome"))
        InstallCopy.Run("sqlite3", """" & site.FilePath("Viewed/data/project.sdf") & """ ""UPDATE _Properties SET value = 'FLAT' WHERE property = 'Help Format'""")
        Dim flat = browser.Get("Viewed/default.aspx?username=public")
        Assert.Contains("This is the start page", flat)
        Assert.DoesNotContain("id=""frame_page""", flat)
    End Sub

    <Fact>
    Public Sub V10_AProjectPageWithoutAnEditionShowsTheKeyPrompt()
        CreateProject(EvaluatingBrowser(), "Prompted")
        Dim page = New Browser(site).Get("Prompted/default.aspx")
        Assert.Contains("keyprompt.aspx?projectname=Prompted", page)
        Assert.Contains("id=""frame_page""", page)
    End Sub

End Class
