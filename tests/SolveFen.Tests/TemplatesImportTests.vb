''' <summary>A9-A14: page templates, variables, skin regions, importing pages, orphaned pages and the project upgrade, as a project's admin does them.</summary>
<Collection("web host")>
Public Class TemplatesImportTests

    ''' <summary>
    ''' Host shared through the 'web host' collection, as in the other tests of that collection.
    ''' </summary>
    Private ReadOnly site As WebHost

    Public Sub New(ByVal site As WebHost)
        Me.site = site
    End Sub

    ''' <summary>The editor's Save, with the name and the editor's HTML as its client posts them.</summary>
    Private Shared Function SaveInEditor(ByVal browser As Browser, ByVal url As String, ByVal name As String, ByVal html As String) As String
        ' The editor is loaded first so the Post goes to its form. The HTML is URL-encoded because
        ' it travels as a form field.
        browser.Get(url)
        Return browser.Post("txtName=" & name, "editor1=" & WebUtility.UrlEncode(html), "btnSave=Save")
    End Function

    <Fact>
    Public Sub A9_ATemplateIsAddedCopiedEditedAndDeleted_AndAddPageOffersIt()
        Dim browser = site.AdminBrowser("I15Tmpl")
        ' template=_new_ creates a template, and after Save the browser lands on the templates
        ' list.
        SaveInEditor(browser, "I15Tmpl/editor.aspx?template=_new_", "FAQ", "<h1>[page name]</h1><p>Questions</p>")
        Assert.EndsWith("/_engine/tools_PageTemplates.aspx?projectname=I15Tmpl", browser.Address)
        Assert.Contains("editor.aspx?template=FAQ""", browser.Html)
        ' _copy_ fills the editor with the source's HTML, URL-encoded in lower-case hex. The copy
        ' is saved as Copy and then saved again as Answers, and only Answers and FAQ remain, so
        ' that second save renames Copy.
        Assert.Contains("%3cp%3eQuestions%3c%2fp%3e", browser.Get("I15Tmpl/editor.aspx?template=_copy_&copyfrom=FAQ"))
        browser.Post("txtName=Copy", "btnSave=Save")
        SaveInEditor(browser, "I15Tmpl/editor.aspx?template=Copy", "Answers", "<p>Answers</p>")
        ' Sql joins columns with '|' and rows with a line feed, and the help_page template is left
        ' out.
        Assert.Equal("Answers|<p>Answers</p>" & vbLf & "FAQ|<h1>[page name]</h1><p>Questions</p>",
                     site.Sql("I15Tmpl/data/project.sdf", "SELECT id, html FROM _HelpPages WHERE type = 'template' AND id <> 'help_page' ORDER BY id"))
        ' Deleting goes through the list page's deletetemplate parameter. The add-page form then
        ' still offers FAQ.
        Dim list = browser.Get("_engine/tools_PageTemplates.aspx?projectname=I15Tmpl&deletetemplate=Answers")
        Assert.DoesNotContain("editor.aspx?template=Answers", list)
        Assert.Contains("<option value=""FAQ"">FAQ</option>", browser.Get("_engine/addpage.aspx?projectname=I15Tmpl"))
    End Sub

    <Fact>
    Public Sub A10_AVariableIsAddedEditedAndDeleted_AndAPageShowsItsValue()
        Dim browser = site.AdminBrowser("I15Vars")
        SaveInEditor(browser, "I15Vars/editor.aspx?variable=_new_", "product", "<b>Widget</b>")
        Assert.EndsWith("/_engine/tools_variables.aspx?projectname=I15Vars", browser.Address)
        SaveInEditor(browser, "I15Vars/editor.aspx?variable=product", "product", "<b>Widget 2</b>")
        site.Sql("I15Vars/data/project.sdf", "UPDATE _HelpPages SET html = '<p>Buy [product] now</p>' WHERE id = 'welcome'")
        ' The variable's value goes into the page as HTML, so [product] becomes the bold text.
        Assert.Contains("Buy <b>Widget 2</b> now", browser.Get("I15Vars/page.aspx?pageid=welcome"))
        SaveInEditor(browser, "I15Vars/editor.aspx?variable=product", "product", "1 &lt; 2")
        browser.Get("I15Vars/editor.aspx?variable=product")
        browser.Post("txtName=product", "btnSave=Save") ' saved again as it was loaded, the text stays text
        ' The stored value keeps the entity as written, not a decoded '<'.
        Assert.Equal("1 &lt; 2", site.Sql("I15Vars/data/project.sdf", "SELECT [variable value] FROM _variables WHERE [variable name] = 'product'"))
        Assert.Contains("editor.aspx?variable=product", browser.Get("_engine/tools_variables.aspx?projectname=I15Vars"))
        Assert.DoesNotContain("editor.aspx?variable=product", browser.Get("_engine/tools_variables.aspx?projectname=I15Vars&deletevariable=product"))
    End Sub

    <Fact>
    Public Sub A10_AVariablesEditLinkOpensTheEditorInAProjectNamedWithASpace()
        Dim browser = site.AdminBrowser("I15 Spaced")
        SaveInEditor(browser, "I15 Spaced/editor.aspx?variable=_new_", "product", "<b>Widget</b>")
        ' The href is HTML-decoded and must carry the space as %20 in a path relative to _engine,
        ' which the test follows from there.
        Dim link = WebUtility.HtmlDecode(Regex.Match(browser.Html, "href=""([^""]*editor\.aspx\?variable=product)""").Groups(1).Value)
        Assert.Equal("../I15%20Spaced/editor.aspx?variable=product", link)
        Assert.Contains("value=""product""", browser.Get("_engine/" & link))
    End Sub

    <Fact>
    Public Sub A11_ASavedSkinRegionIsWrittenToTheSkinFileAndTheShellShowsIt()
        Dim browser = site.AdminBrowser("I15Skin")
        Assert.Contains("openNewWindow('editor.aspx?skin=indigo&skinregion=tdfooter'", browser.Html)
        ' A skin region is saved with an empty name. The editor's answer holds the HTML
        ' URL-encoded, with '+' for the space.
        Dim editor = SaveInEditor(browser, "I15Skin/editor.aspx?skin=indigo&skinregion=tdfooter", "", "<p>I15 footer</p>")
        Assert.Contains("value=""%3cp%3eI15+footer%3c%2fp%3e""", editor)
        ' The region is written into skin_indigo.htm, and the shell shows it inside the tdfooter
        ' cell.
        Assert.Contains("<p>I15 footer</p>", File.ReadAllText(site.FilePath("I15Skin/skin_indigo.htm")))
        Assert.Matches("<td id=""tdfooter""[^>]*>.*<p>I15 footer</p>", browser.Get("I15Skin/default.aspx"))
    End Sub

    <Fact>
    Public Sub A12_ThePagesOfAnUploadedZipLandInTheDatabaseAndTheContents_WithTheirLinksAndImages()
        ' The zip is built in memory. leaveOpen True keeps the stream usable after the archive is
        ' disposed, which is when the archive finishes writing it. Each entry is 'path|content',
        ' split at '|'.
        Dim zip As New MemoryStream
        Using archive As New Compression.ZipArchive(zip, Compression.ZipArchiveMode.Create, True)
            For Each entry In {"intro.htm|<html><body><p>See <a href=""more/detail.htm"">detail</a><img src=""pic.png""></p></body></html>",
                               "pic.png|PNG", "more/detail.htm|<html><body><p>Back to <a href=""../intro.htm"">intro</a></p></body></html>"}
                Using writer As New StreamWriter(archive.CreateEntry(entry.Split("|"c)(0)).Open())
                    writer.Write(entry.Split("|"c)(1))
                End Using
            Next
        End Using
        Dim browser = site.AdminBrowser("I15Zip")
        browser.Get("_engine/ImportPages.aspx?projectname=I15Zip")
        ' Two .htm files become pages; the picture is not counted.
        Assert.Contains("2 Pages Imported", Text.Encoding.UTF8.GetString(browser.PostMultipart("File1", "pages.zip", zip.ToArray(), "btnUpload=Import")))
        ' Rows come ordered by pagename (detail, intro, more), so ids(0) is detail's id, ids(1)
        ' intro's, and ids(2) that of the 'more' folder's row.
        Dim pages = site.Sql("I15Zip/data/project.sdf", "SELECT id || '|' || html FROM _HelpPages WHERE pagename IN ('intro', 'detail', 'more') ORDER BY pagename")
        Dim ids = Regex.Matches(pages, "^(\w+)\|", RegexOptions.Multiline).Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
        ' Links are rewritten to pageid links: detail's '../intro.htm' becomes ids(1) and intro's
        ' 'more/detail.htm' becomes ids(0). The image moves to images/ with a number added.
        Assert.Matches("^detail\d+\|<p>Back to <a href=""default.aspx\?pageid=" & ids(1) & """>", pages)
        Assert.Matches("intro\d+\|<p>See <a href=""default.aspx\?pageid=" & ids(0) & """>detail</a><img src=""images/pic\d+\.png"">", pages)
        Assert.True(File.Exists(site.FilePath("I15Zip/" & Regex.Match(pages, "images/pic\d+\.png").Value)))
        ' The folder becomes a contents node holding detail, followed by intro, all before Admin.
        Assert.Contains("<Node Text=""more"" Value=""" & ids(2) & """ ><Node Text=""detail"" Value=""" & ids(0) & """ /></Node><Node Text=""intro"" Value=""" & ids(1) & """ /><Node Text=""Admin""",
                        site.Sql("I15Zip/data/project.sdf", "SELECT [contents xml] FROM _Contents"))
        browser.Get("_engine/ImportPages.aspx?projectname=I15Zip")
        browser.PostMultipart("File1", "pages.zip", zip.ToArray(), "btnUpload=Import") ' a second import gives new page ids
        ' The second import gives intro another id, so two distinct ids share that pagename.
        Assert.Equal("2", site.Sql("I15Zip/data/project.sdf", "SELECT count(DISTINCT id) FROM _HelpPages WHERE pagename = 'intro'"))
    End Sub

    <Fact>
    Public Sub A12_AZipEntryThatWouldLeaveTheProjectFolderIsNotWritten()
        Dim zip As New MemoryStream
        Using archive As New Compression.ZipArchive(zip, Compression.ZipArchiveMode.Create, True)
            Using writer As New StreamWriter(archive.CreateEntry("../../i15escape.htm").Open())
                writer.Write("<html><body>out</body></html>")
            End Using
        End Using
        Dim browser = site.AdminBrowser("I15Slip")
        browser.Get("_engine/ImportPages.aspx?projectname=I15Slip")
        ' Nothing is imported and no file of that name appears at the site root.
        Assert.Contains("0 Pages Imported", Text.Encoding.UTF8.GetString(browser.PostMultipart("File1", "pages.zip", zip.ToArray(), "btnUpload=Import")))
        Assert.False(File.Exists(site.FilePath("i15escape.htm")))
    End Sub

    <Fact>
    Public Sub A12_ThePagesOfTheImportFolderAreImportedWhenTheShellsPromptIsAnswered()
        Dim browser = site.AdminBrowser("I15Folder")
        Directory.CreateDirectory(site.FilePath("I15Folder/import"))
        File.WriteAllText(site.FilePath("I15Folder/import/dropped.htm"), "<html><body><p>Dropped in</p></body></html>")
        Assert.Matches("\.\./_engine/ImportPages\.aspx\?projectname=I15Folder(&|\\u0026)action=importprompt", browser.Get("I15Folder/default.aspx"))
        Assert.Contains("id=""divImportPrompt"" style=""display:;""", browser.Get("_engine/ImportPages.aspx?projectname=I15Folder&action=importprompt"))
        ' Yes imports the one file, stores its body content as the page html and empties the
        ' import folder.
        Assert.Contains("1 Pages Imported", browser.Post("btnYes=Yes"))
        Assert.Equal("<p>Dropped in</p>", site.Sql("I15Folder/data/project.sdf", "SELECT html FROM _HelpPages WHERE pagename = 'dropped'"))
        Assert.Empty(Directory.GetFiles(site.FilePath("I15Folder/import")))
    End Sub

    <Fact>
    Public Sub A12_APageIsImportedFromAnotherProjectUnderANewID()
        site.CreateProject(site.EvaluatingBrowser(), "I15From")
        site.Sql("I15From/data/project.sdf", "UPDATE _HelpPages SET html = '<p>From the other project</p>' WHERE id = 'welcome'; INSERT INTO _HelpPages (id, pagename, html) VALUES ('other', 'Other', '<p>other</p>');" &
                 "UPDATE _Contents SET [contents xml] = replace([contents xml], '<Node Text=""Admin""', '<Node Text=""Other"" Value=""other"" /><Node Text=""Admin""')")
        Dim browser = site.AdminBrowser("I15To")
        browser.Get("_engine/ImportFromProject.aspx?projectname=I15To")
        ' Posting __EVENTTARGET=lstProjects raises the list's postback. The hidden TreeView1 field
        ' holds the source contents, decoded HTML first, then URL.
        Dim tree = WebUtility.UrlDecode(WebUtility.HtmlDecode(Regex.Match(browser.Post("__EVENTTARGET=lstProjects", "lstProjects=I15From"), "name=""TreeView1"" value=""([^""]*)""").Groups(1).Value))
        Assert.Contains("<Node Text=""Other"" Value=""other"" />", tree)
        ' Any selection is cleared and only welcome is marked Selected before the tree is posted
        ' with Import.
        tree = tree.Replace(" Selected=""True""", "").Replace("Value=""welcome""", "Value=""welcome"" Selected=""True""")
        Assert.Contains("parent.window.location.href = ""../I15To/default.aspx""", browser.Post("TreeView1=" & WebUtility.UrlEncode(tree), "lstProjects=I15From", "btnImport=Import"))
        ' The target already has a welcome page, so the imported one becomes welcome1. A single
        ' row comes back, so 'other' was not imported.
        Assert.Equal("<p>From the other project</p>", site.Sql("I15To/data/project.sdf", "SELECT html FROM _HelpPages WHERE id IN ('welcome1', 'other')"))
        Assert.Contains("<Node Text=""Welcome"" Value=""welcome1"" /><Node Text=""Admin""", site.Sql("I15To/data/project.sdf", "SELECT [contents xml] FROM _Contents"))
    End Sub

    <Fact>
    Public Sub A13_AnOrphanedPageIsListedAndAddedToTheContents_APageInTheContentsIsNot()
        Dim browser = site.AdminBrowser("I15Orphan")
        site.Sql("I15Orphan/data/project.sdf", "INSERT INTO _HelpPages (id, pagename, html) VALUES ('lost', 'Lost ""Page""', '<p>lost</p>')")
        Dim report = browser.Get("_engine/reports_orphanedpages.aspx?projectname=I15Orphan")
        Assert.Contains("<a href='../I15Orphan/page.aspx?pageid=reports'>", report)
        ' Only 'lost' is offered, as every other page has a contents node.
        Assert.Equal({"lost"}, Regex.Matches(report, "name=""CheckBoxList1\$\d+"" value=""([^""]*)""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value))
        Assert.Contains("parent.window.location.href=""../I15Orphan/default.aspx""", browser.Post("CheckBoxList1$0=lost", "btnAddtoContents=Add to Contents"))
        ' The new node sits before Admin, with the quotes in its name escaped as &quot;.
        Assert.Contains("<Node Text=""Lost &quot;Page&quot;"" Value=""lost"" /><Node Text=""Admin""", site.Sql("I15Orphan/data/project.sdf", "SELECT [contents xml] FROM _Contents"))
        Assert.Contains("No Orphaned Pages Found...", browser.Get("_engine/reports_orphanedpages.aspx?projectname=I15Orphan"))
        ' A node whose externalURL holds [project name] makes the shell frame the report with the
        ' name filled in.
        site.Sql("I15Orphan/data/project.sdf", "UPDATE _Contents SET [contents xml] = replace([contents xml], '</Tree>', '<Node Text=""Orphaned Pages"" Value=""admin_orphaned_pages"" externalURL=""../_engine/reports_orphanedpages.aspx?projectname=[project name]"" /></Tree>')")
        Assert.Contains("src=""../_engine/reports_orphanedpages.aspx?projectname=I15Orphan""", browser.Get("I15Orphan/default.aspx?pageid=admin_orphaned_pages&username=admin"))
    End Sub

    <Fact>
    Public Sub A14_TheUpgradeReportsThatTheAccessProjectCannotBeOpened_AndChangesNothing()
        ' A data folder holding the SolveFen2012.txt marker and a project.dat that is plain text,
        ' not a database.
        Directory.CreateDirectory(site.FilePath("I15Old/data"))
        File.WriteAllText(site.FilePath("I15Old/data/SolveFen2012.txt"), "")
        File.WriteAllText(site.FilePath("I15Old/data/project.dat"), "an Access database")
        Dim browser = site.EvaluatingBrowser()
        Assert.Contains("Upgrade Project: R&amp;D", browser.Get("_engine/UpgradeProject.aspx?projectname=R%26D"))
        Assert.Contains("Upgrade Project: I15Old", browser.Get("_engine/UpgradeProject.aspx?projectname=I15Old"))
        ' The upgrade fails with an error line naming btnUpgrade_Click and ending in a number in
        ' parentheses. The folder keeps its two files, and ordinal order puts 'S' before 'p'.
        Assert.Matches("<td id=""tdUpgradeDesc""><img src='images/error.png'/>btnUpgrade_Click:.+\(\d+\)<br/></td>", browser.Post("btnUpgrade=Upgrade"))
        Assert.Equal({"SolveFen2012.txt", "project.dat"}, Directory.GetFiles(site.FilePath("I15Old/data")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
    End Sub

    <Fact>
    Public Sub A14_TheUpgradePagesBackupIconGivesTheOldProjectsFolderZipped()
        Directory.CreateDirectory(site.FilePath("I28Old/data"))
        File.WriteAllText(site.FilePath("I28Old/data/SolveFen2012.txt"), "")
        Dim browser = site.EvaluatingBrowser()
        browser.Get("_engine/UpgradeProject.aspx?projectname=I28Old")
        ' The backup image button is posted as a click at 5,5 with no file. The response is read
        ' as a zip whose only entry is the marker under data/, with backslashes made slashes.
        Using zip As New Compression.ZipArchive(New MemoryStream(browser.PostMultipart(Nothing, Nothing, Nothing, "imgbackup.x=5", "imgbackup.y=5")))
            Assert.Equal({"data/SolveFen2012.txt"}, zip.Entries.Select(Function(entry) entry.FullName.Replace("\", "/")))
        End Using
    End Sub

End Class
