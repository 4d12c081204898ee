''' <summary>D1-D6: datasets in a page, designed through the shell's ajax calls and used through the page's own form.</summary>
<Collection("web host")>
Public Class DatasetTests

    Private ReadOnly site As WebHost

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
        "Owner <input id=""owner"" name=""owner"" type=""text"" fieldlocked=""true""> Notes <textarea id=""notes"" name=""notes""></textarea>" &
        "<input id=""btnsave"" type=""button"" value=""Save""><input id=""btncancel"" type=""button"" value=""Cancel"">[file attachments]</td></tr></table>"

    ''' <summary>An admin in a new project whose start page the shell saved with the given HTML.</summary>
    Private Function Admin(ByVal project As String, Optional ByVal html As String = PetsPage) As Browser
        Dim browser = site.EvaluatingBrowser()
        site.CreateProject(browser, project)
        browser.Get(project & "/default.aspx?username=admin")
        Ajax(browser, "action=SAVEPAGE", "projectname=" & project, "pageid=welcome", "pagehtml=" & html)
        Return browser
    End Function

    ''' <summary>A post to the engine's ajax page, as the shell's ajaxaction() sends it.</summary>
    Private Shared Function Ajax(ByVal browser As Browser, ParamArray ByVal fields() As String) As String
        browser.Get("_engine/ajaxaction.aspx")
        Return browser.Post(fields)
    End Function

    ''' <summary>The page's dataset form posted with an action, as SaveRecord(), EditRecord(id) and the others post it.</summary>
    Private Shared Function Record(ByVal browser As Browser, ByVal action As String, ByVal id As String, ParamArray ByVal fields() As String) As String
        Return browser.Post({"txtdatasetaction=" & action, "txtdatasetid=" & id}.Concat(fields).ToArray())
    End Function

    <Fact>
    Public Sub D5_TheFirstSaveMakesTheTable_AndTheDesignerAddsRenamesAndDeletesFieldsAndTables()
        Dim browser = Admin("i16design")
        Dim sdf = "i16design/data/project.sdf"
        Assert.Contains("<option selected=""selected"">pets</option>", Ajax(browser, "action=GETDATASOURCELIST", "projectname=i16design", "datasource=pets"))
        Dim fields = Ajax(browser, "action=GETFIELDLIST", "projectname=i16design", "datasource=pets", "type=DETAIL")
        Assert.Contains("InsertExistingField('name','NVARCHAR','DETAIL')", fields)
        Assert.Contains("InsertExistingField('notes','NTEXT','DETAIL')", fields)
        Assert.Contains("RenameField('pets','kind')", fields)
        Ajax(browser, "action=ADDFIELD", "projectname=i16design", "datasettable=pets", "fieldtype=datex", "fieldname=born")
        Assert.Contains("InsertExistingField('born','DATETIME','DETAIL')", Ajax(browser, "action=GETFIELDLIST", "projectname=i16design", "datasource=pets", "type=DETAIL"))
        Ajax(browser, "action=RENAMEFIELD", "projectname=i16design", "datasettable=pets", "oldfieldname=kind", "newfieldname=species")
        Ajax(browser, "action=DELETEFIELD", "projectname=i16design", "datasettable=pets", "fieldname=notes")
        fields = Ajax(browser, "action=GETFIELDLIST", "projectname=i16design", "datasource=pets", "type=DETAIL")
        Assert.Contains("InsertExistingField('species','NVARCHAR','DETAIL')", fields)
        Assert.DoesNotContain("'notes'", fields)
        Ajax(browser, "action=RENAMETABLE", "projectname=i16design", "datasettable=pets", "newtablename=animals")
        Assert.Contains("<option selected=""selected"">animals</option>", Ajax(browser, "action=GETDATASOURCELIST", "projectname=i16design", "datasource=animals"))
        Ajax(browser, "action=DELETETABLE", "projectname=i16design", "datasettable=animals")
        Assert.Equal("0", site.Sql(sdf, "SELECT count(*) FROM sqlite_master WHERE name IN ('pets', 'animals')"))
        Assert.Contains("The page must be saved before fields can be added.", Ajax(browser, "action=GETFIELDLIST", "projectname=i16design", "datasource=animals", "type=DETAIL"))
    End Sub

    <Fact>
    Public Sub D5_ThePropertyPanelsOfferTheTablesVariablesAndDetailPages()
        Dim browser = Admin("i16panels")
        Assert.Contains("InsertDatasetVar('[File Attachments]')", browser.Get("_engine/Properties_DatasetDetail.aspx?projectname=i16panels"))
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
        Record(reader, "add", "")
        Record(reader, "save", "", "name=Rex", "kind=dog", "notes=barks")
        Record(reader, "save", "", "name=Tom", "kind=cat")
        site.Sql("i16records/data/project.sdf", "UPDATE pets SET owner = 'shop'")
        Assert.DoesNotContain("EditRecord(", Record(reader, "find", "", "find_name=nobody")) ' a find with no match lists nothing
        Dim list = Record(reader, "find", "", "find_name=")
        Dim rex = Regex.Match(list, "EditRecord\('(\d+)'\);return false;"">Rex").Groups(1).Value
        Assert.Matches("Rex</a> \(dog\).*Tom</a> \(cat\)", list)
        Assert.Matches("Rex</a>", Record(reader, "find", "", "find_name=re"))
        Assert.DoesNotContain("Tom</a>", reader.Html)
        Dim form = Record(reader, "edit", rex)
        Assert.Contains("value=""Rex""", form)
        Assert.Contains(">barks</textarea>", form)
        Assert.Contains("<input id=""owner"" name=""owner"" type=""hidden"" value=""shop"">", form) ' locked for a reader
        Record(reader, "save", rex, "name=Rex II", "kind=dog", "notes=barks")
        Assert.Equal("Rex II|dog|shop", site.Sql("i16records/data/project.sdf", "SELECT name || '|' || kind || '|' || owner FROM pets WHERE id = '" & rex & "'"))
        Record(reader, "cancel", "")
        Assert.DoesNotContain("Rex II</a>", Record(reader, "delete", rex))
        Assert.Equal("1", site.Sql("i16records/data/project.sdf", "SELECT count(*) FROM pets"))
    End Sub

    <Fact>
    Public Sub D1_ARequiredFieldLeftEmptyIsRefused()
        Admin("i16required")
        Dim reader As New Browser(site)
        reader.Get("i16required/default.aspx?username=public")
        reader.Get("i16required/page.aspx?pageid=welcome")
        Assert.Contains("Please enter a value for 'name'", Record(reader, "save", "", "name=", "kind=dog"))
        Assert.Equal("0", site.Sql("i16required/data/project.sdf", "SELECT count(*) FROM pets"))
    End Sub

End Class
