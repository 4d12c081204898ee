''' <summary>A1-A5: authoring in the project shell, through the HTTP calls that the shell's script makes.</summary>
<Collection("web host")>
Public Class AuthoringTests

    Private ReadOnly site As WebHost

    ''' <summary>
    ''' xUnit gives every class in the "web host" collection the same WebHost through this
    ''' constructor, so all tests share one site and keep apart only by each using its own project
    ''' name.
    ''' </summary>
    Public Sub New(ByVal site As WebHost)
        Me.site = site
    End Sub

    ''' <summary>An admin in a new project made from the template, on its shell page.</summary>
    Private Function Admin(ByVal project As String, Optional ByVal sql As String = "") As Browser
        Dim browser = site.EvaluatingBrowser()
        site.CreateProject(browser, project)
        ' The SQL runs on the new project's database before the shell is first loaded, so a
        ' setting it changes, such as Draft Mode, is already in place when the admin arrives; an
        ' empty string skips it.
        If sql <> "" Then site.Sql(project & "/data/project.sdf", sql)
        browser.Get(project & "/default.aspx?username=admin")
        Return browser
    End Function

    ''' <summary>The contents tree the shell holds in its tree's hidden field.</summary>
    Private Shared Function Tree(ByVal browser As Browser) As String
        ' The value is HTML-decoded first, to undo the attribute escaping, then URL-decoded, so
        ' %3CTree%3E comes back as <Tree>; a + also becomes a space, and a page without the field
        ' gives an empty string.
        Return WebUtility.UrlDecode(WebUtility.HtmlDecode(Regex.Match(browser.Html, "name=""RadTreeView1"" value=""([^""]*)""").Groups(1).Value))
    End Function

    ''' <summary>The shell's contents after the client changed them, posted with a button of the contents.</summary>
    Private Shared Function PostTree(ByVal browser As Browser, ByVal xml As String, Optional ByVal button As String = "btnSaveContents=Save") As String
        ' EscapeDataString keeps the XML's <, & and = from splitting the form into wrong
        ' name=value pairs; by default the post is a contents save.
        Return browser.Post("RadTreeView1=" & Uri.EscapeDataString(xml), button)
    End Function

    ''' <summary>What a reader sees: the contents tree, or a page when pageid is given.</summary>
    Private Function Reader(ByVal project As String, Optional ByVal pageid As String = "") As String
        ' A plain Browser logged in as public stands for a reader, so it gets only what readers
        ' get, such as no unpublished drafts and no pages hidden in its skin.
        Dim browser As New Browser(site)
        browser.Get(project & "/default.aspx?username=public")
        Return If(pageid = "", Tree(browser), browser.Get(project & "/page.aspx?pageid=" & pageid))
    End Function

    <Fact>
    Public Sub A1_APageOpensInTheEditorAndReadersSeeItsSavedText()
        Dim browser = Admin("i13edit")
        Assert.Contains("This is the start page", browser.Ajax("action=GETEDITORHTML", "projectname=i13edit", "pageid=welcome"))
        browser.Ajax("action=SAVEPAGE", "projectname=i13edit", "pageid=welcome", "pagehtml=<p>Edited by the admin</p>")
        Assert.Contains("Edited by the admin", Reader("i13edit", "welcome"))
    End Sub

    <Fact>
    Public Sub A1_ADraftIsNotSeenByReadersUntilPublished_AndCanBeComparedOrDeleted()
        ' Draft Mode is turned on before the admin opens the shell, so the saves below go to the
        ' draft and readers keep the template text.
        Dim browser = Admin("i13draft", "UPDATE _Properties SET value = 'On' WHERE property = 'Draft Mode'")
        browser.Ajax("action=SAVEPAGE", "projectname=i13draft", "pageid=welcome", "pagehtml=<p>First draft</p>")
        Assert.Contains("This is the start page", Reader("i13draft", "welcome"))
        Assert.Contains("First draft", browser.Get("i13draft/page.aspx?pageid=welcome")) ' the author sees the draft
        Dim compare = browser.Ajax("action=GETCOMPAREHTML", "projectname=i13draft", "pageid=welcome")
        ' The draft sits inside drafthtml and the live text follows inside livehtml; .* lets any
        ' markup lie between them.
        Assert.Matches("<drafthtml><p>First draft</p></drafthtml><livehtml>.*This is the start page", compare)
        browser.Ajax("action=PUBLISHPAGE", "projectname=i13draft", "pageid=welcome")
        Assert.Contains("First draft", Reader("i13draft", "welcome"))
        browser.Ajax("action=SAVEPAGE", "projectname=i13draft", "pageid=welcome", "pagehtml=<p>Second draft</p>")
        browser.Ajax("action=DELETEDRAFTPAGE", "projectname=i13draft", "pageid=welcome")
        Assert.Contains("First draft", browser.Get("i13draft/page.aspx?pageid=welcome"))
        ' SQLite's || gives NULL when either side is NULL, so exactly | shows that status and
        ' DraftHTML are both empty strings once the draft is deleted.
        Assert.Equal("|", site.Sql("i13draft/data/project.sdf", "SELECT status || '|' || DraftHTML FROM _HelpPages WHERE id = 'welcome'"))
    End Sub

    <Fact>
    Public Sub A1_APageOrTheContentsEditedByOneUserAreReportedLockedToAnother()
        Dim first = Admin("i13lock")
        Dim second = site.EvaluatingBrowser()
        second.Get("i13lock/default.aspx?username=admin")
        ' The first admin opens the page in the editor and so holds its lock; the second is told
        ' it is locked and the holder is not.
        first.Ajax("action=GETEDITORHTML", "projectname=i13lock", "pageid=welcome")
        Assert.Contains("<lock_message>This page is being edited by another user.", second.Ajax("action=LOCKSTATUS", "projectname=i13lock", "pageid=welcome"))
        Assert.DoesNotContain("lock_message", first.Ajax("action=LOCKSTATUS", "projectname=i13lock", "pageid=welcome"))
        ' The contents lock is reported the same way: not to the first admin, who opened the shell
        ' earlier, but to the second, whose contents status also carries _locked_.
        Assert.DoesNotContain("lock_message", first.Ajax("action=CONTENTSLOCKSTATUS", "projectname=i13lock", "prop=EDITCONTENTS"))
        Assert.Contains("The contents is being edited by another user.", second.Ajax("action=CONTENTSLOCKSTATUS", "projectname=i13lock", "prop=EDITCONTENTS"))
        Assert.Contains("_locked_", second.Ajax("action=GETCONTENTSSTATUS", "projectname=i13lock"))
    End Sub

    <Fact>
    Public Sub A2_PagesAddedFromATemplateAsAnExternalPageAndAsAMergedProjectAppearInTheContents()
        site.CreateProject(site.EvaluatingBrowser(), "i13merged")
        Dim browser = Admin("i13add")
        Dim added As New List(Of String)
        ' Each string is one add-page form separated by |; the form is reloaded, the string split
        ' into name=value fields and the OK button added.
        For Each page In {"txtaddname=New Topic|lstPageTemplates=help_page", "txtaddname=Vendor|lstPageTemplates=External Page|txtExternalPage=http://vendor.example/",
                          "txtaddname=[project:i13merged]|lstPageTemplates=Merge Project|lstMergeProjects=i13merged"}
            browser.Get("_engine/addpage.aspx?projectname=i13add")
            Dim script = browser.Post(page.Split("|"c).Concat({"btnok=OK"}).ToArray())
            ' The whole match is kept rather than its groups: the AddPage call up to the closing
            ' quote of its third argument, the external URL or empty.
            added.Add(Regex.Match(script, "parent\.AddPage\(""([^""]*)"",""([^""]*)"",""([^""]*)""").Value)
        Next
        ' The ids show how names become ids: New Topic gives new_topic, and [project:i13merged]
        ' gives _project_i13merged_, which points at the engine's mergeproject.htm.
        Assert.Equal({"parent.AddPage(""new_topic"",""New Topic"",""""", "parent.AddPage(""vendor"",""Vendor"",""http://vendor.example/""",
                      "parent.AddPage(""_project_i13merged_"",""[project:i13merged]"",""../_engine/mergeproject.htm"""}, added)
        Assert.Contains("Type the text of the page here.", site.Sql("i13add/data/project.sdf", "SELECT html FROM _HelpPages WHERE id = 'new_topic'"))
        ' The shell's AddPage puts the nodes in its tree and saves the contents; the new page then opens in the page frame.
        browser.Get("i13add/default.aspx")
        ' The three nodes go just before the Admin node, as the shell's AddPage places them, with
        ' externalURL on the external and merged pages.
        PostTree(browser, Tree(browser).Replace("<Node Text=""Admin""", "<Node Text=""New Topic"" Value=""new_topic"" /><Node Text=""Vendor"" Value=""vendor"" externalURL=""http://vendor.example/"" />" &
                                                "<Node Text=""[project:i13merged]"" Value=""_project_i13merged_"" externalURL=""../_engine/mergeproject.htm"" /><Node Text=""Admin"""))
        Assert.Contains("Type the text of the page here.", browser.Get("i13add/page.aspx?pageid=new_topic"))
        Dim contents = Reader("i13add")
        Assert.Contains("<Node Text=""New Topic"" Value=""new_topic""", contents)
        Assert.Contains("Value=""vendor"" ImageUrl=""../_engine/images/tree_page.png"" externalURL=""http://vendor.example/""", contents)
        ' Readers get the merged project's own pages in place of its node, with ids prefixed by
        ' the project name and a colon.
        Assert.Contains("Value=""i13merged:welcome""", contents)
        Assert.Contains("Type the text of the page here.", Reader("i13add", "new_topic"))
    End Sub

    <Fact>
    Public Sub A2_AMergedProjectNamedWithCapitalsShowsItsPagesToReaders()
        site.CreateProject(site.EvaluatingBrowser(), "I23Merged")
        Dim browser = Admin("i23merge")
        ' The project's capitals are kept in the node's value, and readers find its pages under
        ' the same capitals, as I23Merged:welcome.
        PostTree(browser, Tree(browser).Replace("<Node Text=""Admin""", "<Node Text=""[project:I23Merged]"" Value=""_project_I23Merged_"" /><Node Text=""Admin"""))
        Assert.Contains("Value=""I23Merged:welcome""", Reader("i23merge"))
        Assert.Contains("This is the start page", Reader("i23merge", "I23Merged:welcome"))
    End Sub

    <Fact>
    Public Sub A3_DeletingAPageRemovesItAndTheNodesUnderIt()
        Dim browser = Admin("i13delete")
        browser.Get("_engine/addpage.aspx?projectname=i13delete")
        browser.Post("txtaddname=Child", "lstPageTemplates=help_page", "btnok=OK")
        browser.Get("i13delete/default.aspx")
        ' The self-closing Selected node, Welcome in this template, becomes a parent holding the
        ' Child node.
        PostTree(browser, Tree(browser).Replace("Selected=""True"" />", "Selected=""True""><Node Text=""Child"" Value=""child"" /></Node>"))
        Assert.Contains("Value=""child""", Reader("i13delete"))
        browser.Ajax("action=DELETEPAGE", "projectname=i13delete", "pageid=welcome")
        ' Deleting Welcome also removes the rows of the pages nested under it, so neither id is
        ' left.
        Assert.Equal("0", site.Sql("i13delete/data/project.sdf", "SELECT count(*) FROM _HelpPages WHERE id IN ('welcome', 'child')"))
        ' The shell then drops the node from its tree and saves the contents.
        browser.Get("i13delete/default.aspx")
        ' The lazy .*? stops at the first </Node>, which closes Welcome only because its one child
        ' is self-closing; the pattern suits only nodes whose children are all self-closing.
        PostTree(browser, Regex.Replace(Tree(browser), "<Node Text=""Welcome"".*?</Node>", ""))
        Dim contents = Reader("i13delete")
        Assert.DoesNotContain("welcome", contents)
        Assert.DoesNotContain("child", contents)
    End Sub

    <Fact>
    Public Sub A4_ContentsRenamedAndDroppedAreSaved_ReloadedAndLocked()
        Dim browser = Admin("i13contents")
        browser.Get("_engine/addpage.aspx?projectname=i13contents")
        browser.Post("txtaddname=Second", "lstPageTemplates=help_page", "btnok=OK")
        browser.Get("i13contents/default.aspx")
        ' Rename Welcome and add the new page after it in the tree, then drop the new page onto Welcome (RadTreeView1_HandleDrop); Report List is gone, so Reports holds only the system reports.
        Dim xml = Regex.Replace(Tree(browser), "<Node Text=""Report List""[^>]*/>", "").Replace("<Node Text=""Welcome""", "<Node RenamedFrom=""Welcome"" Text=""Start Here""").Replace("Selected=""True"" />", "/><Node Text=""Second"" Value=""second"" />")
        ' The drop is posted as a tree postback; the answer calls ShowSaveContents(), and the Save
        ' post that follows stores the contents.
        Assert.Contains("ShowSaveContents()", browser.Post("RadTreeView1=" & Uri.EscapeDataString(xml), "__EVENTTARGET=RadTreeView1", "__EVENTARGUMENT=drop|1|0|over"))
        Assert.Contains("href=""style_indigo.css""", browser.Post("btnSaveContents=Save")) ' the skin's styles stay after the contents' postbacks
        ' [^/]> requires the Reports node to end with > rather than />, so it still has children,
        ' the first being Unused Images.
        Assert.Matches("<Node Text=""Reports"" Value=""admin__reports""[^>]*[^/]><Node Text=""Unused Images""", site.Sql("i13contents/data/project.sdf", "SELECT [contents xml] FROM _contents")) ' the system reports stay in Reports
        Assert.Matches("<Node Text=""Start Here"" Value=""welcome""[^>]*><Node Text=""Second"" Value=""second""", Reader("i13contents"))
        ' Lock shows the lock image and sets the client's edit to false; Reload hides it and sets
        ' edit to true, as browser.Html holds each post's answer.
        Assert.Contains("id=""imgLockedContents"" style=""display:;""", browser.Post("btnLockContents=Lock"))
        Assert.Contains("""edit"":false", browser.Html)
        Assert.Contains("id=""imgLockedContents"" style=""display:none""", browser.Post("btnReloadContents=Reload"))
        Assert.Contains("""edit"":true", browser.Html)
    End Sub

    <Fact>
    Public Sub A5_PagePropertiesAreSavedAndTakeEffect()
        Dim browser = Admin("i13props")
        Assert.Contains("onclick=""Set_Property('skinhide')"" value=""indigo""", browser.Html)
        browser.Get("_engine/editlist.aspx?projectname=i13props&dataset=_PageType&fieldname=_PageType")
        ' Each line of txtItems becomes one page type; the answer is script adding them to the
        ' shell's lstPageType list.
        Assert.Contains("parent.document.getElementById('lstPageType').options[selLength] = newOpt;", browser.Post("txtItems=Guide" & vbCrLf & "Reference", "btnOK=OK"))
        browser.Get("i13props/default.aspx")
        Assert.Contains("<option>(Edit List)</option><option>Guide</option><option>Reference</option>", browser.Html)
        ' The New… and HiddenSkins attributes are set on the node the way the shell's property
        ' panel sets them; saving the contents writes them to the page row.
        PostTree(browser, Tree(browser).Replace("Value=""welcome"" ImageUrl=""../_engine/images/tree_page.png""", "Value=""welcome"" NewStatus=""Review"" NewKeywords=""alpha"" NewPageType=""Guide"" HiddenSkins=""indigo"" ImageUrl=""images/pageicon_pdf.png"""))
        Assert.Equal("Review|alpha|Guide", site.Sql("i13props/data/project.sdf", "SELECT status || '|' || keywords || '|' || type FROM _HelpPages WHERE id = 'welcome'"))
        ' Tree here reads the page the save postback returned, which already shows the new status
        ' class and icon.
        Assert.Contains("TreeNode_status_Review", Tree(browser))
        Assert.Contains("ImageUrl=""images/pageicon_pdf.png""", Tree(browser))
        Assert.DoesNotContain("Value=""welcome""", Reader("i13props")) ' hidden in the reader's skin
    End Sub

    <Fact>
    Public Sub A5_PageIconsAreUploadedAndDeleted()
        Dim browser = Admin("i13icons")
        Dim url = site.Url("_engine/EditIconList.aspx?projectname=i13icons&type=pageicon")
        ' My Icon.png is stored as pageicon_my_icon.png: the type from the query is prefixed, the
        ' name lowercased and its space made an underscore; the bytes are a GIF sent as image/png.
        Assert.Contains("value=""../i13icons/images/pageicon_my_icon.png"">my_icon</option>", Upload(url, File.ReadAllBytes(site.FilePath("_engine/images/dot.gif"))))
        Assert.Contains("<option value=""pageicon_my_icon.png"">my_icon</option>", browser.Get("i13icons/default.aspx"))
        browser.Get("_engine/EditIconList.aspx?projectname=i13icons&type=pageicon")
        ' The option's relative path is posted to delete it; the answer no longer lists it and the
        ' file is gone.
        Assert.DoesNotContain("my_icon", browser.Post("lstIcons=../i13icons/images/pageicon_my_icon.png", "btnDeleteIcon=Delete"))
        Assert.False(File.Exists(site.FilePath("i13icons/images/pageicon_my_icon.png")))
    End Sub

    ''' <summary>The icon page's form posted as multipart data with "My Icon.png" in File1 and its Upload button.</summary>
    Private Shared Function Upload(ByVal url As String, ByVal icon As Byte()) As String
        ' The page is fetched with a separate WebClient, outside the admin's session, to collect
        ' its hidden postback fields to send back with the file.
        Dim page = New WebClient().DownloadString(url)
        Dim boundary = "----i13" & Guid.NewGuid().ToString("N")
        Dim body As New MemoryStream
        Dim write = Sub(part As String)
                        Dim bytes = Text.Encoding.UTF8.GetBytes(part)
                        body.Write(bytes, 0, bytes.Length)
                    End Sub
        ' The pattern only finds hidden inputs written in the order type, name, id, value; their
        ' values are HTML-decoded because they sit in attributes.
        For Each input As Match In Regex.Matches(page, "<input type=""hidden"" name=""([^""]*)"" id=""[^""]*"" value=""([^""]*)""")
            write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & input.Groups(1).Value & """" & vbCrLf & vbCrLf & WebUtility.HtmlDecode(input.Groups(2).Value) & vbCrLf)
        Next
        write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""btnUpload""" & vbCrLf & vbCrLf & "Upload" & vbCrLf)
        ' The file part has its headers, a blank line, then the raw bytes written straight to the
        ' body without text encoding.
        write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""File1""; filename=""My Icon.png""" & vbCrLf & "Content-Type: image/png" & vbCrLf & vbCrLf)
        body.Write(icon, 0, icon.Length)
        write(vbCrLf & "--" & boundary & "--" & vbCrLf)
        Dim client As New WebClient
        client.Headers(HttpRequestHeader.ContentType) = "multipart/form-data; boundary=" & boundary
        Return Text.Encoding.UTF8.GetString(client.UploadData(url, body.ToArray()))
    End Function

End Class
