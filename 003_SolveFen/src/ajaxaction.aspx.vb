Imports SolveFen._Common
Imports System.IO
Imports System.Data.SqlServerCe
Partial Class AjaxAction : Inherits System.Web.UI.Page

''' <summary>
''' Picks one handler from the "action" value and runs it. The form field wins, and the query string
''' is read only when the form gives none. The value is upper-cased, so "savePage" and "SAVEPAGE"
''' reach the same branch. Most handlers write their answer into body.InnerHtml. An action matching
''' no branch does nothing.
''' </summary>
Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    ' Runs before dispatch so that the per-project session keys the handlers read, such as
    ' "_locked", "_format" and "_prop_DraftMode", are loaded when the session was empty.
    CheckSession()

    Dim sAction As String = UCase(Request.Form("action"))
    ' A missing form field compares equal to "" in VB, so an absent "action" form value falls back
    ' to the query string.
    If sAction = "" Then sAction = UCase(Request.QueryString("action"))

    If sAction = "REPORTACTIVEPAGE" Then

        ' The two checks are independent. One request may report both an active page and active
        ' contents.
        If Request.Form("activepageid") <> "" Then
            _Contents_Functions.ReportActivePage(Request.Form("projectname"), Request.Form("activepageid"), Application, Session)
        End If
        If Request.Form("activecontents") <> "" Then
            _Contents_Functions.ReportActiveContents(Request.Form("projectname"), Application, Session)
        End If

    ElseIf sAction = "LOCKSTATUS" Then
        LockStatus()
    ElseIf sAction = "GETCONTENTSSTATUS" Then
        GetContentsStatus()
    ElseIf sAction = "INDEX" Then
        getIndex()
    ElseIf sAction = "GETEDITORHTML" Then
        GetEditorHTML()
    ElseIf sAction = "CHANGESKIN" Then
        ChangeSkin()
    ElseIf sAction = "CHANGEHOSTEDEDITION" Then
        ChangeHostedEdition()
    ElseIf sAction = "DELETEPUBLISHFOLDER" Then
        DeletePublishFolder()
    ElseIf sAction = "DELETECOMMENT" Then
        DeleteComment()
    ElseIf sAction = "CHANGECOMMENTSTATUS" Then
        ChangeCommentStatus()
    ElseIf sAction = "SAVEPAGE" Then
        SavePage()
    ElseIf sAction = "DELETEPAGE" Then
        DeletePage()
    ElseIf sAction = "LOGOUT" Then
        Project_Logout()
    ElseIf sAction = "CONTENTSLOCKSTATUS" Then
        ContentsLockStatus()
    ElseIf sAction = "ADDFIELD" Then
        AddField()
    ElseIf sAction = "DELETEFIELD" Then
        DeleteField()
    ElseIf sAction = "RENAMEFIELD" Then
        RenameField()
    ElseIf sAction = "GETDATASOURCELIST" Then
        GetDatasourceList()
    ElseIf sAction = "GETFIELDLIST" Then
        GetFieldList()
    ElseIf sAction = "SAVEPASTEIMAGE" Then
        SavePasteImage()
    ElseIf sAction = "ADDHELPFULCOMMENT" Then
        AddHelpfulComment()
    ElseIf sAction = "ADDCOMMENT" Then
        AddComment()
    ElseIf sAction = "DELETEFILE" Then
        DeleteFile()
    ElseIf sAction = "DELETETABLE" Then
        DeleteTable()
    ElseIf sAction = "RENAMETABLE" Then
        RenameTable()
    ElseIf sAction = "CLEARACTIVITYLOG" Then
        ClearActivityLog()
    ElseIf sAction = "RATEPAGE" Then
        RatePage()
    ElseIf sAction = "PUBLISHPAGE" Then
        PublishPage()
    ElseIf sAction = "DELETEDRAFTPAGE" Then
        DeleteDraftPage()
    ElseIf sAction = "GETCOMPAREHTML" Then
        CompareDraftPage()
    ElseIf sAction = "SETSERVERPAGEID" Then
        SetServerPageID()

    End If
End Sub

''' <summary>
''' A session holding fewer than five entries is treated as not yet loaded. It is then filled from
''' the project database using the username and password posted in the same form. With no project
''' name posted, nothing is loaded.
''' </summary>
Public Sub CheckSession()

    Dim sProjectsPath = GetProjectsPath(Request)
    Dim sProjectName = Request.Form("projectname")
    ' No separator is inserted between the projects path and the project name, so GetProjectsPath
    ' is expected to end with one. For example, "C:\Projects\" plus "Demo" gives
    ' "C:\Projects\Demo\".
    Dim sProjectFolder = sProjectsPath + sProjectName + "\"
    If Session.Contents.Count < 5 Then
        If Request.Form("projectname") <> "" Then

            ' Every handler builds its connection the same way, to the file data\project.sdf
            ' inside the project folder.
            Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
            cn.Open()
            _Startup.LoadSession(Session, Application, sProjectsPath, sProjectName, Request, cn, Request.Form("username"), Request.Form("password"))
            cn.Close()
            cn.Dispose()
            cn = Nothing
        End If
    End If

End Sub

''' <summary>
''' Writes the lock text from IsPageLocked into the body. An unlocked page yields an empty body, and
''' the else branch also turns a Nothing status into "".
''' </summary>
Public Sub LockStatus()
    Dim sPageID As String = Request.Form("pageid")
    Dim sProjectName As String = Request.Form("projectname")
    Dim sStatus As String = IsPageLocked(sPageID, sProjectName, Request, Application, Session)
    If sStatus <> "" Then
        body.InnerHtml = sStatus
    Else
        body.InnerHtml = ""
    End If
End Sub

''' <summary>
''' The lock check takes precedence over the freshness check. The body is "_locked_", "_need
''' update_" or empty, and the update test runs only when the contents are not locked.
''' </summary>
Public Sub GetContentsStatus()

    Dim sStatus = ""
    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sProjectName As String = Request.Form("projectname")

    If _Contents_Functions.IsContentsLocked(sProjectName, Session, Application) <> "" Then
        sStatus = "_locked_"
    Else
        If ContentsNeedsUpdate(sProjectName, sProjectsPath) = True Then
            sStatus = "_need update_"
        End If
    End If
    body.InnerHtml = sStatus

End Sub

Public Sub getIndex()
    Dim sIndex As String = Nothing
    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sProjectName As String = Request.Form("projectname")
    Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"
    Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
    cn.Open()
    Dim sFormat As String
    ' A session format of "frames", in any case, builds the index for the frame layout. Any other
    ' value builds it with an empty format.
    If UCase(Session(sProjectName & "_format")) = "FRAMES" Then
        sFormat = "frame_page"
    Else
        sFormat = ""
    End If
    sIndex = BuildIndex(sProjectName, sProjectFolder, Session, Application, sFormat, "dynamic", cn, Request, "")
    If UCase(sFormat) = "FRAME_PAGE" Then
        ' Points index links at the frame page. For example, "Default.aspx?pageid=12" becomes
        ' "page.aspx?pageid=12"; vbTextCompare makes the match ignore case.
        sIndex = Replace(sIndex, "default.aspx?pageid=", "page.aspx?pageid=", , , vbTextCompare)
    End If
    ' Logged before the connection is closed, because RecordAction writes through the open
    ' connection.
    RecordAction(sProjectName, cn, "", "View Index", "Viewed Index", Session, Request)
    cn.Close()
    body.InnerHtml = sIndex

End Sub

''' <summary>
''' Returns the editable HTML of one page, as produced by GetPage_Edit, for the page id posted with
''' the request.
''' </summary>
Public Sub GetEditorHTML()
    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sProjectName As String = Request.Form("projectname")
    Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"
    Dim sPageID As String = Request.Form("pageid")
    Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
    cn.Open()
    Dim sHTML As String = GetPage_Edit(sProjectFolder, sProjectName, sPageID, Request, Session, Application, cn)
    cn.Close()
    body.InnerHtml = sHTML
End Sub

Public Sub ChangeSkin()
    Dim sProjectName As String = Request.Form("projectname")
    ' The skin is kept per project in session only. Nothing is written to the database.
    Session(sProjectName & "_skin") = Request.Form("skin")
End Sub

Public Sub ChangeHostedEdition()
    ' Unlike most keys here, this one is not prefixed with the project name, so it applies to
    ' every project in the session.
    Session("appedition") = Request.Form("edition")
End Sub

''' <summary>
''' Deletes a named folder inside a project folder. Both the project name and the folder name must
''' be non-empty.
''' </summary>
Public Sub DeletePublishFolder()
    Dim sProjectName As String = Request.Form("projectname")
    If sProjectName = "" Then Exit Sub
    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sFolderName As String = Request.Form("foldername")
    If sFolderName = "" Then Exit Sub
    Dim sFullPath = sProjectsPath & sProjectName & "\" & sFolderName
    ' Two containment checks are made. The project folder must resolve inside the projects path,
    ' and the target must resolve inside the project folder. A folder name of "..\Other" resolves
    ' to a sibling project and stops here.
    If Not IsInsideFolder(sProjectsPath, sProjectsPath & sProjectName) Or Not IsInsideFolder(sProjectsPath & sProjectName & "\", sFullPath) Then Exit Sub
    If Directory.Exists(sFullPath) Then
        ' The True argument removes the folder with all its files and subfolders.
        Directory.Delete(sFullPath, True)
    End If
End Sub

Public Sub DeleteComment()

    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sProjectName As String = Request.Form("projectname")
    Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"
    Dim sCommentID As String = Request.Form("commentid")
    Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
    cn.Open()
    ' The comment id is passed as a parameter rather than joined into the SQL text.
    Dim sSQL As String = "DELETE from [_comments] where [id] = @id"

    Dim cmdCopy = New SqlCeCommand(sSQL, cn)
    cmdCopy.Parameters.AddWithValue("@id", sCommentID)
    cmdCopy.ExecuteNonQuery()
    cmdCopy.Dispose()

    cn.Close()

End Sub

Public Sub ChangeCommentStatus()
    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sProjectName As String = Request.Form("projectname")
    Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"
    ' The project name is checked here, after the folder path was already built from it.
    If sProjectName = "" Then Exit Sub
    Dim sCommentID As String = Request.Form("commentid")
    Dim sStatus As String = Request.Form("status")

    Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
    cn.Open()
    Dim sSQL As String

    sSQL = "UPDATE [_Comments] SET "
    ' The status is joined into the SQL text with single quotes doubled, so "it's" becomes 'it''s'
    ' and stays inside the literal. The id is passed as a parameter.
    sSQL += "[status] = '" & Replace(sStatus, "'", "''") & "'"
    sSQL += " WHERE [ID]=@id"

    Dim cmdCopy = New SqlCeCommand(sSQL, cn)
    cmdCopy.Parameters.AddWithValue("@id", sCommentID)
    cmdCopy.ExecuteNonQuery()
    cmdCopy.Dispose()
    cn.Close()

End Sub

''' <summary>
''' Saves the posted page HTML. In draft mode it goes to DraftHTML with a draft status; otherwise it
''' replaces the live HTML. Detail pages also get their data table created when it is missing. Every
''' save stamps the modifying user and the date, and logs the action.
''' </summary>
Public Sub SavePage()
    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sProjectName As String = Request.Form("projectname")
    Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"
    Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
    cn.Open()


    Dim sPageID As String = Request.Form("pageid")

    Dim cmd As SqlCeCommand
    Dim dr As SqlCeDataReader
    Dim sSQL As String

    Dim sNewStatus As String

    ' In draft mode the page's current status decides the new one. A page still marked NewDraft
    ' keeps that status, and any other status becomes EditDraft. When no row matches, sNewStatus
    ' stays Nothing and is later written as an empty status.
    If UCase(Session(sProjectName & "_prop_DraftMode")) = "ON" Then

        sSQL = "Select * from [_HelpPages] where id='" & Replace(sPageID, "'", "''") & "'"
        cmd = New SqlCeCommand(sSQL, cn)
        dr = cmd.ExecuteReader()
        If dr.Read() Then

            If UCase("" & dr("status")) = "NEWDRAFT" Then
                sNewStatus = "NewDraft"
            Else
                sNewStatus = "EditDraft"
            End If
        End If
        ' The reader is closed before the UPDATE and logging commands reuse the same connection.
        dr.Close()

    End If

    ' When the session is marked locked, nothing is saved and nothing is logged.
    If UCase(Session(sProjectName & "_locked")) = "TRUE" Then
        'Do nothing. This function is disabled because the person does not have the proper
        'permissions to save
    Else
        Dim sNewPageHTML As String = Request.Form("pagehtml")

        ' A non-empty id attribute on the tbldataset_detail table, as read by GetTagAttribute,
        ' marks the page as a detail page backed by a data table.
        If GetTagAttribute(sNewPageHTML, 1, "table", "tbldataset_detail", "id") <> "" Then
            'This page is a detail page
            Dim sDataSourceName As String = GetTagAttribute(sNewPageHTML, 1, "table", "tbldataset_detail", "datasource")

            ' With no data source named, the page id becomes the table name. It is written back
            ' into the HTML so the saved markup and the created table agree.
            If sDataSourceName = "" Then
                'This is a folder page and no data source has been set. Create the data source
                sDataSourceName = sPageID
                'Set the property
                sNewPageHTML = SetTagAttribute(sNewPageHTML, "table", "tbldataset_detail", "datasource", sPageID)
            End If

            ' The table is built only when missing, so later saves keep existing data.
            ' CreateDatasetTable receives the HTML after the datasource attribute was set.
            If DataTableExists(cn, sDataSourceName) = False Then
                'Build the data source
                CreateDatasetTable(cn, sNewPageHTML, sDataSourceName, sProjectName, Session)
            End If

        End If

        ' Single quotes are doubled before GetRelativePageURLs runs, so the URL rewrite works on
        ' text that is already escaped for the SQL literal.
        sNewPageHTML = Replace(sNewPageHTML, "'", "''")
        sNewPageHTML = GetRelativePageURLs(sNewPageHTML, sProjectName, Request)

        sSQL = "UPDATE [_HelpPages] SET "

        ' Draft mode leaves the live HTML untouched and stores the draft with its status. Outside
        ' draft mode the live HTML is overwritten directly.
        If UCase(Session(sProjectName & "_prop_DraftMode")) = "ON" Then
            sSQL += "[DraftHTML] = '" & sNewPageHTML & "', "
            sSQL += "[status] = '" & sNewStatus & "', "
        Else
            sSQL += "[HTML] = '" & sNewPageHTML & "', "
        End If

        sSQL += "[modified by] = '" & Replace(CStr(Session(sProjectName & "_username")), "'", "''") & "', "
        ' GETDATE() is evaluated by the database engine, whereas the comment handlers stamp dates
        ' with the web server's Now().
        sSQL += "[modified date] = GETDATE() "
        sSQL += "WHERE [ID]='" & Replace(sPageID, "'", "''") & "'"

        cmd = New SqlCeCommand(sSQL, cn)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        RecordAction(sProjectName, cn, sPageID, "Save Page", "Saved Page '" & sPageID & "'", Session, Request)

        cn.Close()
    End If

End Sub

''' <summary>
''' Deletes a page and every page id returned by GetXML_applyFilter for it. For each id it removes
''' the page row and that page's comments, and logs each deletion.
''' </summary>
Public Sub DeletePage()

    Dim sPageID As String = Request.Form("pageid")
    Dim sProjectName As String = Request.Form("projectname")
    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"

    ' Blank or whitespace-only page ids and project names end the request before any database
    ' work.
    If Trim(sPageID) = "" Then Exit Sub
    If Trim(sProjectName) = "" Then Exit Sub

    Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
    cn.Open()

    Dim sPageIDs As String = GetContentsXML(cn)
    sPageIDs = GetXML_applyFilter(sPageIDs, sPageID)
    ' The filter signals failure with the text "ERROR", compared without regard to case. The
    ' connection is closed before leaving.
    If UCase(sPageIDs) = "ERROR" Then
        cn.Close()
        Exit Sub
    End If
    Dim sReader As New System.IO.StringReader(sPageIDs)
    Dim xmlreader As New System.Xml.XmlTextReader(sReader)
    ' Setting XmlResolver to Nothing stops the reader from fetching any external resource
    ' referenced by the XML.
    xmlreader.XmlResolver = Nothing

    Dim sSQL As String
    Dim cmd As SqlCeCommand

    Dim sAddPageID As String
    While (xmlreader.Read())
        If UCase(xmlreader.Name) = "NODE" Then
            ' Only start tags are handled, so a closing NODE tag does not trigger a second delete
            ' of the same id.
            If xmlreader.IsStartElement() Then
                sAddPageID = xmlreader.GetAttribute("Value")

                sSQL = "Delete from [_HelpPages] where [ID]='" & Replace(sAddPageID, "'", "''") & "'"
                cmd = New SqlCeCommand(sSQL, cn)
                cmd.ExecuteNonQuery()

                sSQL = "Delete from [_Comments] where [pageid]='" & Replace(sAddPageID, "'", "''") & "'"
                cmd = New SqlCeCommand(sSQL, cn)
                cmd.ExecuteNonQuery()

                ' The log entry's page field is always the requested page id, while the text names
                ' the id actually deleted.
                RecordAction(sProjectName, cn, sPageID, "Delete Page", "Delete Page '" & sAddPageID & "'", Session, Request)

            End If
        End If
    End While

    xmlreader.Close()
    cn.Close()

End Sub

''' <summary>
''' Blanks the project's credential, permission and mode keys, and sets the page mode to "live". The
''' keys stay in the session holding empty strings, so the entry count that CheckSession tests does
''' not drop.
''' </summary>
Public Sub Project_Logout()

    Dim sProjectName As String = Request.Form("projectname")
    Session(sProjectName & "_username") = ""
    Session(sProjectName & "_fullname") = ""
    Session(sProjectName & "_password") = ""
    Session(sProjectName & "_perm_publish") = ""
    Session(sProjectName & "_perm_editpages") = ""
    Session(sProjectName & "_perm_addpages") = ""
    Session(sProjectName & "_perm_deletepages") = ""
    Session(sProjectName & "_perm_editpageproperties") = ""
    Session(sProjectName & "_perm_approvecomments") = ""
    Session(sProjectName & "_securitygroup") = ""
    Session(sProjectName & "_contentsmode") = ""
    Session(sProjectName & "_pagemode") = "live"
End Sub

''' <summary>
''' Returns the lock text, or "_need update_", or an empty body. Only in the last case are the
''' contents reported as active, and never for the SHOWADDPAGEFORM or DELETEPAGE properties.
''' </summary>
Public Sub ContentsLockStatus()
    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sProjectName As String = Request.Form("projectname")
    Dim sProperty = Request.Form("prop")


    Dim sStatus As String = IsContentsLocked(sProjectName, Session, Application)
    If sStatus <> "" Then
        body.InnerHtml = sStatus
        Exit Sub
    End If

    If ContentsNeedsUpdate(sProjectName, sProjectsPath) = True Then
        body.InnerHtml = "_need update_"
        Exit Sub
    End If

    If UCase(sProperty) <> "SHOWADDPAGEFORM" And UCase(sProperty) <> "DELETEPAGE" Then
        ReportActiveContents(sProjectName, Application, Session)
    End If

    body.InnerHtml = ""
End Sub

''' <summary>
''' Compares when this session last loaded the contents with when the application last marked the
''' master contents updated. A missing or non-date value on either side means an update is needed.
''' The connection is opened and closed but no query runs on it.
''' </summary>
Public Function ContentsNeedsUpdate(sProjectName As String, sProjectsPath As String) As Boolean

    Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"
    Dim bNeedsUpdate As Boolean = False


    Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
    cn.Open()

    If IsDate(Session(sProjectName & "_MyContentsLoaded")) = False Then
        bNeedsUpdate = True

    ElseIf IsDate(Application(sProjectName & "_MasterContentsUpdated")) = False Then
        bNeedsUpdate = True

    Else
        Dim sMyContentsLoaded As Date = CDate(Session(sProjectName & "_MyContentsLoaded"))
        Dim sMasterContentsUpdated As Date = CDate(Application(sProjectName & "_MasterContentsUpdated"))

        ' The dates are compared as text, so two times that differ only below the precision of
        ' that text count as equal.
        If CStr(sMyContentsLoaded) = CStr(sMasterContentsUpdated) Then
            'Same date, no update required
            bNeedsUpdate = False
        ElseIf sMyContentsLoaded < sMasterContentsUpdated Then
            bNeedsUpdate = True
        End If
    End If
    cn.Close()

    Return bNeedsUpdate
End Function

''' <summary>
''' Adds a column to an existing dataset table unless a column of that name already exists, compared
''' without regard to case. A missing table or empty project name leaves the database unchanged.
''' </summary>
Public Sub AddField()

    Dim bFound As Boolean = False

    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sProjectName As String = Request.Form("projectname")
    Dim sDatasetTable = Request.Form("datasettable")
    Dim sFieldType As String = Request.Form("fieldtype")
    Dim sFieldName As String = Request.Form("fieldname")

    If sProjectName = "" Then Exit Sub
    Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"

    Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
    cn.Open()

    If DataTableExists(cn, sDatasetTable) = False Then
        cn.Close()
        Exit Sub
    End If

    ' The reader is used only for its column names; no row is read. Doubling "]" keeps a name
    ' inside its brackets, so table "a]b" becomes [a]]b].
    Dim sSQL = "Select * from [" & Replace(sDatasetTable, "]", "]]") & "]"
    Dim cmd As New SqlCeCommand(sSQL, cn)
    Dim dr As SqlCeDataReader = cmd.ExecuteReader

    Dim x As Integer

    For x = 0 To dr.FieldCount - 1
        If UCase(sFieldName) = UCase(dr.GetName(x)) Then
            bFound = True
            Exit For
        End If
    Next

    dr.Close()
    cmd.Dispose()
    cmd = Nothing

    If bFound = False Then
        Dim dbtype As String
        ' Maps the editor's field type to a column type. For example, "date" and "datex" both give
        ' DATETIME, and any unrecognised type, like "list", gets nVARCHAR(255).
        If sFieldType = "memo" Then
            dbtype = "nTEXT"
        ElseIf sFieldType = "list" Then
            dbtype = "nVARCHAR(255)"
        ElseIf sFieldType = "checkbox" Then
            dbtype = "BIT"
        ElseIf sFieldType = "number" Then
            dbtype = "FLOAT"
        ElseIf sFieldType = "date" Or sFieldType = "datex" Then
            dbtype = "DATETIME"
        Else
            dbtype = "nVARCHAR(255)"
        End If

        sSQL = "ALTER TABLE [" & Replace(sDatasetTable, "]", "]]") & "] ADD [" & Replace(sFieldName, "]", "]]") & "] " & dbtype
        cmd = New SqlCeCommand(sSQL, cn)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        cmd = Nothing
    End If

    cn.Close()
End Sub

''' <summary>
''' Removes one column from a dataset table. List items stored for that dataset and field are
''' deleted first, and only when a _ListItems table exists.
''' </summary>
Public Sub DeleteField()

    Dim bFound As Boolean = False

    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sProjectName As String = Request.Form("projectname")
    Dim sDatasetTable = Request.Form("datasettable")
    Dim sFieldName As String = Request.Form("fieldname")

    If sProjectName = "" Then Exit Sub
    Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"

    Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
    cn.Open()

    If DataTableExists(cn, sDatasetTable) = False Then
        cn.Close()
        Exit Sub
    End If

    If DataTableExists(cn, "_ListItems") = True Then
        Dim sSQL As String = "delete from [_ListItems] where [dataset] = '" & Replace(sDatasetTable, "'", "''") & "' and [field] = '" & Replace(sFieldName, "'", "''") & "'"
        Dim cmd = New SqlCeCommand(sSQL, cn)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        cmd = Nothing
    End If

    Dim sqlDeleteCol As String = "ALTER TABLE [" & Replace(sDatasetTable, "]", "]]") & "] DROP COLUMN [" & Replace(sFieldName, "]", "]]") & "]"
    Dim cmddelete As New SqlCeCommand(sqlDeleteCol, cn)
    cmddelete.ExecuteNonQuery()
    cmddelete.Dispose()
    cmddelete = Nothing

    cn.Close()


End Sub

''' <summary>
''' Renames a column in four steps. It adds a new column, copies every value across, drops the old
''' column, then renames the field in _ListItems. The order matters, because the copy needs both
''' columns present at once.
''' </summary>
Public Sub RenameField()

    Dim bFound As Boolean = False

    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sProjectName As String = Request.Form("projectname")
    Dim sDatasetTable = Request.Form("datasettable")
    Dim sOldFieldName As String = Request.Form("oldfieldname")
    Dim sNewFieldName As String = Request.Form("newfieldname")

    If sProjectName = "" Then Exit Sub
    Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"

    Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
    cn.Open()


    Dim sSQL As String
    'Create the new field, of the old field's type
    Dim sType As String = "nvarchar(255)"
    Dim cmd = New SqlCeCommand("select * from [" & Replace(sDatasetTable, "]", "]]") & "]", cn)
    Dim dr As SqlCeDataReader = cmd.ExecuteReader
    For x = 0 To dr.FieldCount - 1
        ' The type is kept from the old column unless that column is NVARCHAR. For example, a
        ' datetime column yields a datetime column, while any nvarchar column becomes
        ' nvarchar(255) whatever its original length.
        If UCase(dr.GetName(x)) = UCase(sOldFieldName) And UCase(dr.GetDataTypeName(x)) <> "NVARCHAR" Then sType = dr.GetDataTypeName(x)
    Next
    dr.Close()
    sSQL = "alter Table [" & Replace(sDatasetTable, "]", "]]") & "] add [" & Replace(sNewFieldName, "]", "]]") & "] " & sType
    cmd = New SqlCeCommand(sSQL, cn)
    cmd.ExecuteNonQuery()

    'Copy the old data into the new field
    sSQL = "update [" & Replace(sDatasetTable, "]", "]]") & "] set [" & Replace(sNewFieldName, "]", "]]") & "] = [" & Replace(sOldFieldName, "]", "]]") & "]"
    cmd = New SqlCeCommand(sSQL, cn)
    cmd.ExecuteNonQuery()

    'Delete the old field
    sSQL = "alter Table [" & Replace(sDatasetTable, "]", "]]") & "] drop column [" & Replace(sOldFieldName, "]", "]]") & "]"
    cmd = New SqlCeCommand(sSQL, cn)
    cmd.ExecuteNonQuery()

    'Update the _ListItems table
    sSQL = "UPDATE [_ListItems] SET [field] = '" & Replace(sNewFieldName, "'", "''") & "' WHERE [field]='" & Replace(sOldFieldName, "'", "''") & "'"
    cmd = New SqlCeCommand(sSQL, cn)
    cmd.ExecuteNonQuery()
    cmd.Dispose()
    cmd = Nothing

    cn.Close()
End Sub

''' <summary>
''' Builds a dropdown of the project's user tables for the data source property. Tables whose names
''' start with "_" are skipped, and the current data source is preselected when found, compared
''' without regard to case.
''' </summary>
Public Sub GetDatasourceList()

    Dim bDetected As Boolean
    Dim sOutput As String

    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sProjectName As String = Request.Form("projectname")
    Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"
    Dim sCurrentDataSource As String = Request.Form("datasource")


    Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
    cn.Open()

    Dim sSQL = "select TABLE_NAME FROM INFORMATION_SCHEMA.TABLES"
    Dim cmd As New SqlCeCommand(sSQL, cn)
    Dim dr As SqlCeDataReader = cmd.ExecuteReader
    While dr.Read = True
        Dim sDatasetName As String = dr("table_name")
        If Left(sDatasetName, 1) = "_" Then
            'This is an internal system table. Do not show in the dropdown list
        Else
            If UCase(sDatasetName) = UCase(sCurrentDataSource) Then
                bDetected = True
                ' Table names are HTML-encoded before going into the option markup.
                sOutput += "<option selected=""selected"">" & HttpUtility.HtmlEncode(sDatasetName) & "</option>"
            Else
                sOutput += "<option>" & HttpUtility.HtmlEncode(sDatasetName) & "</option>"
            End If
        End If
    End While

    ' When the current data source matches no table, it is still appended as the selected option,
    ' even when empty, so the dropdown never loses the page's setting.
    If bDetected = False Then
        sOutput += "<option selected=""selected"">" & HttpUtility.HtmlEncode(sCurrentDataSource) & "</option>"
    End If

    cn.Close()

    sOutput = "<select id=""prop_lstDataSource"" style=""width:100%;border-width:0px;height:17px;font-size:8pt"" onchange=""SetProp_Detail_DataSource(this.value)"">" & sOutput & "</select>"

    body.InnerHtml = sOutput
End Sub

''' <summary>
''' Lists the columns of a dataset table, or of a posted SELECT query, as clickable links for
''' inserting fields. ID and the _created/_modified columns are held back and added at the end in a
''' fixed order. The users dataset also gets Password, Full Name and Security Group entries.
''' </summary>
Public Sub GetFieldList()

    Dim bHasCreatedBy As Boolean = False
    Dim bHasCreatedDate As Boolean = False
    Dim bHasID As Boolean = False
    Dim bHasModifiedBy As Boolean = False
    Dim bHasModifiedDate As Boolean = False
    Dim bDetectPassword As Boolean = False

    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sProjectName As String = Request.Form("projectname")
    Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"
    Dim sDatasetTable As String = Request.Form("datasource")
    ' The type value is JavaScript-encoded and then HTML-encoded before it is placed inside
    ' onclick attributes.
    Dim sType As String = HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(Request.Form("type")))

    Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
    cn.Open()

    Dim sSQL As String
    Dim sOutput As String

    ' A data source starting with "SELECT " is run as given. Such a query is refused when it
    ' contains a double quote.
    If UCase(Left(sDatasetTable, 7)) = "SELECT " Then
        sSQL = sDatasetTable
        Dim x As Integer = InStr(sSQL, Chr(34))
        If x <> 0 Then
            body.InnerHtml = "Error: The SQL Query cannot contain double quotes"
            cn.Close()
            Exit Sub
        End If
    Else

        ' The extra login fields are offered only when the table is the project's users dataset.
        If UCase(Session(sProjectName & "_prop_usersdataset")) = UCase(sDatasetTable) Then
            bDetectPassword = True
        End If

        If DataTableExists(cn, sDatasetTable) = False Then
            body.InnerHtml = "The page must be saved before fields can be added."
            cn.Close()
            Exit Sub
        End If

        sSQL = "select * from [" & Replace(sDatasetTable, "]", "]]") & "]"
    End If

    Dim cmd As New SqlCeCommand(sSQL, cn)
    ' On Error Resume Next stays active for the rest of the method. Any later failure, including
    ' the cleanup calls in the error branch, is skipped rather than raised.
    On Error Resume Next
    Dim dr As SqlCeDataReader = cmd.ExecuteReader
    If Err.Number <> 0 Then
        sOutput += "Error: " & Err.Description & "  (" & Err.Number & ")"
        dr.Close()
        cmd.Dispose()
        cmd = Nothing
        cn.Close()
        body.InnerHtml = "Error: " & Err.Description & " (" & Err.Number & ")"
        Exit Sub
    End If

    Dim fldDiv As String
    Dim fldName As String
    Dim fldType As String
    Dim extraAction As String
    Dim fldOnMouseAction As String
    Dim fldOnMouseOutAction As String
    Dim fldNewDiv As String

    For fld = 0 To dr.FieldCount - 1
        fldType = UCase(dr.GetDataTypeName(fld))
        fldName = dr.GetName(fld)

        ' Column names are compared upper-cased. An "Id" column is held back like "ID", and
        ' "_Created By" like "_created by".
        If UCase(fldName) = "ID" Then
            bHasID = True
        ElseIf UCase(fldName) = "_CREATED BY" Then
            bHasCreatedBy = True
        ElseIf UCase(fldName) = "_CREATED DATE" Then
            bHasCreatedDate = True
        ElseIf UCase(fldName) = "_MODIFIED BY" Then
            bHasModifiedBy = True
        ElseIf UCase(fldName) = "_MODIFIED DATE" Then
            bHasModifiedDate = True
        Else
            ' Spaces become non-breaking so a multi-word field name stays on one line in the list.
            fldDiv = Replace(fldName, " ", "&nbsp;", , , vbTextCompare)
            ' In detail mode each field gets rename and delete icons, hidden until the mouse is
            ' over its row. The icon ids carry the column index, so each row shows only its own
            ' icons.
            If UCase(sType) = "DETAIL" Then
                fldOnMouseAction = " onmouseover=""getElementById('imgRenameField" & fld & "').style.visibility='visible';getElementById('imgDeleteField" & fld & "').style.visibility='visible'"""
                fldOnMouseOutAction = " onmouseout=""getElementById('imgRenameField" & fld & "').style.visibility='hidden';getElementById('imgDeleteField" & fld & "').style.visibility='hidden'"""
                extraAction = "<img id=""imgRenameField" & fld & """ src=""../_engine/images/rename_icon.gif"" alt=""Rename this field"" style=""visibility:hidden;cursor:pointer"" onclick=""RenameField('" & sDatasetTable & "','" & fldName & "')""/>"
                extraAction += "<img id=""imgDeleteField" & fld & """ src=""../_engine/images/delete_icon.gif"" alt=""Delete this field"" style=""visibility:hidden;cursor:pointer"" onclick=""DeleteField('" & sDatasetTable & "','" & fldName & "')"" hspace=""3""/>"
                fldNewDiv = "<img src=""../_engine/images/dot.gif"" style=""width:26px;height:13px""/>"
            Else
                fldOnMouseAction = ""
                fldOnMouseOutAction = ""
                extraAction = ""
                fldNewDiv = ""
            End If
            sOutput += "<div" & fldOnMouseAction & fldOnMouseOutAction & ">"
            sOutput += extraAction
            sOutput += fldNewDiv
            sOutput += "<a class=""HiddenLink"" href=""#"" onclick=""InsertExistingField('" & fldName & "','" & fldType & "','" & sType & "')"">" & fldDiv & "</a>"
            sOutput += "</div>"
        End If

    Next

    ' fldNewDiv keeps the value from the last ordinary column. The system entries therefore get
    ' the spacer image in detail mode only when at least one ordinary column was listed; otherwise
    ' the prefix is empty.
    If bHasCreatedBy = True Then
        sOutput += "<div>" & fldNewDiv & "<a class=""HiddenLink"" href=""#"" onclick=""InsertExistingField('_created by','NVARCHAR','" & sType & "')"">_Created By</a>" & "</div>"
    End If
    If bHasCreatedDate = True Then
        sOutput += "<div>" & fldNewDiv & "<a class=""HiddenLink"" href=""#"" onclick=""InsertExistingField('_created date','DATETIME','" & sType & "')"">_Created Date</a>" & "</div>"
    End If

    If bHasModifiedBy = True Then
        sOutput += "<div>" & fldNewDiv & "<a class=""HiddenLink"" href=""#"" onclick=""InsertExistingField('_modified by','NVARCHAR','" & sType & "')"">_Modified By</a>" & "</div>"
    End If
    If bHasModifiedDate = True Then
        sOutput += "<div>" & fldNewDiv & "<a class=""HiddenLink"" href=""#"" onclick=""InsertExistingField('_modified date','DATETIME','" & sType & "')"">_Modified Date</a>" & "</div>"
    End If

    If bHasID = True Then
        ' The ID entry is always offered as BIGINT, whatever type the column actually has.
        sOutput += "<div>" & fldNewDiv & "<a class=""HiddenLink"" href=""#"" onclick=""InsertExistingField('id','BIGINT','" & sType & "')"">ID</a>" & "</div>"
    End If

    If bDetectPassword = True Then
        sOutput += "<div>" & fldNewDiv & "<a class=""HiddenLink"" href=""#"" onclick=""InsertExistingField('Password','NVARCHAR','" & sType & "')"">Password</a>" & "</div>"
        sOutput += "<div>" & fldNewDiv & "<a class=""HiddenLink"" href=""#"" onclick=""InsertExistingField('Full Name','NVARCHAR','" & sType & "')"">Full Name</a>" & "</div>"
        sOutput += "<div>" & fldNewDiv & "<a class=""HiddenLink"" href=""#"" onclick=""InsertExistingField('Security Group','NVARCHAR','" & sType & "')"">Security Group</a>" & "</div>"
    End If

    dr.Close()
    cmd.Dispose()
    cmd = Nothing
    cn.Close()

    body.InnerHtml = sOutput
End Sub
''' <summary>
''' Writes a pasted image, sent as base64 text, into the project's images folder under the posted
''' file name, replacing any existing file there.
''' </summary>
Public Sub SavePasteImage()

    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sProjectName As String = Request.Form("projectname")
    Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"
    Dim sStream As String = Request.Form("ImageStream")
    Dim sFilename As String = Request.Form("filename")
    ' Only a "data:image/png;base64," prefix is removed, without regard to case. Any other prefix
    ' is left in place, and FromBase64String then throws on its characters.
    sStream = Replace(sStream, "data:image/png;base64,", "", , , vbTextCompare)
    Dim bytes As Byte() = Convert.FromBase64String(sStream)
    Dim sFullPath As String = sProjectFolder & "images\" & sFilename
    ' The path check happens after decoding. A target outside the images folder, such as
    ' "..\data\x.png", ends the request without writing.
    If Not IsInsideFolder(sProjectFolder & "images\", sFullPath) Then Exit Sub
    If File.Exists(sFullPath) Then
        File.Delete(sFullPath)
    End If
    Dim strmwriter As New FileStream(sFullPath, FileMode.Create)
    strmwriter.Write(bytes, 0, bytes.Length)
    strmwriter.Close()

End Sub

''' <summary>
''' Returns whether a path resolves inside a base folder. GetFullPath resolves ".." segments first,
''' and a trailing separator is added to the base so that "C:\p\Demo" does not match "C:\p\Demo2\x".
''' The base folder itself without a trailing separator does not count as inside.
''' </summary>
Private Shared Function IsInsideFolder(ByVal sBaseFolder As String, ByVal sPath As String) As Boolean
    Dim sBase As String = Path.GetFullPath(sBaseFolder)
    If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
        sBase &= Path.DirectorySeparatorChar.ToString()
    End If
    Return Path.GetFullPath(sPath).StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
End Function

''' <summary>
''' Stores feedback on a page with the status 'hidden'. The posted username fills both the username
''' and full name columns. Nothing is stored or logged when the session is locked.
''' </summary>
Sub AddHelpfulComment()

    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sProjectName As String = Request.Form("projectname")
    Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"
    Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
    cn.Open()

    Dim sComment As String = Request.Form("comment")
    Dim sHelpful As String = Request.Form("helpful")
    Dim sPageID As String = Request.Form("pageid")

    Dim sSQL As String
    Dim cmd As SqlCeCommand

    Dim sUsername As String = Request.Form("username")

    If UCase(Session(sProjectName & "_locked")) = "TRUE" Then
        'Do nothing. This function is disabled because the person does not have the proper
        'permissions to save
    Else
        ' The comment is escaped once here, so the escaped text is both inserted and written into
        ' the activity log.
        sComment = Replace(sComment, "'", "''")
        sSQL = "INSERT INTO [_comments] ([helpful],[pageid],[comment],[created date],[status],[username],[fullname]) "
        sSQL += "SELECT '" & Replace(sHelpful, "'", "''") & "', '" & Replace(sPageID, "'", "''") & "', "
        ' Now() is turned into text using the web server's culture format, and the database must
        ' parse that text as a date.
        sSQL += "'" & sComment & "', '" & Now() & "', 'hidden', '" & Replace(sUsername, "'", "''") & "', '" & Replace(sUsername, "'", "''") & "'"
        cmd = New SqlCeCommand(sSQL, cn)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        RecordAction(sProjectName, cn, "", "Add Comment", "Added Comment '" & sComment & "'", Session, Request)
        cn.Close()
    End If

End Sub


''' <summary>
''' Stores a page comment with the project's default comment status. Links are added by MakeLinks
''' before the single quotes are doubled, so the doubling also covers any markup MakeLinks adds.
''' </summary>
Sub AddComment()

    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sProjectName As String = Request.Form("projectname")
    Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"
    Dim sComment As String = Request.Form("comment")
    sComment = MakeLinks(sComment)
    sComment = Replace(sComment, "'", "''")
    Dim sPageID As String = Request.Form("pageid")
    Dim sUsername As String = Session(sProjectName & "_username")
    Dim sFullname As String = Session(sProjectName & "_fullname")
    Dim sCommentStatus As String = Session(sProjectName & "_prop_DefaultCommentStatus")

    If UCase(sUsername) = "PUBLIC" Or sUsername = "" Then
        'This is a public user logged in. Get the network username instead.
        sUsername = System.Web.HttpContext.Current.User.Identity.Name.ToString
        Dim x As Integer = InStr(sUsername, "\")
        If x > 0 Then
            sUsername = Mid(sUsername, x + 1)
        End If
        sFullname = sUsername
    End If
    ' When the identity name is also empty, or is itself "public", the comment is stored as
    ' Anonymous.
    If sUsername = "" Or UCase(sUsername) = "PUBLIC" Then
        sUsername = "Anonymous"
        sFullname = "Anonymous"
    End If

    Dim sSQL As String
    Dim cmd As SqlCeCommand
    Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
    cn.Open()

    sSQL = "INSERT INTO [_comments] ([pageid],[comment],[created date],[status],[username],[fullname]) "
    sSQL += "SELECT '" & Replace(sPageID, "'", "''") & "', "
    sSQL += "'" & sComment & "', '" & Now() & "', '" & Replace(sCommentStatus, "'", "''") & "', '" & Replace(sUsername, "'", "''") & "', '" & Replace(sFullname, "'", "''") & "'"
    cmd = New SqlCeCommand(sSQL, cn)
    cmd.ExecuteNonQuery()
    cmd.Dispose()
    RecordAction(sProjectName, cn, "", "Add Comment", "Added Comment '" & sComment & "'", Session, Request)
    cn.Close()

End Sub

''' <summary>
''' Deletes one file under the project's data folder. The combined folder and file name must resolve
''' inside data\, and a missing file is silently ignored.
''' </summary>
Sub DeleteFile()

    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sProjectName As String = Request.Form("projectname")
    Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"
    Dim sFolderName As String = Request.Form("foldername")
    Dim sFilename As String = Request.Form("filename")

    If Not IsInsideFolder(sProjectFolder & "data\", sProjectFolder & "data\" & sFolderName & "\" & sFilename) Then Exit Sub
    Dim myFile As New FileInfo(sProjectFolder & "data\" & sFolderName & "\" & sFilename)
    If myFile.Exists Then
        myFile.Delete()
    End If
    myFile = Nothing

End Sub

''' <summary>
''' Renames a dataset table and moves the references to it. sp_rename changes the table, then the
''' _ListItems and _DatasetSecurity rows are updated. A missing source table or empty project name
''' stops before any change.
''' </summary>
Sub RenameTable()

    Dim bFound As Boolean = False

    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sProjectName As String = Request.Form("projectname")
    Dim sDatasetTable = Request.Form("datasettable")
    Dim sNewTableName = Request.Form("newtablename")

    If sProjectName = "" Then Exit Sub
    Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"

    Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
    cn.Open()

    If DataTableExists(cn, sDatasetTable) = False Then
        cn.Close()
        Exit Sub
    End If

    Dim sSQL As String
    sSQL = "EXEC sp_rename '" & Replace(sDatasetTable, "'", "''") & "', '" & Replace(sNewTableName, "'", "''") & "'"
    Dim cmd = New SqlCeCommand(sSQL, cn)
    cmd.ExecuteNonQuery()
    cmd.Dispose()
    cmd = Nothing

    sSQL = "UPDATE [_ListItems] SET [dataset] = '" & Replace(sNewTableName, "'", "''") & "' WHERE [dataset]='" & Replace(sDatasetTable, "'", "''") & "'"
    cmd = New SqlCeCommand(sSQL, cn)
    cmd.ExecuteNonQuery()
    cmd.Dispose()
    cmd = Nothing

    sSQL = "UPDATE [_DatasetSecurity] SET [dataset] = '" & Replace(sNewTableName, "'", "''") & "' WHERE [dataset]='" & Replace(sDatasetTable, "'", "''") & "'"
    cmd = New SqlCeCommand(sSQL, cn)
    cmd.ExecuteNonQuery()
    cmd.Dispose()
    cmd = Nothing

    cn.Close()

    ' The attachments folder moves only after the database changes, and only when it exists and
    ' both the old and new names resolve inside data\attachments\.
    If Directory.Exists(sProjectFolder & "data\attachments\" & sDatasetTable) = True And IsInsideFolder(sProjectFolder & "data\attachments\", sProjectFolder & "data\attachments\" & sDatasetTable) And IsInsideFolder(sProjectFolder & "data\attachments\", sProjectFolder & "data\attachments\" & sNewTableName) Then
        Directory.Move(sProjectFolder & "data\attachments\" & sDatasetTable, sProjectFolder & "data\attachments\" & sNewTableName)
    End If

End Sub

''' <summary>
''' Drops a dataset table, then removes its list items and security rows, then its attachment
''' folder. The table is not checked beforehand, so a missing table makes DROP TABLE throw before
''' the later steps run.
''' </summary>
Sub DeleteTable()

    Dim bFound As Boolean = False

    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sProjectName As String = Request.Form("projectname")
    Dim sDatasetTable = Request.Form("datasettable")

    If sProjectName = "" Then Exit Sub
    Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"

    Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
    cn.Open()

    Dim sSQL As String
    'Delete the table
    sSQL = "DROP TABLE [" & Replace(sDatasetTable, "]", "]]") & "]"
    Dim cmd = New SqlCeCommand(sSQL, cn)
    cmd.ExecuteNonQuery()
    cmd.Dispose()
    cmd = Nothing
    'Delete all records from the _ListItems table
    sSQL = "delete from [_ListItems] where [dataset] = '" & Replace(sDatasetTable, "'", "''") & "'"
    cmd = New SqlCeCommand(sSQL, cn)
    cmd.ExecuteNonQuery()
    cmd.Dispose()
    cmd = Nothing
    'Delete all records from the _DatasetSecurity table
    sSQL = "delete from [_DatasetSecurity] where [dataset] = '" & Replace(sDatasetTable, "'", "''") & "'"
    cmd = New SqlCeCommand(sSQL, cn)
    cmd.ExecuteNonQuery()
    cmd.Dispose()
    cmd = Nothing

    cn.Close()

    'Delete the attachment folder since it is no longer needed
    If Directory.Exists(sProjectFolder & "data\attachments\" & sDatasetTable) = True And IsInsideFolder(sProjectFolder & "data\attachments\", sProjectFolder & "data\attachments\" & sDatasetTable) Then
        Directory.Delete(sProjectFolder & "data\attachments\" & sDatasetTable, True)
    End If
End Sub

Sub ClearActivityLog()

    Dim sProjectName As String = Request.Form("projectname")
    Dim sProjectFolder As String
    Dim sProjectsPath As String = GetProjectsPath(Request)
    sProjectFolder = sProjectsPath & sProjectName & "\"

    Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
    cn.Open()

    ' Removes every row of the activity log. There is no filter, and no record of the clearing is
    ' written.
    Dim sSQL As String = "DELETE from [_ActivityLog]"
    Dim cmd = New SqlCeCommand(sSQL, cn)
    cmd.ExecuteNonQuery()
    cmd.Dispose()

    cn.Close()
End Sub

''' <summary>
''' Adds one rating to a page's running count and star total. A page id of the form "project:page"
''' rates a page in another project's database; for example, "Guide:42" opens Guide's database and
''' updates page 42.
''' </summary>
Sub RatePage()

    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sPageID As String = Request.Form("pageid")
    Dim sProjectName As String = Request.Form("projectname")
    Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"

    Dim cn As SqlCeConnection
    Dim x As Integer = InStr(sPageID, ":")
    If x > 0 Then
        Dim sProject = Mid(sPageID, 1, x - 1)
        sPageID = Mid(sPageID, x + 1)
        cn = New SqlCeConnection("Data Source = " & sProjectsPath & sProject & "\data\project.sdf")
        cn.Open()
    Else
        cn = New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
        cn.Open()
    End If

    ' Int truncates the posted star count, so "4.7" becomes 4. A non-numeric value throws before
    ' any update.
    Dim sRate As Integer = Int(Request.Form("stars"))
    Dim cRateCount As Single = 0
    Dim sRateScore As Single = 0
    Dim sSQL As String
    Dim cmd As SqlCeCommand
    Dim dr As SqlCeDataReader

    sSQL = "Select * from [_HelpPages] where id='" & Replace(sPageID, "'", "''") & "'"
    cmd = New SqlCeCommand(sSQL, cn)
    dr = cmd.ExecuteReader()
    If dr.Read() Then
        If IsNumeric(dr("RateCount")) Then
            cRateCount = dr("RateCount")
        End If
        If IsNumeric(dr("RateScore")) Then
            sRateScore = dr("RateScore")
        End If
    End If


    ' For example, a stored count of 3 with a score of 12 plus a 5-star rating becomes 4 and 17.
    ' Non-numeric stored values start from 0. When no row matched, the UPDATE below changes
    ' nothing.
    cRateCount = cRateCount + 1
    sRateScore = sRateScore + sRate

    sSQL = "UPDATE [_HelpPages] SET [RateCount] = " & cRateCount & ", [RateScore] = " & sRateScore & " WHERE [id]='" & Replace(sPageID, "'", "''") & "'"
    cmd = New SqlCeCommand(sSQL, cn)
    cmd.ExecuteNonQuery()

    dr.Close()
    cmd.Dispose()

    ' The log goes through cn, which is the other project's database when the page id carried a
    ' project prefix. The project name logged is still the posted one.
    RecordAction(sProjectName, cn, sPageID, "Rate Page", "Page '" & sPageID & "' rated " & sRate & " stars", Session, Request)

    cn.Close()
    cn.Dispose()
    cn = Nothing
End Sub
''' <summary>
''' Publishes a draft. The DraftHTML is copied into HTML and DraftHTML is emptied. The draft
''' statuses NewDraft and EditDraft are cleared, while any other status is kept. With an empty draft
''' nothing changes, but the publish is still logged.
''' </summary>
Sub PublishPage()

    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sProjectName As String = Request.Form("projectname")
    Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"
    Dim sPageID As String = Request.Form("pageid")

    Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
    cn.Open()

    Dim sSQL As String
    Dim sNewStatus As String
    Dim cmd As SqlCeCommand
    Dim dr As SqlCeDataReader

    sSQL = "Select * from [_HelpPages] where id='" & Replace(sPageID, "'", "''") & "'"
    cmd = New SqlCeCommand(sSQL, cn)
    dr = cmd.ExecuteReader()

    Dim sDraftHTML As String
    If dr.Read() Then
        sDraftHTML = dr("DraftHTML")
        sNewStatus = "" & dr("Status")
        ' The comparison is case-sensitive, so only the exact spellings written by SavePage are
        ' cleared.
        If sNewStatus = "NewDraft" Or sNewStatus = "EditDraft" Then
            sNewStatus = ""
        End If
    End If

    If sDraftHTML <> "" Then
        sDraftHTML = Replace(sDraftHTML, "'", "''")

        sSQL = "UPDATE [_HelpPages] SET [HTML] = '" & sDraftHTML & "', [DraftHTML] = '', [status] = '" & Replace(sNewStatus, "'", "''") & "' WHERE [id]='" & Replace(sPageID, "'", "''") & "'"
        cmd = New SqlCeCommand(sSQL, cn)
        cmd.ExecuteNonQuery()
    End If
    dr.Close()
    cmd.Dispose()

    RecordAction(sProjectName, cn, sPageID, "Publish Draft", "Published Draft Page: '" & sPageID & "'", Session, Request)

    cn.Close()
    cn.Dispose()
    cn = Nothing
End Sub
''' <summary>
''' Throws away a page's draft by emptying DraftHTML and the status. The live HTML is left as it
''' was, and a blank page id stops before connecting.
''' </summary>
Sub DeleteDraftPage()

    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sPageID As String = Request.Form("pageid")
    Dim sProjectName As String = Request.Form("projectname")
    Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"

    If Trim(sPageID) = "" Then Exit Sub

    Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
    cn.Open()

    Dim sSQL As String
    Dim cmd As SqlCeCommand

    sSQL = "UPDATE [_HelpPages] SET [DraftHTML] = '', [status] = '' WHERE [id]='" & Replace(sPageID, "'", "''") & "'"
    cmd = New SqlCeCommand(sSQL, cn)
    cmd.ExecuteNonQuery()
    cmd.Dispose()

    RecordAction(sProjectName, cn, sPageID, "Delete Draft", "Deleted Draft Page: '" & sPageID & "'", Session, Request)

    cn.Close()
    cn.Dispose()
    cn = Nothing
End Sub

''' <summary>
''' Returns the draft and live HTML of one page in a single body, wrapped in &lt;drafthtml&gt; and
''' &lt;livehtml&gt; markers, so the caller can split the two. A missing page gives both parts
''' empty.
''' </summary>
Sub CompareDraftPage()

    Dim sProjectsPath As String = GetProjectsPath(Request)
    Dim sProjectName As String = Request.Form("projectname")
    Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"
    Dim sPageID As String = Request.Form("pageid")

    Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
    cn.Open()

    Dim sSQL As String
    Dim cmd As SqlCeCommand
    Dim dr As SqlCeDataReader

    sSQL = "Select * from [_HelpPages] where id='" & Replace(sPageID, "'", "''") & "'"
    cmd = New SqlCeCommand(sSQL, cn)
    dr = cmd.ExecuteReader()

    Dim sLiveHTML As String
    Dim sDraftHTML As String
    If dr.Read() Then
        sLiveHTML = dr("html")
        sDraftHTML = dr("drafthtml")
    End If
    dr.Close()
    cmd.Dispose()
    cn.Close()

    body.InnerHtml = "<drafthtml>" & sDraftHTML & "</drafthtml><livehtml>" & sLiveHTML & "</livehtml>"
End Sub
''' <summary>
''' Records the page currently shown for a project in session, under per-project keys, without
''' touching the database.
''' </summary>
Sub SetServerPageID()
    Dim sPageID As String = Request.Form("pageid")
    Dim sPageURL As String = Request.Form("pageurl")
    Dim sProject As String = Request.Form("projectname")
    Session(sProject & "_CurrentPageID") = sPageID
    Session(sProject & "_CurrentPageURL") = sPageURL
End Sub


End Class
