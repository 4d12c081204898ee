''' <summary>D1-D6: datasets in a page, designed through the shell's ajax calls and used through the page's own form.</summary>
<Collection("web host")>
Public Class DatasetTests

    Private ReadOnly site As WebHost

    ''' <summary>
    ''' The shared WebHost of the "web host" collection; each test uses its own project name on it.
    ''' </summary>
    Public Sub New(ByVal site As WebHost)
        Me.site = site
    End Sub

    ''' <summary>A find form listing every record, and a detail form with a required name, a value list and notes.</summary>
    Private Const PetsPage As String =
        "<table id=""tbldataset_find"" sqlquery=""-DEFAULT-"" sortfield=""name"" showall=""true""><tr><td id=""tddataset_find_fields"">" &
        "Name <input id=""find_name"" name=""find_name"" type=""text""><input id=""btnsearch"" type=""submit"" value=""Find""><img id=""imgAddDatasetRecord"" src=""x.png""></td></tr>" &
        "<tr id=""trdataset_find_detail""><td><img id=""imgDeleteRecord"" src=""x.png"">[open:name] ([kind])</td></tr></table>" &
        "<table id=""tbldataset_detail"" datasource=""pets""><tr><td id=""tddataset_detail_fields"">" &
        "Name <input id=""name"" name=""name"" type=""text"" fieldrequired=""true""> Kind <select id=""kind"" name=""kind""></select> " &
        "Owner <input id=""owner"" name=""owner"" type=""text"" fieldlocked=""true""> Notes <textarea id=""notes"" name=""notes""></textarea> Born <input id=""born"" name=""born"" type=""datex"">" &
        "<input id=""btnsave"" type=""button"" value=""Save""><input id=""btncancel"" type=""button"" value=""Cancel"">[file attachments]</td></tr></table>"

    ''' <summary>An admin in a new project whose start page the shell saved with the given HTML.</summary>
    Private Function Admin(ByVal project As String, Optional ByVal html As String = PetsPage) As Browser
        Dim browser = site.EvaluatingBrowser()
        site.CreateProject(browser, project)
        browser.Get(project & "/default.aspx?username=admin")
        ' The HTML is saved through the editor's SAVEPAGE call; this first save is what makes the
        ' page's dataset tables, as the D5 test checks.
        browser.Ajax("action=SAVEPAGE", "projectname=" & project, "pageid=welcome", "pagehtml=" & html)
        Return browser
    End Function

    ''' <summary>The page's dataset form posted with an action, as SaveRecord(), EditRecord(id) and the others post it.</summary>
    Private Shared Function Record(ByVal browser As Browser, ByVal action As String, ByVal id As String, ParamArray ByVal fields() As String) As String
        ' Record(b, "save", "", "name=Rex") posts txtdatasetaction=save, txtdatasetid= and
        ' name=Rex; an empty id means a new record.
        Return browser.Post({"txtdatasetaction=" & action, "txtdatasetid=" & id}.Concat(fields).ToArray())
    End Function

    <Fact>
    Public Sub D5_TheFirstSaveMakesTheTable_AndTheDesignerAddsRenamesAndDeletesFieldsAndTables()
        Dim browser = Admin("i16design")
        Dim sdf = "i16design/data/project.sdf"
        ' A table name comes back as the selected option, and a SQL query does too, with its <
        ' escaped as &lt;.
        Assert.Contains("<option selected=""selected"">pets</option>", browser.Ajax("action=GETDATASOURCELIST", "projectname=i16design", "datasource=pets"))
        Assert.Contains("<option selected=""selected"">SELECT * FROM pets WHERE id &lt; 3</option>", browser.Ajax("action=GETDATASOURCELIST", "projectname=i16design", "datasource=SELECT * FROM pets WHERE id < 3"))
        ' Each column's type follows the input that made it: a text input gives NVARCHAR, a
        ' textarea NTEXT.
        Dim fields = browser.Ajax("action=GETFIELDLIST", "projectname=i16design", "datasource=pets", "type=DETAIL")
        Assert.Contains("InsertExistingField('name','NVARCHAR','DETAIL')", fields)
        Assert.Contains("InsertExistingField('notes','NTEXT','DETAIL')", fields)
        Assert.Contains("RenameField('pets','kind')", fields)
        ' An added datex field becomes a DATETIME column.
        browser.Ajax("action=ADDFIELD", "projectname=i16design", "datasettable=pets", "fieldtype=datex", "fieldname=born")
        Assert.Contains("InsertExistingField('born','DATETIME','DETAIL')", browser.Ajax("action=GETFIELDLIST", "projectname=i16design", "datasource=pets", "type=DETAIL"))
        browser.Ajax("action=RENAMEFIELD", "projectname=i16design", "datasettable=pets", "oldfieldname=notes", "newfieldname=remarks")
        browser.Ajax("action=DELETEFIELD", "projectname=i16design", "datasettable=pets", "fieldname=born")
        fields = browser.Ajax("action=GETFIELDLIST", "projectname=i16design", "datasource=pets", "type=DETAIL")
        Assert.Contains("InsertExistingField('remarks','NTEXT','DETAIL')", fields) ' a renamed field keeps its type
        Assert.DoesNotContain("'notes'", fields)
        Assert.DoesNotContain("'born'", fields)
        browser.Ajax("action=RENAMETABLE", "projectname=i16design", "datasettable=pets", "newtablename=animals")
        Assert.Contains("<option selected=""selected"">animals</option>", browser.Ajax("action=GETDATASOURCELIST", "projectname=i16design", "datasource=animals"))
        browser.Ajax("action=DELETETABLE", "projectname=i16design", "datasettable=animals")
        ' After the delete sqlite_master holds neither the old nor the new table name.
        Assert.Equal("0", site.Sql(sdf, "SELECT count(*) FROM sqlite_master WHERE name IN ('pets', 'animals')"))
        ' With the table gone the field list asks for the page to be saved first.
        Assert.Contains("The page must be saved before fields can be added.", browser.Ajax("action=GETFIELDLIST", "projectname=i16design", "datasource=animals", "type=DETAIL"))
    End Sub

    <Fact>
    Public Sub D5_ThePropertyPanelsOfferTheTablesVariablesAndDetailPages()
        Dim browser = Admin("i16panels")
        Assert.Contains("InsertDatasetVar('[File Attachments]')", browser.Get("_engine/Properties_DatasetDetail.aspx?projectname=i16panels"))
        ' The panel's markup is HTML-decoded because its script calls sit in escaped attributes;
        ' it offers the pets table and the welcome page, and loads the properties of the id passed
        ' in.
        Dim summary = WebUtility.HtmlDecode(browser.Get("_engine/Properties_DatasetSummary.aspx?projectname=i16panels&id=tbldataset_summary1"))
        Assert.Contains("SetSQLQuery('tbldataset_summary1','pets')", summary)
        Assert.Contains("<option value=""welcome"">welcome</option>", summary)
        Assert.Contains("LoadProperties('tbldataset_summary1')", summary)
        Assert.Contains("prop_sqlquery", browser.Get("_engine/Properties_DatasetFind.aspx?projectname=i16panels"))
        Assert.Contains("prop_fieldrequired", browser.Get("_engine/Properties_DatasetField.aspx?projectname=i16panels"))
    End Sub

    <Fact>
    Public Sub D1_AReaderAddsFindsEditsAndDeletesRecords()
        Admin("i16records")
        Dim reader As New Browser(site)
        reader.Get("i16records/default.aspx?username=public")
        reader.Get("i16records/page.aspx?pageid=welcome")
        ' Posting add first opens an empty detail form, as the page's Add button does before a
        ' save.
        Record(reader, "add", "")
        Record(reader, "save", "", "name=Rex", "kind=dog", "notes=barks", "born=12/25/2020")
        Record(reader, "save", "", "name=Tom", "kind=cat", "born=3/14/0001") ' a year before 1000 is read back, so the list still shows
        ' owner is fieldlocked, so it is set in the database rather than through the form.
        site.Sql("i16records/data/project.sdf", "UPDATE pets SET owner = 'shop'")
        Assert.DoesNotContain("EditRecord(", Record(reader, "find", "", "find_name=nobody")) ' a find with no match lists nothing
        Dim list = Record(reader, "find", "", "find_name=")
        ' Rex's id is taken from the EditRecord link just before his name; the edit, save and
        ' delete below use it.
        Dim rex = Regex.Match(list, "EditRecord\('(\d+)'\);return false;"">Rex").Groups(1).Value
        Assert.Matches("Rex</a> \(dog\).*Tom</a> \(cat\)", list)
        ' find_name=re still finds Rex, so a find matches part of a value, and Tom is left out.
        Assert.Matches("Rex</a>", Record(reader, "find", "", "find_name=re"))
        Assert.DoesNotContain("Tom</a>", reader.Html)
        Dim form = Record(reader, "edit", rex)
        Assert.Contains("value=""Rex""", form)
        Assert.Contains(">barks</textarea>", form)
        ' Only the start of the value is checked, so anything the form writes after the date does
        ' not matter.
        Assert.Contains("value=""12/25/2020", form)
        Assert.Contains("<input id=""owner"" name=""owner"" type=""hidden"" value=""shop"">", form) ' locked for a reader
        ' This save sends no owner, yet owner stays shop, as the next assert shows.
        Record(reader, "save", rex, "name=Rex II", "kind=dog", "notes=barks")
        Assert.Equal("Rex II|dog|shop", site.Sql("i16records/data/project.sdf", "SELECT name || '|' || kind || '|' || owner FROM pets WHERE id = '" & rex & "'"))
        Record(reader, "cancel", "")
        ' The delete answers with the list without Rex II, leaving only Tom's row.
        Assert.DoesNotContain("Rex II</a>", Record(reader, "delete", rex))
        Assert.Equal("1", site.Sql("i16records/data/project.sdf", "SELECT count(*) FROM pets"))
    End Sub

    <Fact>
    Public Sub D1_ARequiredFieldLeftEmptyIsRefused()
        Admin("i16required")
        Dim reader As New Browser(site)
        reader.Get("i16required/default.aspx?username=public")
        reader.Get("i16required/page.aspx?pageid=welcome")
        ' An empty required name is refused with a message naming the field, and no row is
        ' written.
        Assert.Contains("Please enter a value for 'name'", Record(reader, "save", "", "name=", "kind=dog"))
        Assert.Equal("0", site.Sql("i16required/data/project.sdf", "SELECT count(*) FROM pets"))
    End Sub

    <Fact>
    Public Sub D1_TheUsersDatasetMakesItsRecordsProjectUsers()
        ' The form's datasource is manage_users, and its field names, including full name and
        ' security group with spaces, are those the users dataset takes.
        Dim page = "<table id=""tbldataset_detail"" datasource=""manage_users""><tr><td>User <input id=""username"" name=""username"" type=""text""> " &
            "Name <input id=""full name"" name=""full name"" type=""text""> Password <input id=""password"" name=""password"" type=""text""> " &
            "Group <select id=""security group"" name=""security group""></select><input id=""btnsave"" type=""button"" value=""Save""></td></tr></table>"
        Dim browser = Admin("i16users", page)
        Dim sdf = "i16users/data/project.sdf"
        ' Saving the page records manage_users as the project's users dataset.
        Assert.Equal("manage_users", site.Sql(sdf, "SELECT value FROM _Properties WHERE property = 'users dataset'"))
        browser.Get("i16users/page.aspx?pageid=welcome")
        Assert.Contains("<option>Admin</option>", browser.Html) ' the security groups fill the group list
        ' A save in this dataset also writes the user into _Users.
        Record(browser, "save", "", "username=ann", "full name=Ann Smith", "password=pw", "security group=Admin")
        Assert.Equal("Ann Smith|pw|Admin", site.Sql(sdf, "SELECT [full name] || '|' || password || '|' || [security group] FROM _Users WHERE username = 'ann'"))
        ' The record's id comes from manage_users, which is kept apart from _Users.
        Dim id = site.Sql(sdf, "SELECT id FROM manage_users WHERE username = 'ann'")
        Dim form = Record(browser, "edit", id)
        Assert.Contains("value=""Ann Smith""", form)
        Assert.DoesNotContain("value=""pw""", form) ' the stored password stays out of the page
        Record(browser, "save", id, "username=ann", "full name=Ann Smith", "password=", "security group=Admin")
        Assert.Equal("pw", site.Sql(sdf, "SELECT password FROM _Users WHERE username = 'ann'")) ' a blank password keeps it
        Record(browser, "delete", id)
        Assert.Equal("0", site.Sql(sdf, "SELECT count(*) FROM _Users WHERE username = 'ann'"))
    End Sub

    ''' <summary>A reader of the project's start page.</summary>
    Private Function Reader(ByVal project As String) As Browser
        Dim browser As New Browser(site)
        browser.Get(project & "/default.aspx?username=public")
        browser.Get(project & "/page.aspx?pageid=welcome")
        Return browser
    End Function

    <Fact>
    Public Sub D2_ARecordListsItsChildRecordsAndAddsThem()
        ' The summary lists rows of toys, opens each on the toys page and allows adding and
        ' deleting them.
        Dim summary = "<table id=""tbldataset_summary1"" sqlquery=""select * from [toys]"" openpage=""toys"" allowadd=""true"" allowdelete=""true""><tr><td>[open:toy]</td></tr></table>"
        Dim browser = Admin("i16summary", PetsPage & summary)
        ' The toys page is put straight into _HelpPages and the top of the contents, so it exists
        ' for the SAVEPAGE below that makes its toys table.
        site.Sql("i16summary/data/project.sdf", "INSERT INTO _HelpPages (id, pagename, html) VALUES ('toys', 'Toys', ''); " &
            "UPDATE _contents SET [contents xml] = replace([contents xml], '<Tree>', '<Tree><Node Text=""Toys"" Value=""toys"" />')")
        browser.Ajax("action=SAVEPAGE", "projectname=i16summary", "pageid=toys", "pagehtml=<table id=""tbldataset_detail"" datasource=""toys""><tr><td>Toy <input id=""toy"" name=""toy"" type=""text""></td></tr></table>")
        Dim user = Reader("i16summary")
        Record(user, "save", "", "name=Rex")
        Dim rex = site.Sql("i16summary/data/project.sdf", "SELECT id FROM pets")
        ' The parent's edit form links to the toys page with datasetaction=add; HtmlDecode turns
        ' the link's &amp; into & so it can be requested.
        Dim add = WebUtility.HtmlDecode(Regex.Match(Record(user, "edit", rex), "href=""\w+\.aspx\?(pageid=toys[^""]*datasetaction=add)""").Groups(1).Value)
        Assert.Contains("returnrecordid=" & rex, add)
        user.Get("i16summary/page.aspx?" & add)
        ' Saving the child sends the reader back to the parent record's edit page.
        Assert.Contains("page.aspx?pageid=welcome&datasetaction=edit&datasetid=" & rex, Record(user, "save", "", "toy=ball")) ' back to the parent
        Dim parent = WebUtility.HtmlDecode(user.Get("i16summary/page.aspx?pageid=welcome&datasetaction=edit&datasetid=" & rex))
        ' The parent lists ball with a link carrying the parent table, its id and page, and the
        ' child's own id; allowdelete adds a delete link.
        Assert.Matches("pageid=toys&parentdatasource=pets&returnrecordid=" & rex & "&returnpageid=welcome&datasetaction=edit&datasetid=\d+"">ball</a>", parent)
        Assert.Contains("datasetaction=delete", parent)
    End Sub

    <Fact>
    Public Sub D3_ARecordTakesAttachmentsThatAreListedAndDeleted()
        Admin("i16files")
        Dim user = Reader("i16files")
        Record(user, "save", "", "name=Rex")
        Dim rex = site.Sql("i16files/data/project.sdf", "SELECT id FROM pets")
        ' The edit form's upload frame names uploadfile.aspx with its query; that page is opened
        ' on its own and posted as its AsyncUpload1 control would.
        Dim upload = WebUtility.HtmlDecode(Regex.Match(Record(user, "edit", rex), "src=""\.\./_engine/(uploadfile\.aspx[^""]*)""").Groups(1).Value)
        user.Get("_engine/" & upload)
        user.PostMultipart("AsyncUpload1", "note.txt", Text.Encoding.UTF8.GetBytes("vaccinated"), "btnUploadTrigger=Upload")
        ' The answer sets txtdatasetid to Rex's id, so his record shows again after the upload.
        Assert.Contains("txtdatasetid.value=""" & rex & """", user.Html) ' the record shows again
        Dim form = user.Get("i16files/page.aspx?pageid=welcome&datasetaction=edit&datasetid=" & rex)
        Assert.Contains(">note.txt</a>", form)
        ' The folder comes from the DeleteFile link as a script string with each backslash
        ' doubled; Replace halves them, so a\\b becomes a\b.
        Dim folder = Regex.Match(form, "DeleteFile\('i16files','([^']*)','note.txt'").Groups(1).Value.Replace("\\", "\")
        user.Ajax("action=DELETEFILE", "projectname=i16files", "foldername=" & folder, "filename=note.txt")
        Assert.DoesNotContain("note.txt", user.Get("i16files/page.aspx?pageid=welcome&datasetaction=edit&datasetid=" & rex))
    End Sub

    <Fact>
    Public Sub D3_TheFileFolderListsUploadsAndDeletesFiles()
        ' [file folder] gives a folder named after the page id, welcome, as the DeleteFile link
        ' shows.
        Dim browser = Admin("i16folder", "<p>Files</p>[file folder]")
        browser.Get("i16folder/page.aspx?pageid=welcome")
        browser.Get("_engine/" & WebUtility.HtmlDecode(Regex.Match(browser.Html, "src=""\.\./_engine/(uploadfile\.aspx[^""]*)""").Groups(1).Value))
        browser.PostMultipart("AsyncUpload1", "plan.txt", Text.Encoding.UTF8.GetBytes("plan"), "btnUploadTrigger=Upload")
        Assert.Contains("DeleteFile('i16folder','welcome','plan.txt','')", browser.Get("i16folder/page.aspx?pageid=welcome"))
        browser.Ajax("action=DELETEFILE", "projectname=i16folder", "foldername=welcome", "filename=plan.txt")
        Assert.DoesNotContain("plan.txt", browser.Get("i16folder/page.aspx?pageid=welcome"))
    End Sub

    ''' <summary>E-mail sent when a record is added, and one to confirm first when a record is deleted.</summary>
    Private Const MailTables As String =
        "<table id=""tblOnAddEmail""><tr><td id=""tdOnAddEmail_prompt""></td><td id=""tdOnAddEmail_from"">shop@example.com</td><td id=""tdOnAddEmail_to"">owner@example.com</td>" &
        "<td id=""tdOnAddEmail_subject"">New pet [field:name]</td><td id=""tdOnAddEmail_body"">[field:All Fields]</td></tr></table>" &
        "<table id=""tblOnDeleteEmail""><tr><td id=""tdOnDeleteEmail_prompt"">Tell the owner?</td><td id=""tdOnDeleteEmail_from"">shop@example.com</td><td id=""tdOnDeleteEmail_to"">owner@example.com</td>" &
        "<td id=""tdOnDeleteEmail_subject"">Gone [field:name]</td><td id=""tdOnDeleteEmail_body"">Bye</td></tr></table>"

    <Fact>
    Public Sub D4_AnAddedRecordIsMailed_AndADeletedOneFirstConfirmedInTheEmailPrompt()
        ' The sink is disposed only after both messages are checked.
        Using sink As New MailSink()
            Admin("i16mail", PetsPage & MailTables)
            ' The project's SMTP settings point at the sink on the loopback address and its port.
            site.Sql("i16mail/data/project.sdf", "INSERT INTO _Properties VALUES ('SMTP Server', '127.0.0.1'), ('SMTP Port', '" & sink.Port & "'); UPDATE _Users SET password = 'pw' WHERE username = 'admin'")
            Dim user = Reader("i16mail")
            Record(user, "save", "", "name=Rex", "kind=dog")
            ' The add mail's body is [field:All Fields], which writes fields as name = value.
            Assert.Contains("name = Rex", sink.WaitFor("Subject: New pet Rex"))
            Dim rex = site.Sql("i16mail/data/project.sdf", "SELECT id FROM pets")
            ' A delete whose e-mail has a prompt answers with a radopen call to the prompt page
            ' instead of mailing, so no Gone Rex message exists yet.
            Dim prompt = Regex.Match(Record(user, "delete", rex), "radopen\(""\.\./_engine/([^""]*)""").Groups(1).Value
            Assert.DoesNotContain("Gone Rex", sink.Messages())
            Assert.Contains("Tell the owner?", user.Get("_engine/" & prompt))
            user.Post("txtTo=owner@example.com", "txtFrom=shop@example.com", "txtSubject=Gone Rex", "btnSend=Send")
            Assert.Contains("Subject: Gone Rex", sink.WaitFor("Subject: Gone Rex"))
        End Using
    End Sub

    <Fact>
    Public Sub D6_ADropdownOffersTheValuesOfItsList()
        Dim browser = Admin("i16lists")
        browser.Get("i16lists/page.aspx?pageid=welcome")
        ' The admin's add form offers (Edit List) in the kind list.
        Assert.Contains("<option>(Edit List)</option>", Record(browser, "add", ""))
        ' Each line of txtItems becomes an item of the pets dataset's kind list.
        browser.Get("_engine/editlist.aspx?projectname=i16lists&dataset=pets&fieldname=kind")
        Assert.Contains("options[selLength] = newOpt", browser.Post("txtItems=dog" & vbCrLf & "cat", "btnOK=OK"))
        ' A reader's add form offers the items in the order posted and no (Edit List) entry.
        Dim form = Record(Reader("i16lists"), "add", "")
        Assert.Contains("<option>dog</option><option>cat</option></select>", form)
        Assert.DoesNotContain("(Edit List)", form)
    End Sub

End Class
