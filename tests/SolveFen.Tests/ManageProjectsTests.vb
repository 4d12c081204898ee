''' <summary>M3, M5, M6, M7, M8: the manage page's project list and its buttons, as a browser posts them.</summary>
<Collection("web host")>
Public Class ManageProjectsTests

    ''' <summary>
    ''' The shared site of the "web host" collection. Every test here works in that one site, so
    ''' each test uses its own project names.
    ''' </summary>
    Private ReadOnly site As WebHost

    Public Sub New(ByVal site As WebHost)
        Me.site = site
    End Sub

    ''' <summary>A project made as a copy of the template folder, its data last written at the given time.</summary>
    Private Sub AddProject(ByVal name As String, ByVal written As Date)
        ' The template folder's name holds a space, so both paths are quoted for cp. The new
        ' project is the whole template folder copied under the given name.
        InstallCopy.Run("cp", "-r """ & site.FilePath("template_help system") & """ """ & site.FilePath(name) & """")
        ' The write time of project.sdf is what the tests set to choose which projects count as
        ' recently written.
        File.SetLastWriteTime(site.FilePath(name & "/data/project.sdf"), written)
    End Sub

    ''' <summary>The manage page on the Open tab, as a browser in an evaluating session shows it.</summary>
    Private Function OpenTab() As Browser
        Dim browser = site.EvaluatingBrowser()
        browser.Get("_engine/default.aspx")
        ' Posting lnkOpen as the event target is the postback a click on the Open link makes.
        browser.Post("__EVENTTARGET=lnkOpen")
        Return browser
    End Function

    ''' <summary>The "name=value" field that selects the project's row of the grid, as a click on the row sets it.</summary>
    Private Shared Function SelectRow(ByVal page As String, ByVal project As String) As String
        ' The regex finds the row whose name cell is exactly the project and takes its data-index.
        ' A row with data-index="3" gives "grid_projects=3". If the project is not listed, the
        ' group is empty and the field becomes "grid_projects=". The name goes into the pattern as
        ' it stands.
        Return "grid_projects=" & Regex.Match(page, "<tr data-index=""(\d+)""[^>]*><td><img[^>]*></td><td>" & project & "</td>").Groups(1).Value
    End Function

    Private Shared Function Listed(ByVal page As String) As String()
        ' Names come back in the grid's row order, which is what the sorting checks compare.
        Return Regex.Matches(page, "<tr data-index=""\d+""[^>]*><td><img[^>]*></td><td>([^<]*)</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    <Fact>
    Public Sub M3_TabsMoreProjectsDetailAndSortingShowTheProjects()
        For i = 1 To 6
            ' Projects I11Tab1 to I11Tab6 are written 9 to 4 days ago, since i - 10 runs from -9
            ' to -4.
            AddProject("I11Tab" & i, Now.AddDays(i - 10))
        Next
        ' Backdating I11Tab1 to 2001 makes it older than the other five, so the Recent tab leaves
        ' it out.
        File.SetLastWriteTime(site.FilePath("I11Tab1/data/project.sdf"), New Date(2001, 1, 1))
        Dim browser = site.EvaluatingBrowser()
        Dim recent = browser.Get("_engine/default.aspx")
        Assert.DoesNotContain(">I11Tab1<", recent) ' the Recent tab shows the 5 last written
        Dim all = browser.Post("__EVENTTARGET=lnkShowMoreProjects")
        Assert.Contains(">I11Tab1<", all)
        ' Showing more projects switches the manage page to the Open tab, which is marked
        ' Selected.
        Assert.Contains("class=""Selected"" href=""javascript:__doPostBack(&#39;lnkOpen", all)
        Dim detail = browser.Post("__EVENTTARGET=lnkShowMoreDetail")
        Assert.Contains("Show Less Detail", detail)
        Assert.Contains(">Pages</a></th>", detail)
        Assert.Matches("<td>I11Tab2</td><td>\d+</td><td>\d+</td>", detail) ' size and page count
        ' The first sort postback orders names ascending. Posting the same sort again reverses the
        ' order.
        Dim ascending = Listed(browser.Post("__EVENTTARGET=grid_projects", "__EVENTARGUMENT=sort:projects"))
        Assert.True(Array.IndexOf(ascending, "I11Tab1") < Array.IndexOf(ascending, "I11Tab2"))
        Dim descending = Listed(browser.Post("__EVENTTARGET=grid_projects", "__EVENTARGUMENT=sort:projects"))
        Assert.True(Array.IndexOf(descending, "I11Tab1") > Array.IndexOf(descending, "I11Tab2"))
        ' The New tab offers the template as the base of a new project.
        Assert.Contains("ShowAddForm('template_help system'", browser.Post("__EVENTTARGET=lnkNew"))
        Assert.Contains("class=""Selected"" href=""javascript:__doPostBack(&#39;lnkRecent", browser.Post("__EVENTTARGET=lnkRecent"))
    End Sub

    <Fact>
    Public Sub M5_CopyRenameAndDeleteTheSelectedProjectButNotOntoAnExistingName()
        AddProject("I11Source", New Date(2001, 1, 1)) ' its copy is written now, so the Recent tab shows it
        AddProject("I11Other", Now)
        Dim browser = OpenTab()
        ' The copy onto I11Other is refused because a project of that name exists. SelectRow reads
        ' the row index from browser.Html, the last page the browser got.
        Assert.Contains("The project 'I11Other' exists.", browser.Post(SelectRow(browser.Html, "I11Source"), "txtCopyTo=I11Other", "btnCopyProject=Copy"))
        Assert.Contains(">I11Copy<", browser.Post(SelectRow(browser.Html, "I11Source"), "txtCopyTo=I11Copy", "btnCopyProject=Copy"))
        Assert.Contains(">I11Renamed<", browser.Post(SelectRow(browser.Html, "I11Copy"), "txtRenameTo=I11Renamed", "btnRenameProject=Rename"))
        ' Renaming moves the folder, so the old folder must be gone.
        Assert.False(Directory.Exists(site.FilePath("I11Copy")))
        Assert.Contains("page.aspx?pageid=welcome", browser.Get("I11Renamed/default.aspx?username=admin"))
        ' The page is fetched fresh, so the renamed project's row and its index are current.
        Dim manage = browser.Get("_engine/default.aspx")
        Assert.DoesNotContain(">I11Renamed<", browser.Post(SelectRow(manage, "I11Renamed"), "btnDeleteProject=Delete"))
        Assert.False(Directory.Exists(site.FilePath("I11Renamed")))
        Assert.Contains("PromptProjectName(&#39;txtCopyTo&#39;", manage) ' the script asks for the new name
        Assert.Contains("return ConfirmDelete();", manage)
    End Sub

    <Fact>
    Public Sub M6_ABackupHoldsTheProjectFilesAndUploadedRestoresAProjectThatOpens()
        AddProject("I11Backed", Now)
        Dim browser = OpenTab()
        ' The form is multipart, so the Backup button is posted with no file part. The response
        ' bytes are the zip.
        Dim backup = browser.PostMultipart(Nothing, Nothing, Nothing, SelectRow(browser.Html, "I11Backed"), "btnBackup=Backup")
        File.WriteAllBytes(site.FilePath("I11Backed.zip"), backup)
        ' Python's zipfile prints the entry names, so the test needs no zip reader of its own.
        Dim entries = InstallCopy.Run("python3", "-c ""import sys, zipfile; print(zipfile.ZipFile(sys.argv[1]).namelist())"" """ & site.FilePath("I11Backed.zip") & """")
        Assert.Contains("'data/project.sdf'", entries) ' paths relative to the project folder
        Assert.DoesNotContain("I11Backed", entries)
        browser.Get("_engine/default.aspx")
        ' The backup is uploaded under a new file name. The restored project is then listed as
        ' I11Restored.
        browser.PostMultipart("AsyncUpload1", "I11Restored.dhc.zip", backup, "btnUploadTrigger=Upload")
        Assert.Contains(">I11Restored<", browser.Html)
        Assert.Contains("page.aspx?pageid=welcome", browser.Get("I11Restored/default.aspx?username=admin"))
    End Sub

    <Fact>
    Public Sub M7_OpenGoesToTheSelectedProjectsPage()
        AddProject("I11Opened", Now)
        Dim page = OpenTab().Html
        ' Open runs in the browser's script, so the test checks the button, then the script's
        ' target URL, then that page itself.
        Assert.Contains("id=""btnOpen"" onclick="";OpenProject(this,{});""", page)
        Assert.Contains("window.open('../' + name + '/default.aspx', '_top')", New Browser(site).Get("_engine/default.js"))
        Assert.Contains("page.aspx?pageid=welcome", site.EvaluatingBrowser().Get("I11Opened/default.aspx?username=admin"))
    End Sub

    <Fact>
    Public Sub M8_APasswordGuardsTheFormUntilItIsEnteredAndCanBeRemoved()
        AddProject("I11Guarded", Now)
        Try
            ' This page is loaded before any password exists, and its form is posted afterwards.
            Dim early = OpenTab()
            Dim owner = site.EvaluatingBrowser()
            owner.Get("_engine/default.aspx")
            Assert.Contains("Remove Form Password", owner.Post("txtAssignPassword=I11pass", "txtAssignPassword_confirm=I11pass", "btnAssignPassword=Assign Password"))
            early.Post(SelectRow(early.Html, "I11Guarded"), "btnDeleteProject=Delete") ' a page opened before the password was set
            ' The delete from the older page is refused once the password is set, so the folder
            ' stays.
            Assert.True(Directory.Exists(site.FilePath("I11Guarded")))
            Dim visitor = site.EvaluatingBrowser()
            Assert.DoesNotContain(">I11Guarded<", visitor.Get("_engine/default.aspx"))
            ' A new session is shown the password prompt and no project list.
            Assert.Contains("id=""divPasswordPromptHTML"" style=""display:;""", visitor.Html)
            Assert.DoesNotContain(">I11Guarded<", visitor.Post("txtManageProjectsPassword=wrong", "btnPasswordOK=OK"))
            Assert.Contains(">I11Guarded<", visitor.Post("txtManageProjectsPassword=I11pass", "btnPasswordOK=OK"))
            ' Removing the password posts empty password fields, and the page then offers to
            ' protect the form again.
            Assert.Contains("Password Protect this Form", visitor.Post("txtAssignPassword=", "txtAssignPassword_confirm=", "btnRemovePassword=Remove Password"))
            Assert.Contains("id=""divPasswordPromptHTML"" style=""display:NONE;""", site.EvaluatingBrowser().Get("_engine/default.aspx"))
        Finally
            ' The password row is deleted straight from the database even when an assert fails.
            ' Otherwise every later test in the shared site would meet the prompt.
            site.Sql("_engine/config/Application.sdf", "DELETE FROM _ApplicationProperties WHERE name = 'Manage Projects Password'")
        End Try
    End Sub

End Class
