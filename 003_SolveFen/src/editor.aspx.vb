Imports System.IO
Imports System.Data.SqlServerCe
Imports System.Web
Imports System.Text
Imports Telerik.Web.UI
Imports Telerik.Web.UI.Editor

''' <summary>
''' Page that loads one piece of project content into the editor1 rich-text control, chosen by the
''' query string, and writes it back on btnSave. The content is a help page row, a region of a skin
''' file, a page template row or a variable row. Which branch runs is decided by the first non-empty
''' key among pageid, skin, template and variable.
''' </summary>
Public Class editor
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on every request, including postbacks. It checks access first, then checks the session,
    ''' and fills the editor only on the first request, so it never overwrites what the user typed
    ''' before a click handler reads editor1.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim sProjectPath As String
        Dim sAppPath, lcl_support_path, sProjectName, sAppurl, sScript, sQuery As String

        sProjectPath = ProjPath(Request)
        sProjectName = ProjName(sProjectPath)

        ' When access is denied, only divMain is hidden and Page_Load stops here. Click handlers
        ' still fire on a postback, which is why btnSave_Click repeats this check.
        If CanViewForm("tools", sProjectName, Response, Session) = False Then
            divMain.Style("display") = "none"
            Exit Sub
        End If

        ' An empty session holds no values at all. Instead of loading anything, the page emits a
        ' client call that receives the project name and this page's URL, so the session can be
        ' re-established and the page requested again.
        If Session.Contents.Count = 0 Then

            ' Only these five keys are carried into the reload URL, each URL-encoded. A missing
            ' key becomes an empty value, so the same branch is chosen after the reload.
            sQuery = "?pageid=" & HttpUtility.UrlEncode(Request.QueryString("pageid"))
            sQuery = sQuery & "&skin=" & HttpUtility.UrlEncode(Request.QueryString("skin"))
            sQuery = sQuery & "&skinregion=" & HttpUtility.UrlEncode(Request.QueryString("skinregion"))
            sQuery = sQuery & "&template=" & HttpUtility.UrlEncode(Request.QueryString("template"))
            sQuery = sQuery & "&variable=" & HttpUtility.UrlEncode(Request.QueryString("variable"))

            sScript = "<SCRIPT type='text/javascript'>"
            sScript = sScript & "ReloadSessionandPage(""" & HttpUtility.JavaScriptStringEncode(sProjectName) & """, ""editor.aspx" & sQuery & """);"
            sScript = sScript & "</Script>"
            ClientScript.RegisterStartupScript(GetType(System.String), "ServerGenCode", sScript)

            Exit Sub

        End If

        If Page.IsPostBack = False Then

            ' The branches are tested in order, so a URL carrying both pageid and skin opens the
            ' help page. A help page is loaded with type "page", which matches none of the cases
            ' in LoadEditor.
            If Request.QueryString("pageid") <> "" Then

                LoadEditor(sProjectPath, sProjectName, "page")

                LoadHelpPage(sProjectPath, sProjectName, Request.QueryString("pageid"))

            ElseIf Request.QueryString("skin") <> "" Then

                LoadEditor(sProjectPath, sProjectName, "skin")

                Dim sRegion As String
                sRegion = Request.QueryString("skinregion")
                ' With no skinregion given, the header region is edited, so the skin branch always
                ' has a region to look up.
                If sRegion = "" Then sRegion = "tdheader"
                LoadSkinRegion(sRegion)

            ElseIf Request.QueryString("template") <> "" Then

                LoadEditor(sProjectPath, sProjectName, "template")

                LoadPageTemplate(sProjectPath, sProjectName)

            ElseIf Request.QueryString("variable") <> "" Then

                LoadEditor(sProjectPath, sProjectName, "variable")

                LoadVariable(sProjectPath, sProjectName)

            End If

        Else
            'Do nothing
        End If

    End Sub

    ''' <summary>
    ''' Sets the editor's modes and the folders its image, Flash, media and document managers may
    ''' browse. These are derived from the application-relative URL of the project folder. sType
    ''' decides the image folder and which controls are hidden; any other value, such as "page",
    ''' leaves the image folder as the project folder itself.
    ''' </summary>
    Public Sub LoadEditor(ByVal sProjectPath As String, ByVal sProjectName As String, ByVal sType As String)
        Dim sSkin As String

        Dim sAppurl As String
        Dim sLocalPath As String = ""

        sSkin = Request.QueryString("skin")

        editor1.EnableResize = False
        editor1.EditModes = Telerik.Web.UI.EditModes.Design Or Telerik.Web.UI.EditModes.Html

        editor1.AllowScripts = True

        sAppurl = Request.Url.AbsolutePath
        ' AbsolutePath is URL-encoded, so the application path is measured with spaces written as
        ' %20. For example, "/app/My%20Proj/editor.aspx" under application "/app" becomes
        ' "/My%20Proj/editor.aspx".
        If Request.ApplicationPath <> "/" Then sAppurl = Mid(sAppurl, Len(Request.ApplicationPath.Replace(" ", "%20")) + 1)
        ' The case-insensitive removal of "<project>/editor.aspx" leaves the folder above the
        ' project. In the example that is "/", giving paths such as "~/My Proj/docs".
        sAppurl = Replace(sAppurl, sProjectName.Replace(" ", "%20") & "/editor.aspx", "", 1, -1, CompareMethod.Text)

        If UCase(sType) = "SKIN" Then
            txtEditType.Value = "skin"
            ' Skin images live in a per-skin folder named images_<skin>, while templates and
            ' variables share the project's images folder.
            sLocalPath = "images_" & sSkin
            tdName.Style("display") = "none"
            Page.Header.Title = "Editing '" & sSkin & "' skin"
        ElseIf UCase(sType) = "TEMPLATE" Then
            txtEditType.Value = "template"
            sLocalPath = "images"
            tdRegion.Style("display") = "none"
            btnEditStyles.Style("display") = "none"
            Page.Header.Title = "Edit Page Template"
        ElseIf UCase(sType) = "VARIABLE" Then
            txtEditType.Value = "variable"
            sLocalPath = "images"
            tdRegion.Style("display") = "none"
            btnEditStyles.Style("display") = "none"
            Page.Header.Title = "Edit Variable"
        End If

        editor1.Skin = "Silk"

        Dim arrUploadPaths() As String
        ReDim arrUploadPaths(0)
        arrUploadPaths(0) = "~" & sAppurl & sProjectName & "/docs"

        Dim arrImagePaths() As String
        ReDim arrImagePaths(0)
        arrImagePaths(0) = "~" & sAppurl & sProjectName & "/" & sLocalPath

        ' Upload, view and delete all point at the same single folder. Users can therefore only
        ' remove files from the folder they can browse.
        CType(editor1.ImageManager, Telerik.Web.UI.FileExplorer.FileExplorerConfiguration).UploadPaths = arrImagePaths
        CType(editor1.ImageManager, Telerik.Web.UI.FileExplorer.FileExplorerConfiguration).ViewPaths = arrImagePaths
        CType(editor1.ImageManager, Telerik.Web.UI.FileExplorer.FileExplorerConfiguration).DeletePaths = arrImagePaths

        editor1.ImageManager.EnableImageEditor = True

        ' Flash, media and document managers all share the project's docs folder rather than the
        ' image folder.
        CType(editor1.FlashManager, Telerik.Web.UI.FileExplorer.FileExplorerConfiguration).UploadPaths = arrUploadPaths
        CType(editor1.FlashManager, Telerik.Web.UI.FileExplorer.FileExplorerConfiguration).ViewPaths = arrUploadPaths
        CType(editor1.FlashManager, Telerik.Web.UI.FileExplorer.FileExplorerConfiguration).DeletePaths = arrUploadPaths

        CType(editor1.MediaManager, Telerik.Web.UI.FileExplorer.FileExplorerConfiguration).UploadPaths = arrUploadPaths
        CType(editor1.MediaManager, Telerik.Web.UI.FileExplorer.FileExplorerConfiguration).ViewPaths = arrUploadPaths
        CType(editor1.MediaManager, Telerik.Web.UI.FileExplorer.FileExplorerConfiguration).DeletePaths = arrUploadPaths

        CType(editor1.DocumentManager, Telerik.Web.UI.FileExplorer.FileExplorerConfiguration).UploadPaths = arrUploadPaths
        CType(editor1.DocumentManager, Telerik.Web.UI.FileExplorer.FileExplorerConfiguration).ViewPaths = arrUploadPaths
        CType(editor1.DocumentManager, Telerik.Web.UI.FileExplorer.FileExplorerConfiguration).DeletePaths = arrUploadPaths

    End Sub

    ''' <summary>
    ''' Reads the html column of the _HelpPages row whose id equals PageID from the project's
    ''' data\project.sdf. The file path is built by plain concatenation, so sProjectPath must end
    ''' with a separator. When no row matches, the editor stays empty.
    ''' </summary>
    Public Sub LoadHelpPage(ByVal sProjectPath As String, ByVal sProjectName As String, ByVal PageID As String)

        Dim sSkinHTML As String = Nothing
        Dim sConnect As String
        Dim sSQL As String
        Dim MyConn As SqlCeConnection
        Dim MyCommand As SqlCeCommand
        Dim dr As SqlCeDataReader

        sConnect = "Data Source = " & sProjectPath & "data\project.sdf"
        MyConn = New SqlCeConnection(sConnect)
        MyConn.Open()

        sSQL = "Select * from [_HelpPages] where id=@id"
        MyCommand = New SqlCeCommand(sSQL, MyConn)
        MyCommand.Parameters.AddWithValue("@id", PageID)
        dr = MyCommand.ExecuteReader

        If dr.Read = True Then
            editor1.Content = dr("html")
        End If

        dr.Close()
        MyCommand.Dispose()
        MyConn.Close()

    End Sub


    ''' <summary>
    ''' Shows one region of a skin file in the editor. The region is the inner HTML of the element
    ''' whose id is sRegion, after the skin's HTML file is parsed with HtmlAgilityPack. It also
    ''' records the region for the later save and wires the style-sheet button to this skin.
    ''' </summary>
    Public Sub LoadSkinRegion(ByVal sRegion As String)

        Dim objStreamReader, sr As StreamReader
        Dim sSkinHTML, sSkinRegionHTML As String
        Dim oHTML As HtmlAgilityPack.HtmlDocument
        Dim sRelpath, sRegionName, sProjectPath, sProjectName, lcl_support_path As String

        sProjectPath = ProjPath(Request)
        sProjectName = ProjName(sProjectPath)

        ' Strips the project folder name and one separator from the end of the project path. For
        ' example, "C:\sites\Proj\" with name "Proj" (14 - 4 - 1 = 9 characters kept) gives
        ' "C:\sites\", and so "C:\sites\_engine\".
        lcl_support_path = Left(sProjectPath, Len(sProjectPath) - Len(sProjectName) - 1)
        sRelpath = lcl_support_path & "_engine\"

        If UCase(sRegion) = "TDHEADER" Then
            sRegionName = "Header"
        ElseIf UCase(sRegion) = "TDCONTENTSHEADER" Then
            sRegionName = "Contents Header"
        ElseIf UCase(sRegion) = "TDCONTENTSFOOTER" Then
            sRegionName = "Contents Footer"
        ElseIf UCase(sRegion) = "TDPAGEHEADER" Then
            sRegionName = "Page Header"
        ElseIf UCase(sRegion) = "TDPAGEFOOTER" Then
            sRegionName = "Page Footer"
        ElseIf UCase(sRegion) = "TDFOOTER" Then
            sRegionName = "Footer"
        End If

        ' The region value must be one of the list's item values, since ASP.NET rejects setting
        ' SelectedValue to a value not in the list.
        lstSkinRegion.SelectedValue = sRegion
        ' The hidden field carries the region into the save postback. SaveSkinRegion reads it from
        ' there rather than from the list.
        txtRegionName.Value = sRegion

        Dim sSkin As String
        sSkin = Request.QueryString("skin")

        btnEditStyles.Attributes("onclick") = "EditStyleSheet(""" & sSkin & """)"


        'Read in skin file
        objStreamReader = New StreamReader(SkinFilePath(sProjectPath, sSkin))
        ' SkinFilePath rejects skin names containing file-name-invalid characters before the file
        ' is opened. A missing skin file surfaces as an exception from the reader.
        sSkinHTML = objStreamReader.ReadToEnd
        objStreamReader.Close()

        ' The DOCTYPE check is case-insensitive. The declaration, which points at a DTD in the
        ' engine folder, is added only to this in-memory copy; the file on disk is not changed
        ' here.
        If InStr(sSkinHTML, "<!DOCTYPE", CompareMethod.Text) = 0 Then
            sSkinHTML = "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" """ & sRelpath & "xhtml1-transitional.dtd"">" & sSkinHTML
        End If

        'Load the file
        oHTML = New HtmlAgilityPack.HtmlDocument()
        ' GetElementbyId returns Nothing when the skin has no element with this id, so the region
        ' must exist in the file or reading InnerHtml fails.
        oHTML.LoadHtml(sSkinHTML)

        'Get requested region
        sSkinRegionHTML = oHTML.GetElementbyId(sRegion).InnerHtml

        editor1.Content = sSkinRegionHTML

    End Sub


    ''' <summary>
    ''' Fills the editor from a _HelpPages row, chosen by the template key compared
    ''' case-insensitively. "_COPY_" reads the row named by copyfrom and leaves the name box empty
    ''' so a new name must be given. "_NEW_" reads nothing. Any other value reads that row and puts
    ''' its id in the name box, which also serves as the rename field.
    ''' </summary>
    Public Sub LoadPageTemplate(ByVal sProjectPath As String, ByVal sProjectName As String)

        Dim sConnect As String
        Dim sSQL As String
        Dim MyConn As SqlCeConnection
        Dim MyCommand As SqlCeCommand
        Dim dr As SqlCeDataReader
        Dim sTemplate As String = Nothing

        If UCase(Request.QueryString("template")) = "_COPY_" Then
            sTemplate = Request.QueryString("copyfrom")

        ElseIf UCase(Request.QueryString("template")) <> "_NEW_" Then
            'Existing template
            sTemplate = Request.QueryString("template")
            txtName.Value = sTemplate
        End If

        ' VB treats Nothing as equal to "", so the new-template case and an empty copyfrom both
        ' skip the database.
        If sTemplate <> "" Then
            sConnect = "Data Source = " & sProjectPath & "data\project.sdf"
            MyConn = New SqlCeConnection(sConnect)
            MyConn.Open()

            sSQL = "Select * from [_HelpPages] where id=@id"
            MyCommand = New SqlCeCommand(sSQL, MyConn)
            MyCommand.Parameters.AddWithValue("@id", sTemplate)
            dr = MyCommand.ExecuteReader

            If dr.Read = True Then
                editor1.Html = dr("html")
            End If

            dr.Close()
            MyCommand.Dispose()
            MyConn.Close()
        End If

    End Sub

    ''' <summary>
    ''' Loads the value of the _variables row whose name is the variable key, and puts that name in
    ''' the name box even when no row is found. Only the exact lowercase "_new_" skips the lookup.
    ''' </summary>
    Public Sub LoadVariable(ByVal sProjectPath As String, ByVal sProjectName As String)

        Dim sVariable, sConnect, sSQL As String

        Dim MyConn As SqlCeConnection
        Dim MyCommand As SqlCeCommand
        Dim dr As SqlCeDataReader

        sVariable = Request.QueryString("variable")

        If sVariable = "_new_" Then
            Exit Sub
        End If

        sConnect = "Data Source = " & sProjectPath & "data\project.sdf"
        MyConn = New SqlCeConnection(sConnect)
        MyConn.Open()

        sSQL = "Select * from [_variables] where [variable name]=@name"
        MyCommand = New SqlCeCommand(sSQL, MyConn)
        ' Appending "" turns a missing key into an empty string, so the parameter is never given
        ' Nothing.
        MyCommand.Parameters.AddWithValue("@name", sVariable & "")
        dr = MyCommand.ExecuteReader

        If dr.Read = True Then
            editor1.Html = dr("variable value")
        End If

        dr.Close()
        MyCommand.Dispose()
        MyConn.Close()

        txtName.Value = sVariable

    End Sub

    ''' <summary>
    ''' Writes the editor's HTML back into one region of the skin file. The file is re-read and
    ''' re-parsed, the inner HTML of the element named by txtRegionName is replaced, and the whole
    ''' document is saved over the file as UTF-8. The save is logged and the region reloaded.
    ''' Nothing is written while the project's session is marked locked.
    ''' </summary>
    Public Sub SaveSkinRegion()

        Dim oHTML As HtmlAgilityPack.HtmlDocument
        Dim objStreamReader, sr As StreamReader
        Dim objStreamWriter As StreamWriter
        Dim sSkinHTML, sNewHTML, sOldHTML, sSkin, sRegion, sProjectPath, sProjectName, lcl_support_path, sRelpath As String
        Dim cn As SqlCeConnection

        sProjectPath = ProjPath(Request)
        sProjectName = ProjName(sProjectPath)

        lcl_support_path = Left(sProjectPath, Len(sProjectPath) - Len(sProjectName) - 1)
        sRelpath = lcl_support_path & "_engine\"

        ' The lock flag is compared case-insensitively against "TRUE". In that case only the demo
        ' message row is shown.
        If UCase(Session(sProjectName & "_locked")) = "TRUE" Then
            tdMessage.InnerHtml = "<img src=""../_engine/images/warning_icon.png"">&nbsp;" & GetDemoMessage()
            trMessage.Style("display") = ""
            Exit Sub
        End If

        sRegion = txtRegionName.Value

        sSkin = Request.QueryString("skin")

        'Read in skin file
        objStreamReader = New StreamReader(SkinFilePath(sProjectPath, sSkin))
        sSkinHTML = objStreamReader.ReadToEnd
        objStreamReader.Close()

        'Load the file
        oHTML = New HtmlAgilityPack.HtmlDocument()
        ' The file is parsed as it is on disk, without the DOCTYPE that LoadSkinRegion adds for
        ' display, so the saved file keeps whatever declaration it already had.
        oHTML.LoadHtml(sSkinHTML)

        'Get requested region
        sOldHTML = editor1.Content
        ' CR/LF pairs are removed before the URLs are rewritten for this skin, so the region is
        ' stored without Windows line breaks.
        sOldHTML = Replace(sOldHTML, vbCrLf, "")
        sOldHTML = GetRelativeURLs(sOldHTML, sProjectName, Request, sSkin)

        ' The region element must still exist in the file under this id, or this assignment fails
        ' before anything is written.
        oHTML.GetElementbyId(sRegion).InnerHtml = sOldHTML & ""

        'Save it
        objStreamWriter = New StreamWriter(SkinFilePath(sProjectPath, sSkin), False, Encoding.UTF8)
        objStreamWriter.Write(oHTML.DocumentNode.OuterHtml)
        objStreamWriter.Close()

        cn = New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        cn.Open()

        RecordAction(sProjectName, cn, "", "Edit Skin", "Edited Skin '" & sSkin & "' (region: " & sRegion & ")", Session, Request)

        cn.Close()

        ' Reloading shows what the file now holds, including any URL rewriting, and resets the
        ' hidden region field.
        LoadSkinRegion(sRegion)

    End Sub

    ''' <summary>
    ''' Saves the editor's HTML as a page template in _HelpPages, either updating the row named in
    ''' the query string or inserting a new one. The steps run in order: lock check, name rules,
    ''' uniqueness check, quote doubling, URL rewriting, write, log, then redirect to the template
    ''' list. Any failed check shows a message and returns without writing.
    ''' </summary>
    Public Sub SavePageTemplate()

        Dim sSQL, sConditions, sMessage, sProjectPath, sProjectName, sHTML As String
        Dim cn As SqlCeConnection
        Dim cm As SqlCeCommand


        'Do validation
        '1. Name cannot be blank
        '2. Name must be unique

        sProjectPath = ProjPath(Request)
        sProjectName = ProjName(sProjectPath)

        If UCase(Session(sProjectName & "_locked")) = "TRUE" Then
            tdMessage.InnerHtml = "<img src=""../_engine/images/warning_icon.png"">&nbsp;" & GetDemoMessage()
            trMessage.Style("display") = ""
            Exit Sub
        End If

        sMessage = ValidateName(txtName.Value, "Page Template")
        If sMessage <> "" Then
            trMessage.Cells(0).InnerHtml = "<img src=""../_engine/images/warning_icon.png"">&nbsp;" & sMessage
            trMessage.Style("display") = ""
            Exit Sub
        End If

        cn = New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        cn.Open()

        ' ValidTemplate returns an empty result when the name may be used. The connection is
        ' closed on this early exit because the redirect path is the only other place it is
        ' closed.
        sMessage = ValidTemplate(cn)
        If sMessage <> "" Then
            trMessage.Cells(0).InnerHtml = "<img src=""../_engine/images/warning_icon.png"">&nbsp;" & sMessage
            trMessage.Style("display") = ""
            cn.Close()
            Exit Sub
        End If

        sHTML = editor1.Html
        ' Single quotes are doubled because the HTML is placed inside a single-quoted SQL literal
        ' rather than passed as a parameter.
        sHTML = Replace(sHTML, "'", "''")
        sHTML = GetRelativeURLs(sHTML, sProjectName, Request, "")

        ' These markers are compared case-sensitively in lowercase here, while LoadPageTemplate
        ' matches them case-insensitively.
        If Request.QueryString("template") <> "_new_" And Request.QueryString("template") <> "_copy_" Then
            ' The update also renames the row. For example, with query template=Basic and "Wide"
            ' in the name box, the row whose id is Basic gets id and pagename Wide.
            sSQL = "UPDATE [_HelpPages] SET "
            sSQL = sSQL & "[ID] = @id, "
            sSQL = sSQL & "[pagename] = @pagename, "
            sSQL = sSQL & "[type] = 'template', "
            sSQL = sSQL & "[HTML] = '" & sHTML & "', "
            sSQL = sSQL & "[modified by] = @modifiedby, "
            ' The modified date comes from the database's clock here, while the insert branch
            ' passes the web server's time.
            sSQL = sSQL & "[modified date] = GETDATE() "
            sSQL = sSQL & "WHERE [ID]=@oldid"

            cm = New SqlCeCommand(sSQL, cn)
            cm.Parameters.AddWithValue("@id", txtName.Value)
            cm.Parameters.AddWithValue("@pagename", txtName.Value)
            cm.Parameters.AddWithValue("@modifiedby", Convert.ToString(Session(sProjectName & "_username")))
            cm.Parameters.AddWithValue("@oldid", Request.QueryString("template") & "")
            cm.ExecuteNonQuery()
            cm.Dispose()

            RecordAction(sProjectName, cn, "", "Edit Page Template", "Edited Page Template '" & txtName.Value & "'", Session, Request)

        Else

            sSQL = "INSERT INTO [_HelpPages] ([id],[pagename],[type],[html],[created by],[created date],[modified by],[modified date]) " & _
                   "VALUES (@id, @pagename, 'template', '" & sHTML & "', @createdby, @createddate, @modifiedby, @modifieddate)"

            cm = New SqlCeCommand(sSQL, cn)
            cm.Parameters.AddWithValue("@id", txtName.Value)
            cm.Parameters.AddWithValue("@pagename", txtName.Value)
            cm.Parameters.AddWithValue("@createdby", Convert.ToString(Session(sProjectName & "_username")))
            cm.Parameters.AddWithValue("@createddate", Now())
            cm.Parameters.AddWithValue("@modifiedby", Convert.ToString(Session(sProjectName & "_username")))
            cm.Parameters.AddWithValue("@modifieddate", Now())
            cm.ExecuteNonQuery()
            cm.Dispose()

            RecordAction(sProjectName, cn, "", "Add Page Template", "Added Page Template '" & txtName.Value & "'", Session, Request)

        End If

        cn.Close()

        ' Response.Redirect ends the request here, after the connection has been closed.
        Response.Redirect("../_engine/tools_PageTemplates.aspx?projectname=" & sProjectName)

    End Sub

    ''' <summary>
    ''' Saves the editor's HTML as a variable value. Line breaks are removed, URLs are rewritten,
    ''' and one enclosing anchor is stripped. The row is then updated or inserted, and the page
    ''' either closes its dialog and refreshes the parent frame or redirects to the variable list.
    ''' ValidVariable shows its own message, so this method only stops when it fails.
    ''' </summary>
    Public Sub SaveVariable()

        Dim sSQL, sConditions, sMessage, sProjectPath, sProjectName, sHTML As String
        Dim cn As SqlCeConnection
        Dim cm As SqlCeCommand
        Dim dr As SqlCeDataReader

        Dim bnew As Boolean
        Dim FirstNewHeading As Integer

        'Do validation
        '1. Name cannot be blank
        '2. Name must be unique

        sProjectPath = ProjPath(Request)
        sProjectName = ProjName(sProjectPath)

        If UCase(Session(sProjectName & "_locked")) = "TRUE" Then
            tdMessage.InnerHtml = "<img src=""../_engine/images/warning_icon.png"">&nbsp;" & GetDemoMessage()
            trMessage.Style("display") = ""
            Exit Sub
        End If

        sMessage = ValidateName(txtName.Value, "Variable")
        If sMessage <> "" Then
            trMessage.Cells(0).InnerHtml = "<img src=""../_engine/images/warning_icon.png"">&nbsp;" & sMessage
            trMessage.Style("display") = ""
            Exit Sub
        End If

        cn = New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        cn.Open()

        'Validate variable
        If Not ValidVariable(cn) Then
            cn.Close()
            Exit Sub
        End If

        sHTML = editor1.Html
        sHTML = Replace(sHTML, "'", "''")
        ' CR and LF are removed separately, so lone line feeds go too, not just CR/LF pairs as in
        ' the skin save.
        sHTML = Replace(sHTML, vbCr, "")
        sHTML = Replace(sHTML, vbLf, "")

        sHTML = GetRelativeURLs(sHTML, sProjectName, Request, "")

        ' Runs after quote doubling and URL rewriting, so only a value that is wholly one <a
        ' ...>...</a> element is unwrapped.
        sHTML = RemoveAnchorTag(sHTML)

        If Request.QueryString("variable") = "_new_" Then
            bnew = True
        End If

        ' The choice between update and insert rests only on whether a row named by the
        ' query-string key exists. "_new_" therefore inserts unless a variable literally named
        ' "_new_" exists.
        sSQL = "Select * from [_variables] where [variable name]=@name"
        cm = New SqlCeCommand(sSQL, cn)
        cm.Parameters.AddWithValue("@name", Request.QueryString("variable") & "")
        dr = cm.ExecuteReader()

        If dr.Read() = True Then
            bnew = False
        Else
            bnew = True
        End If

        dr.Close()
        cm.Dispose()

        If bnew = False Then

            ' The update can rename the variable: [variable name] takes the name box value,
            ' matched on the old name from the query string.
            sSQL = "UPDATE [_variables] SET "
            sSQL = sSQL & "[variable name] = @name, "
            sSQL = sSQL & "[variable value] = '" & sHTML & "' "
            sSQL = sSQL & "WHERE [variable name]=@oldname"

            cm = New SqlCeCommand(sSQL, cn)
            cm.Parameters.AddWithValue("@name", txtName.Value)
            cm.Parameters.AddWithValue("@oldname", Request.QueryString("variable") & "")
            cm.ExecuteNonQuery()
            cm.Dispose()

            RecordAction(sProjectName, cn, "", "Edit Variable", "Edited Variable '" & txtName.Value & "'", Session, Request)

        Else

            sSQL = "INSERT INTO [_variables] ([variable name],[variable value]) VALUES (@name, '" & sHTML & "')"

            cm = New SqlCeCommand(sSQL, cn)
            cm.Parameters.AddWithValue("@name", txtName.Value)
            cm.ExecuteNonQuery()
            cm.Dispose()

            RecordAction(sProjectName, cn, "", "Add Variable", "Added Variable '" & txtName.Value & "'", Session, Request)

        End If

        cm.Dispose()
        cn.Close()

        ' When opened with loadedfrom=EDITOR, the page runs inside a dialog. The script closes it
        ' after 400 ms and reloads the parent's frame_page, so the edited variable shows in the
        ' page.
        If UCase(Request.QueryString("loadedfrom")) = "EDITOR" Then
            'We only need to reload the page.
            Dim sScript As String

            sScript = "<SCRIPT type='text/javascript'>"
            sScript = sScript & "setTimeout(""GetRadWindow().close()"",400);"
            sScript = sScript & "parent.document.getElementById('frame_page').src=parent.document.getElementById('frame_page').src;"
            sScript = sScript & "</Script>"
            ClientScript.RegisterStartupScript(GetType(System.String), "ServerGenCode", sScript)

        Else
            Response.Redirect("../_engine/tools_variables.aspx?projectname=" & sProjectName)
        End If

    End Sub

    ''' <summary>
    ''' Builds the skin file's full path as &lt;project path&gt;skin_&lt;name&gt;.htm. For example,
    ''' "C:\sites\Proj\" and "Blue" give "C:\sites\Proj\skin_Blue.htm". Names with characters
    ''' invalid in a file name, which include path separators, are refused with HTTP 400 so the path
    ''' cannot leave the project folder.
    ''' </summary>
    Private Function SkinFilePath(ByVal sProjectPath As String, ByVal sSkin As String) As String
        If sSkin IsNot Nothing AndAlso sSkin.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
            Throw New HttpException(400, "Invalid skin name.")
        End If
        Return sProjectPath & "skin_" & sSkin & ".htm"
    End Function

    ''' <summary>
    ''' Trims the text and, if it begins with "&lt;a" and ends with "&lt;/a&gt;" (case-insensitive),
    ''' returns what lies between the first "&gt;" and the closing tag. For example, "&lt;a
    ''' href=#&gt;Hi&lt;/a&gt;" has its first "&gt;" at 9 and length 15, so Mid takes 15 - 9 - 4 = 2
    ''' characters from position 10, giving "Hi".
    ''' </summary>
    Public Function RemoveAnchorTag(ByVal sHTML As String) As String

        Dim iPos As Integer

        sHTML = Trim(sHTML)
        If UCase(Left(sHTML, 2)) = "<A" And UCase(Right(sHTML, 4)) = "</A>" Then
            iPos = InStr(sHTML, ">")
            sHTML = Mid(sHTML, iPos + 1, Len(sHTML) - iPos - 4)
        End If

        RemoveAnchorTag = sHTML

    End Function

    ''' <summary>
    ''' Returns False when the name box is blank, or when the name differs case-insensitively from
    ''' the skin being edited and a skin file with that name already exists. Keeping the same name
    ''' in any case skips the existence check.
    ''' </summary>
    Public Function ValidSkin(ByVal sProjectPath As String) As Boolean

        Dim sMessage As String = Nothing

        If Trim(txtName.Value) = "" Then
            sMessage = "Please enter a name for the skin."
        End If

        If UCase(Request.QueryString("skin")) <> UCase(txtName.Value) Then
            If FileExists(sProjectPath & "skin_" & txtName.Value & ".htm") = True Then
                sMessage = "The skin '" & txtName.Value & "' already exists. Please specify a different name."
            End If
        End If

        If sMessage <> "" Then
            ValidSkin = False
        Else
            ValidSkin = True
        End If


    End Function

    ''' <summary>
    ''' Returns an error message, or Nothing when the template name may be used. The connection is
    ''' owned by the caller and must already be open; the reader is closed before returning so the
    ''' caller can reuse it.
    ''' </summary>
    Public Function ValidTemplate(ByRef cn As SqlCeConnection) As String

        Dim sMessage As String = Nothing

        Dim sSQL As String
        Dim dr As SqlCeDataReader
        Dim cm As SqlCeCommand
        Dim sName As String

        If Trim(txtName.Value) = "" Then
            sMessage = "Please enter a name for the template."
        End If

        sName = Request.QueryString("template")
        ' A "template_" prefix on the query value is ignored when comparing names. For example,
        ' "template_Basic" against "basic" counts as the same name, and no lookup is made.
        If UCase(Left(sName, 9)) = "TEMPLATE_" Then sName = Right(sName, Len(sName) - 9)

        If UCase(sName) <> UCase(txtName.Value) Then
            ' Only rows of type template count as duplicates, since _HelpPages also holds help
            ' pages.
            sSQL = "Select * from [_HelpPages] where type='template' and id=@id"
            cm = New SqlCeCommand(sSQL, cn)
            cm.Parameters.AddWithValue("@id", txtName.Value)
            dr = cm.ExecuteReader

            If dr.Read = True Then
                sMessage = "The template '" & txtName.Value & "' already exists. Please specify a different name."
            End If

            dr.Close()
            cm.Dispose()
        End If

        ValidTemplate = sMessage


    End Function

    ''' <summary>
    ''' Same checks as ValidTemplate for the _variables table, but it shows the message itself and
    ''' returns only pass or fail. When the name is both blank and a duplicate, the duplicate
    ''' message replaces the blank one.
    ''' </summary>
    Public Function ValidVariable(ByRef cn As SqlCeConnection) As Boolean

        Dim sMessage As String = Nothing

        Dim sSQL As String
        Dim dr As SqlCeDataReader
        Dim cm As SqlCeCommand

        If Trim(txtName.Value) = "" Then
            sMessage = "Please enter a name for the variable."
        End If

        If UCase(Request.QueryString("variable")) <> UCase(txtName.Value) Then

            sSQL = "Select * from [_variables] where [variable name]=@name"
            cm = New SqlCeCommand(sSQL, cn)
            cm.Parameters.AddWithValue("@name", txtName.Value)
            dr = cm.ExecuteReader

            If dr.Read = True Then
                sMessage = "The variable '" & txtName.Value & "' already exists. Please specify a different name."
            End If

            dr.Close()
            cm.Dispose()

        End If

        If sMessage <> "" Then
            trMessage.Style("display") = ""
            tdMessage.InnerHtml = "<img src='../_engine/images/error.png'>" & sMessage
            ValidVariable = False
        Else
            ValidVariable = True
        End If


    End Function


    ''' <summary>
    ''' Since Page_Load loads nothing on postbacks, this handler is what refills the editor. Any
    ''' unsaved edits to the previous region are discarded.
    ''' </summary>
    Protected Sub lstSkinRegion_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstSkinRegion.SelectedIndexChanged
        LoadSkinRegion(lstSkinRegion.SelectedValue)
    End Sub

    ''' <summary>
    ''' Permission is checked again because a denied Page_Load only hides the page and does not stop
    ''' click events. The save target is chosen with skin first, then template, then variable; a
    ''' help page has no save branch here.
    ''' </summary>
    Protected Sub btnSave_Click(ByVal sender As Object, ByVal args As System.EventArgs) Handles btnSave.Click
        If CanViewForm("tools", ProjName(ProjPath(Request)), Response, Session) = False Then Exit Sub
        If Request.QueryString("skin") <> "" Then
            SaveSkinRegion()
        ElseIf Request.QueryString("template") <> "" Then
            SavePageTemplate()
        ElseIf Request.QueryString("variable") <> "" Then
            SaveVariable()
        End If
    End Sub

    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal args As System.EventArgs) Handles btnCancel.Click

        Dim sSkinHTML, sScript, sProjectPath, sProjectName As String

        sProjectPath = ProjPath(Request)
        sProjectName = ProjName(sProjectPath)

        ' A skin editor not opened from the skins form is assumed to sit inside a parent page. Its
        ' controls are hidden and the parent is reloaded instead of redirecting this page.
        If Request.QueryString("skin") <> "" Then
            If UCase(Request.QueryString("loadedfrom")) <> "SKINSFORM" Then
                tblheader.Style("visibility") = "hidden"
                editor1.Style("visibility") = "hidden"

                sScript = "<SCRIPT type='text/javascript'>"
                sScript = sScript & "var surl=parent.location.href;"
                sScript = sScript & "parent.location.href=surl;"
                sScript = sScript & "</Script>"
                ClientScript.RegisterStartupScript(GetType(System.String), "ServerGenCode", sScript)
            Else
                Response.Redirect("../_engine/tools_skins.aspx?projectname=" & sProjectName)
            End If
        ElseIf Request.QueryString("template") <> "" Then
            Response.Redirect("../_engine/tools_PageTemplates.aspx?projectname=" & sProjectName)
        ElseIf Request.QueryString("variable") <> "" Then
            Response.Redirect("../_engine/tools_variables.aspx?projectname=" & sProjectName)
        End If


    End Sub

End Class
