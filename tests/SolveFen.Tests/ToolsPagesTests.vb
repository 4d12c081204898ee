''' <summary>T7-T11: the Tools pages for security groups, translations, stylesheets, skins and the activity log, as the project's admin.</summary>
<Collection("web host")>
Public Class ToolsPagesTests

    Private ReadOnly site As WebHost

    Public Sub New(ByVal site As WebHost)
        Me.site = site
    End Sub

    Private Function Db(ByVal project As String, ByVal statement As String) As String
        Return site.Sql(project & "/data/project.sdf", statement)
    End Function

    ''' <summary>The skins grid's row index of a skin, as the grid's hidden field posts it.</summary>
    Private Shared Function Row(ByVal page As String, ByVal skin As String) As String
        Return "grid_skins=" & Regex.Match(page, "<tr data-index=""(\d+)""[^>]*><td>" & skin & "</td>").Groups(1).Value
    End Function

    <Fact>
    Public Sub T7_AGroupCopiedWithDatasetAndFolderRightsGivesThemToItsUsers()
        ' AdminBrowser opens a new session that has started the evaluation, creates this project
        ' from the template and opens its shell as admin, so every request below runs with admin
        ' rights.
        Dim browser = site.AdminBrowser("I17bGroups")
        ' Bob is inserted into the group named Editors before that group exists; the copy posted
        ' below creates Editors, and bob then holds its rights. The insert gives values by
        ' position, so they must follow the column order of _Users.
        Db("I17bGroups", "CREATE TABLE [Contacts] ([ID] nvarchar(50), [name] nvarchar(255)); INSERT INTO _Users VALUES ('bob', '', 'Bob', 'Editors', 'False')")
        ' The Manuals folder is created on disk so that there is a folder for the file folder
        ' rights posted below (ChkFileFolderAdd$0=Manuals).
        Directory.CreateDirectory(site.FilePath("I17bGroups/data/Manuals"))
        Assert.Contains("CopyRecord('Admin','I17bGroups')", browser.Get("_engine/tools_SecurityGrouplist.aspx?projectname=I17bGroups"))
        ' This GET must come right before the Post, because Post reads its form action and hidden
        ' fields from the page that Browser fetched last.
        Assert.Contains("Copy of Admin", browser.Get("_engine/tools_SecurityGroupDetail.aspx?action=COPY&securitygroup=Admin&projectname=I17bGroups"))
        ' Only add and find are ticked for Contacts, and only add for Manuals. Checkboxes that are
        ' not posted arrive unticked, so edit and delete end up False.
        Assert.Contains(">Editors</a>", browser.Post("txtGroupName=Editors", "chkManageSecurityGroups=on", "ChkDatasetAdd$0=Contacts", "ChkDatasetFind$0=Contacts",
                                                     "ChkFileFolderAdd$0=Manuals", "lstdefaultskin=[default]", "btnok=OK"))
        ' Sqlite3 prints the row's columns joined by "|": add and find are True, edit and delete
        ' are False, matching the ticked boxes.
        Assert.Equal("Contacts|True|False|False|True", Db("I17bGroups", "SELECT dataset, [add], [edit], [delete], [find] FROM _DatasetSecurity WHERE [security group] = 'Editors'"))
        Assert.Equal("Manuals|True|False", Db("I17bGroups", "SELECT filefolder, [add], [delete] FROM _FileFolderPermissions WHERE [security group] = 'Editors'"))

        ' A second Browser has its own cookie container, so bob's session is separate from the
        ' admin's.
        Dim bob = site.EvaluatingBrowser()
        bob.Get("I17bGroups/default.aspx?username=bob")
        ' Bob reaches the group list because chkManageSecurityGroups was ticked in the copy.
        Assert.Contains(">Editors</a>", bob.Get("_engine/tools_SecurityGrouplist.aspx?projectname=I17bGroups"))
        ' Translations were not granted in the posted form, so bob is refused that page.
        Assert.Contains("You do not have permission", bob.Get("_engine/tools_translations.aspx?projectname=I17bGroups"))
    End Sub

    <Fact>
    Public Sub T7_AGroupIsAddedEditedAndDeleted()
        Dim browser = site.AdminBrowser("I17bGroupEdit")
        browser.Get("_engine/tools_SecurityGroupDetail.aspx?action=ADD&projectname=I17bGroupEdit")
        ' Publish is ticked and chktools is not posted, so tools is stored as False.
        browser.Post("txtGroupName=Readers", "chkpublish=on", "lstdefaultskin=indigo", "btnok=OK")
        Assert.Equal("indigo|False|True", Db("I17bGroupEdit", "SELECT defaultskin, tools, publish FROM _SecurityGroups WHERE [security group] = 'Readers'"))
        browser.Get("_engine/tools_SecurityGroupDetail.aspx?action=ADD&projectname=I17bGroupEdit")
        ' A second add with the same name is refused with a message, and no second row is written.
        Assert.Contains("The name 'Readers' already exists.", browser.Post("txtGroupName=Readers", "btnok=OK"))
        ' An edit keeps the name the form shows without posting it.
        browser.Get("_engine/tools_SecurityGroupDetail.aspx?securitygroup=Readers&projectname=I17bGroupEdit")
        ' This time tools is ticked and publish is not posted, so the row flips to True|False.
        browser.Post("chktools=on", "lstdefaultskin=[default]", "btnok=OK")
        Assert.Equal("[default]|True|False", Db("I17bGroupEdit", "SELECT defaultskin, tools, publish FROM _SecurityGroups WHERE [security group] = 'Readers'"))
        Dim list = browser.Get("_engine/tools_SecurityGrouplist.aspx?projectname=I17bGroupEdit&deleterecord=Readers")
        Assert.Contains(">Readers</a>", list) ' an address without the list's token deletes nothing
        ' The token is the third argument of the list's
        ' DeleteRecord('Readers','I17bGroupEdit','…') call, captured up to the next quote.
        Dim token = Regex.Match(list, "DeleteRecord\('Readers','I17bGroupEdit','([^']+)'").Groups(1).Value
        Assert.DoesNotContain(">Readers</a>", browser.Get("_engine/tools_SecurityGrouplist.aspx?projectname=I17bGroupEdit&deleterecord=Readers&token=" & token))
        ' The row is gone from the database as well as from the list: count(*) prints 0.
        Assert.Equal("0", Db("I17bGroupEdit", "SELECT count(*) FROM _SecurityGroups WHERE [security group] = 'Readers'"))
    End Sub

    <Fact>
    Public Sub T8_ATranslatedLabelShowsInTheProject()
        Dim browser = site.AdminBrowser("I17bTranslated")
        ' The translations form has one input per label, and "Contents" is the label checked
        ' below.
        Assert.Contains("name=""Contents""", browser.Get("_engine/tools_translations.aspx?projectname=I17bTranslated"))
        ' The Post goes to the translations form fetched just above, because Browser keeps the
        ' last page.
        browser.Post("Contents=Inhalt")
        Assert.Contains("class=""ContentsLabel"">Inhalt<", browser.Get("I17bTranslated/default.aspx"))
        ' On a new visit the form reads the saved translation back as the input's value.
        Assert.Contains("value=""Inhalt""", browser.Get("_engine/tools_translations.aspx?projectname=I17bTranslated"))
    End Sub

    <Fact>
    Public Sub T9_TheSkinStylesheetOpenedFromTheEditorAndThePageStylesheetAreSaved()
        Dim browser = site.AdminBrowser("I17bStyled")
        ' EditStyleSheet opens the skin's stylesheet; Save writes the file of the tab shown.
        Assert.Contains("#tdheader", browser.Get("_engine/tools_Styles.aspx?projectname=I17bStyled&stylesheet=SKIN&skin=indigo"))
        ' The Post is sent to the skin stylesheet page opened above, so Save writes indigo's file.
        ' The response closes the editor window with RefreshAndClose().
        Assert.Contains("RefreshAndClose();", browser.Post("txtstyles=#tdheader { background-color: #123456; }", "btnsave=Save"))
        ' Without the stylesheet and skin parameters, the page opens on the project's page
        ' stylesheet.
        Assert.Contains(".page_body", browser.Get("_engine/tools_Styles.aspx?projectname=I17bStyled"))
        Assert.Contains("RefreshStyles();", browser.Post("txtstyles=.page_body { color: #654321; }", "btnapply=Apply"))
        Assert.Contains("href=""style_indigo.css""", browser.Get("I17bStyled/default.aspx"))
        ' Each colour lands in its own file, which shows that Save and Apply wrote different
        ' stylesheets.
        Assert.Contains("#123456", browser.Get("I17bStyled/style_indigo.css"))
        Assert.Contains("#654321", browser.Get("I17bStyled/pagestyles.css"))
    End Sub

    <Fact>
    Public Sub T10_ASkinIsCopiedRenamedPreviewedAndDeleted()
        Dim browser = site.AdminBrowser("I17bSkins")
        Dim page = browser.Get("_engine/tools_skins.aspx?projectname=I17bSkins")
        ' The page variable is replaced with each Post's response, so the next Row call finds the
        ' index of a skin that was just added or renamed.
        page = browser.Post(Row(page, "indigo"), "txtCopySkinName=teal", "btnCopySkin1=Copy")
        ' A copy makes both the skin's htm file and its images folder under the new name.
        Assert.True(File.Exists(site.FilePath("I17bSkins/skin_teal.htm")))
        Assert.True(File.Exists(site.FilePath("I17bSkins/images_teal/screenshot_preview.gif")))
        page = browser.Post(Row(page, "teal"), "txtRenameSkinName=green", "btnRenameSkin1=Rename")
        Assert.True(File.Exists(site.FilePath("I17bSkins/style_green.css")))
        ' Rename moves the files, so the teal stylesheet no longer exists.
        Assert.False(File.Exists(site.FilePath("I17bSkins/style_teal.css")))
        Assert.Contains("default.aspx?skin=green", browser.Post(Row(page, "green"), "btnSkinPreview=Preview"))
        Assert.Contains("style_green.css", browser.Get("I17bSkins/default.aspx?skin=green"))
        ' The list is reloaded before the delete so the grid's indexes are current.
        page = browser.Get("_engine/tools_skins.aspx?projectname=I17bSkins")
        page = browser.Post(Row(page, "green"), "btnDeleteSkin=Delete")
        Assert.DoesNotContain("<td>green</td>", page)
        ' Deleting a skin also removes its images folder.
        Assert.False(Directory.Exists(site.FilePath("I17bSkins/images_green")))
        ' Deleting mobile leaves indigo as the only skin.
        page = browser.Post(Row(page, "mobile"), "btnDeleteSkin=Delete")
        ' With one skin left, btnShowDeleteForm refuses instead of offering the delete form.
        Assert.Contains("The project must have at least one skin.", browser.Post(Row(page, "indigo"), "btnShowDeleteForm=Delete"))
        page = browser.Get("_engine/tools_skins.aspx?projectname=I17bSkins")
        browser.Post(Row(page, "indigo"), "btnEdit=Edit")
        ' Address holds the response's final URI, so it shows the editor page reached after the
        ' redirect.
        Assert.Contains("I17bSkins/editor.aspx?loadedfrom=skinsform&skin=indigo", browser.Address)
    End Sub

    <Fact>
    Public Sub T10_ASkinOfACompiledCollectionIsDownloadedIntoAnotherProject()
        Dim browser = site.AdminBrowser("I17bCollection")
        Dim page = browser.Get("_engine/tools_skins.aspx?projectname=I17bCollection")
        ' Copying indigo as teal gives the collection three skins to compile.
        browser.Post(Row(page, "indigo"), "txtCopySkinName=teal", "btnCopySkin1=Copy")
        Assert.Contains("Skins Compiled Successfully.", browser.Post("btnCompileSkins=Compile Skins"))
        ' Each line may start with U+FEFF (a byte order mark), which is trimmed. Sorting makes the
        ' check independent of the file's line order.
        Assert.Equal({"indigo", "mobile", "teal"}, File.ReadAllLines(site.FilePath("I17bCollection/skinlist.txt")).Select(Function(s) s.Trim(ChrW(&HFEFF))).OrderBy(Function(s) s))
        ' The collection URL is an application-wide property pointing at I17bCollection on this
        ' same host. Finally removes it so the other tests sharing the host don't see it.
        site.Sql("_engine/config/Application.sdf", "INSERT INTO _ApplicationProperties VALUES ('Skin Collection URL', '" & site.Url("I17bCollection/") & "')")
        Try
            Dim other = site.AdminBrowser("I17bDownload")
            ' A reader who opened the project as public is not an admin of I17bDownload.
            Dim reader = site.EvaluatingBrowser()
            reader.Get("I17bDownload/default.aspx?username=public")
            Assert.Contains("You do not have permission", reader.Get("_engine/tools_skins.aspx?projectname=I17bDownload&action=downloadskin&skin=teal"))
            ' The refused download writes nothing into the project.
            Assert.False(File.Exists(site.FilePath("I17bDownload/skin_teal.htm")))
            other.Get("_engine/default.aspx") ' the manage page reads the application properties
            ' The collection listing offers teal with a download call whose third argument is
            ' 'true'.
            Assert.Contains("downloadskin('I17bDownload','teal','true'", other.Get("_engine/tools_skins.aspx?projectname=I17bDownload&action=showskincollection"))
            ' With makeactiveskin=true, the download answers with a script that reloads the
            ' project's shell in the parent window.
            Assert.Contains("parent.window.location.href=""../I17bDownload/default.aspx""",
                            other.Get("_engine/tools_skins.aspx?projectname=I17bDownload&action=downloadskin&skin=teal&makeactiveskin=true"))
            ' Teal is now the active skin: the shell links its stylesheet.
            Assert.Contains("href=""style_teal.css""", other.Get("I17bDownload/default.aspx"))
            Assert.True(File.Exists(site.FilePath("I17bDownload/images_teal/screenshot_preview.gif")))
        Finally
            site.Sql("_engine/config/Application.sdf", "DELETE FROM _ApplicationProperties WHERE name = 'Skin Collection URL'")
        End Try
    End Sub

    <Fact>
    Public Sub T11_ALoggedActionIsReportedAndMailedAndTheLogIsCleared()
        Using mail As New MailSink()
            site.CreateProject(site.EvaluatingBrowser(), "I17bLogged")
            ' SMTP is pointed at loopback and at the sink's port, so the project's mail reaches
            ' the sink.
            Db("I17bLogged", "INSERT INTO _Properties VALUES ('SMTP Server', '127.0.0.1'); INSERT INTO _Properties VALUES ('SMTP Port', '" & mail.Port & "')")
            ' The report list page (pageid=reports) is in the project's contents.
            Db("I17bLogged", "UPDATE _contents SET [contents xml] = replace([contents xml], 'Value=""admin__reports""', 'Value=""reports""') WHERE [contents xml] NOT LIKE '%Value=""reports""%'")
            Dim browser = site.EvaluatingBrowser()
            browser.Get("I17bLogged/default.aspx?username=admin")
            Assert.Contains("name=""Log_Edit Translations""", browser.Get("_engine/activitylogsettings.aspx?projectname=I17bLogged"))
            ' Logging and mail are enabled for the Edit Translations action only. The response
            ' names the settings page again.
            Assert.Contains("activitylogsettings.aspx?projectname=I17bLogged",
                            browser.Post("Log_Edit Translations=on", "Email_Edit Translations=author@example.com", "txtFromEmail=log@example.com"))
            browser.Get("_engine/tools_translations.aspx?projectname=I17bLogged")
            ' This translation edit is the action that gets logged and mailed.
            browser.Post("Contents=Inhalt")
            ' The test waits until the sink has received a message containing this text, then
            ' checks its subject and user.
            Dim message = mail.WaitFor("Edit Translations: Edited Translations")
            Assert.Contains("Subject: SolveFen Edit Translations", message)
            Assert.Contains("User: admin", message)
            Dim report = browser.Get("I17bLogged/page.aspx?pageid=reports&sys=Activity%20Log")
            Assert.Contains("<td style=""width:15%"">Edit Translations</td>", report)
            ' The report shows the log row and the mail's delivery status.
            Assert.Contains("successfully sent to author@example.com", report)
            Assert.Contains("CLEARACTIVITYLOG", report)
            ' Ajax fetches ajaxaction.aspx first so that Post has a form to send the action to.
            browser.Ajax("projectname=I17bLogged", "action=CLEARACTIVITYLOG")
            ' After the clear action, the activity log table is empty.
            Assert.Equal("0", Db("I17bLogged", "SELECT count(*) FROM _ActivityLog"))
        End Using
    End Sub

End Class
