Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Web
Imports System.Web.SessionState
Imports System.Net.Mail

''' <summary>
''' Holds no module-level state. Each routine receives the page HTML, the SQL Server Compact
''' connection and, where needed, the request, session or server objects as arguments, and hands
''' back rewritten HTML text or fills ByRef arguments.
''' </summary>
Module _Dataset

    ''' <summary>
    ''' Central dispatcher for a dataset page: it takes the page template HTML and returns the HTML
    ''' to send back. The action comes from the posted hidden field txtdatasetaction, falls back to
    ''' the datasetaction query value, and defaults to find. Missing tables, permissions and field
    ''' validation can then rewrite the action before the final If/ElseIf chain picks cancel, find,
    ''' edit/re_edit, add, save or delete. An action that matches no branch, or a save or delete the
    ''' permission flags refuse, returns the template with only the hidden fields, form wrapper and
    ''' live style classes added.
    ''' </summary>
    Public Function ProcessDataSet(ByVal sPageHTML As String, ByVal sProjectName As String, ByVal sProjectPath As String, ByVal sPageID As String, ByRef cn As SqlCeConnection, request As HttpRequest, response As HttpResponse, sUserName As String, sSecurityGroup As String, session As HttpSessionState, server As HttpServerUtility) As String

        Dim sFindQuery As String
        Dim sHTML As String
        Dim bCanRead As Boolean
        Dim bCanAdd As Boolean
        Dim bCanEdit As Boolean
        Dim bCanDelete As Boolean
        Dim bCanEditValueLists As Boolean
        Dim bDatasetDetailPresent As Boolean
        Dim bDatasetFindPresent As Boolean
        Dim sReturnUrl As String

        Dim sWarning As String
        Dim sDatasetAction As String
        Dim sDatasetID As String
        Dim sReturnRecordID As String
        Dim sDatasetTable As String
        Dim sUsersDataset As String
        Dim sNewRecordID As String
        Dim sEmailMessages As String
        Dim sRecordUserName As String

        sHTML = sPageHTML

        ' Name of the table that backs user accounts, kept in session per project. When it equals
        ' the dataset table (compared case-insensitively), extra account steps run in validation,
        ' edit display, save and delete.
        sUsersDataset = session(sProjectName & "_prop_usersdataset")

        'See if the find table is present
        If _Page.GetTagAttribute(sHTML, 1, "table", "tbldataset_find", "id") <> "" Then bDatasetFindPresent = True

        'See if the detail table is present
        If _Page.GetTagAttribute(sHTML, 1, "table", "tbldataset_detail", "id") <> "" Then bDatasetDetailPresent = True

        ' Posted values take priority over the query string. datasetid is only read from the query
        ' string when no action was posted, so a posted action with an empty txtdatasetid is
        ' treated as a new record even if the URL carries an id.
        sDatasetAction = request.Form("txtdatasetaction")
        sDatasetID = request.Form("txtdatasetid")

        If sDatasetAction = "" Then
            sDatasetAction = request.QueryString("datasetaction")
            sDatasetID = request.QueryString("datasetid")
        End If

        ' A request with no action anywhere shows the search view.
        If sDatasetAction = "" Then sDatasetAction = "find"

        'check for return record url
        sReturnRecordID = request.QueryString("returnrecordid")

        'Make sure that the dataset find is available
        If bDatasetFindPresent = False And UCase(sDatasetAction) = "FIND" Then
            ' Without a find table there is nothing to search, so the default find turns into a
            ' blank add form. An explicit edit, save or delete is left alone.
            sDatasetAction = "add"
        End If

        'get the dataset table
        sDatasetTable = _Page.GetTagAttribute(sHTML, 1, "table", "tbldataset_detail", "datasource")

        'Set the find query
        sFindQuery = _Page.GetTagAttribute(sHTML, 1, "table", "tbldataset_find", "sqlquery")

        ' A find table with no sqlquery attribute, or with the literal -DEFAULT- in any letter
        ' case, searches the whole detail table; e.g. datasource Contacts gives select * from
        ' [Contacts]. The same query also drives BuildDatasetSQL and the previous/next lookup.
        If UCase(sFindQuery) = "-DEFAULT-" Or sFindQuery = "" Then
            sFindQuery = "select * from [" & sDatasetTable & "]"
        End If

        ' ValidateDatasetDetail only reports problems for the users dataset. A non-empty warning
        ' replaces the whole detail table and the method returns at once, so no search, edit or
        ' save happens on that request.
        If bDatasetDetailPresent = True Then

            'Validate the dataset
            sWarning = ValidateDatasetDetail(sHTML, sDatasetTable, sUsersDataset)
            ' ValidateDatasetDetail returns Nothing when nothing is missing, and Visual Basic
            ' string comparison treats Nothing as equal to an empty string, so this test lets it
            ' pass.
            If sWarning <> "" Then
                sHTML = _Page.ReplaceTag(sHTML, "table", "tbldataset_detail", sWarning, False)
                Return sHTML
            End If
        Else
            ' Remove the add record image as there is no detail dataset
            sHTML = _Page.ReplaceTag(sHTML, "img", "imgAddDatasetRecord", "", True)
        End If

        ' All four flags start as True, and GetDatasetPermissions only overwrites them when a
        ' _DatasetSecurity row matches both the session security group and this dataset. A group
        ' with no row therefore gets full access.
        bCanAdd = True
        bCanEdit = True
        bCanDelete = True
        bCanRead = True
        'Get the permissions associated with this dataset and user
        GetDatasetPermissions(cn, sDatasetTable, session(sProjectName & "_securitygroup"), bCanAdd, bCanEdit, bCanDelete, bCanRead)

        'If the dataset cannot be searched, switch to adding a record
        If bCanRead = False And UCase(sDatasetAction) <> "SAVE" Then
            ' A group that may not find records is sent to the add form unless it is saving.
            ' Clearing bDatasetFindPresent here also makes a later save show the confirmation text
            ' instead of a result list.
            sDatasetAction = "add"
            bDatasetFindPresent = False
        End If

        'Get Edit value list permissions 
        bCanEditValueLists = session(sProjectName & "_perm_editvaluelists")


        ' Check for a return url and if one is available then add it to the return record url
        If request.QueryString("returnurl") <> "" Then
            ' Priority for the return target is an explicit returnurl, then a returnpageid, then
            ' the detail table's redirecturl attribute. The returnurl is JavaScript-string encoded
            ' because it is written into a window.location script below. With none of these,
            ' cancel, save and delete stay on this page and show search results.
            sReturnUrl = HttpUtility.JavaScriptStringEncode(request.QueryString("returnurl"))
        ElseIf request.QueryString("returnpageid") <> "" Then
            ' The return link keeps the entry page the request came through. For example, a
            ' request to .../page.aspx with returnpageid=12 gives page.aspx?pageid=12, and any
            ' other path gives default.aspx?pageid=12.
            If InStr(request.Url.LocalPath, "page.aspx", CompareMethod.Text) > 0 Then
                sReturnUrl = "page.aspx?pageid=" & request.QueryString("returnpageid")
            Else
                sReturnUrl = "default.aspx?pageid=" & request.QueryString("returnpageid")
            End If
            ' When a child record was opened from a parent record, the return link reopens the
            ' parent in edit mode. The nocache value is built from the current clock so the URL
            ' text changes over time.
            If sReturnRecordID <> "" Then sReturnUrl = sReturnUrl & "&datasetaction=edit&datasetid=" & sReturnRecordID & "&nocache=" & Format(Now, "yyyyMMddHHmmssss")
        ElseIf _Page.GetTagAttribute(sHTML, 1, "table", "tbldataset_detail", "redirecturl") <> "" Then
            ' The detail table's redirecturl attribute is the last fallback and is used as written
            ' in the template.
            sReturnUrl = _Page.GetTagAttribute(sHTML, 1, "table", "tbldataset_detail", "redirecturl")
        End If

        'Add dataset tags and events
        sHTML = AddDatasetTagsandEvents(sHTML, sDatasetID, bCanEdit, session(sProjectName & "_format"))

        'Validate field values
        If UCase(sDatasetAction) = "SAVE" Then ValidateFieldValues(sHTML, sDatasetAction, sDatasetID, request, cn, sUsersDataset, sDatasetTable)

        'Exit if the action is cancel and a return page has been defined
        If UCase(sDatasetAction) = "CANCEL" Then
            ' A cancel with a return target replaces the whole response with a redirect script.
            ' Without one, it falls back to the search view exactly like find.
            If sReturnUrl <> "" Then
                sHTML = "<script type=""text/javascript"">window.location = """ & sReturnUrl & """</script>"
                Return sHTML
            Else
                ' Cancel without a return target, and also the find branch below, render the
                ' result list through InsertSearchResults, which hides the detail table.
                sHTML = InsertSearchResults(sHTML, sPageID, sProjectName, sDatasetTable, sFindQuery, cn, request, session)
            End If
        ElseIf UCase(sDatasetAction) = "FIND" Then
            sHTML = InsertSearchResults(sHTML, sPageID, sProjectName, sDatasetTable, sFindQuery, cn, request, session)
        ElseIf UCase(sDatasetAction) = "EDIT" Or UCase(sDatasetAction) = "RE_EDIT" Then

            ' EditRecord fills the form from the stored row. RE_EDIT is set by ValidateFieldValues
            ' when saving an existing record failed validation; GetDetailValues then overwrites
            ' those values with what the user posted, so the unsaved input is shown again
            ' alongside the warnings.
            sHTML = EditRecord(sProjectName, sProjectPath, sPageID, sHTML, sDatasetTable, sDatasetID, sUserName, request, cn, bCanEdit, bCanEditValueLists)

            ' Stored values are filled first so that controls the user did not post still show the
            ' record's values before the posted ones are laid over them.
            If UCase(sDatasetAction) = "RE_EDIT" Then
                sHTML = GetDetailValues(sHTML, sDatasetTable, request, cn)
            End If

            'Insert the Link
            sHTML = InsertDatasetLink(sHTML, sPageID, sDatasetID, sProjectName, sReturnRecordID, session)

            'Get previous and next links
            sHTML = GetPrevNextLinks(sHTML, sDatasetID, sReturnRecordID, sFindQuery, request, cn)

            ' For the users dataset, the username now present in the filled form is used to look
            ' up _Users. DisplayUserDetails fills full name and security group from there and
            ' shows the username as fixed text.
            If UCase(sUsersDataset) = UCase(sDatasetTable) Then
                sRecordUserName = _Page.GetTagAttribute(sHTML, 1, "input", "username", "value")
                sHTML = DisplayUserDetails(sHTML, sRecordUserName, cn)
            End If

        ElseIf UCase(sDatasetAction) = "ADD" Then

            ' AddRecord builds the blank form. The hidden txtdatasetaction input is placed first
            ' in the form by AddDatasetTagsandEvents, so a first posted value of SAVE means the
            ' add was reached after a failed validation, and the posted values are put back into
            ' the form.
            sHTML = AddRecord(sHTML, sDatasetTable, cn, sWarning, request, bCanEditValueLists, sUserName, sSecurityGroup)

            If request.Form.Count > 0 Then
                If UCase(request.Form(0)) = "SAVE" Then
                    sHTML = GetDetailValues(sHTML, sDatasetTable, request, cn)
                End If
            End If

            'Insert the link
            sHTML = InsertDatasetLink(sHTML, sPageID, sDatasetID, sProjectName, sReturnRecordID, session)

        ElseIf UCase(sDatasetAction) = "SAVE" And ((sDatasetID = "" And bCanAdd = True) Or (sDatasetID <> "" And bCanEdit = True)) Then

            'save the record
            sNewRecordID = SaveRecord(sDatasetTable, sDatasetID, request, cn, sUserName)

            'Email prompts
            sEmailMessages = EmailOnSave(sHTML, sProjectName, sDatasetID, sDatasetAction, request, cn, response, sDatasetTable, session, server, sNewRecordID)

            ' After the dataset row is written, the matching _Users row is inserted or updated
            ' from the posted username, full name, password and security group. sDatasetID is
            ' still empty for a new record here, which is what selects the insert path in
            ' SaveUserRecord.
            If UCase(sUsersDataset) = UCase(sDatasetTable) Then
                SaveUserRecord(sDatasetID, request, cn)
            End If

            ' With a return target the page body is dropped. The response becomes the email script
            ' text, which is a prompt script, an error alert or nothing, followed by a redirect
            ' script.
            If sReturnUrl <> "" Then
                sHTML = ""
                sHTML = sHTML & sEmailMessages
                sHTML = sHTML & "<script type=""text/javascript"">window.location = """ & sReturnUrl & """</script>"
            Else

                ' When there is no find view to return to, or the group may not search, a
                ' translated confirmation text replaces the page. Otherwise the result list is
                ' shown with the email script appended.
                If bDatasetFindPresent = False Or bCanRead = False Then
                    sHTML = _Vars.GetTranslationValue(sProjectPath, "Record Added Successfully", "Record Added Successfully", Nothing)
                Else
                    sHTML = InsertSearchResults(sHTML, sPageID, sProjectName, sDatasetTable, sFindQuery, cn, request, session)
                End If

                'Insert email messages
                sHTML = sHTML & sEmailMessages

            End If

        ElseIf UCase(sDatasetAction) = "DELETE" And bCanDelete = True Then

            'Check for email prompting
            sEmailMessages = EmailOnSave(sHTML, sProjectName, sDatasetID, sDatasetAction, request, cn, response, sDatasetTable, session, server, "")

            'delete record
            DeleteRecord(sProjectPath, sDatasetTable, sUsersDataset, sDatasetID, cn)

            'Check for a return url
            If sReturnUrl <> "" Then
                ' EmailOnSave was called before DeleteRecord so that GetEmailValues could still
                ' read the row's stored values for the delete message. With a return target, the
                ' response is just that email script plus a redirect.
                sHTML = ""
                sHTML = sHTML & sEmailMessages
                sHTML = sHTML & "<script type=""text/javascript"">window.location = """ & sReturnUrl & """</script>"
            Else
                ' Without a return target, the remaining rows are listed and the email script is
                ' appended after the page.
                sHTML = InsertSearchResults(sHTML, sPageID, sProjectName, sDatasetTable, sFindQuery, cn, request, session)
                sHTML = sHTML & sEmailMessages
            End If
        End If

        ' Reached by every branch that does not return early, including a save or delete that the
        ' permission flags refuse and an action that matches no branch.
        Return sHTML

    End Function

    ''' <summary>
    ''' Replaces every [recordurl] placeholder, case-insensitively, with a link icon that opens this
    ''' record in edit mode, or a new add form when there is no id. It opens in the parent frame
    ''' when the session format is FRAMES, otherwise in the same window. For example, page 7 and
    ''' record R1 give default.aspx?pageid=7&amp;datasetaction=edit&amp;datasetid=R1. When the page
    ''' was opened from a parent record (non-empty returnrecordid), the placeholder is simply
    ''' removed.
    ''' </summary>
    Public Function InsertDatasetLink(ByVal sHTML As String, ByVal sPageID As String, ByVal sRecordID As String, ByVal sProjectName As String, ByVal sReturnRecordID As String, session As HttpSessionState) As String
        Dim sHrefString As String
        Dim sRecordLink As String
        If UCase(session(sProjectName & "_format")) = "FRAMES" Then
            sHrefString = "_parent"
        Else
            sHrefString = "_self"
        End If
        If sRecordID = "" Then
            sRecordLink = "default.aspx?pageid=" & sPageID & "&datasetaction=add"
        Else
            sRecordLink = "default.aspx?pageid=" & sPageID & "&datasetaction=edit&datasetid=" & sRecordID
        End If
        If sReturnRecordID = "" Then
            Return Replace(sHTML, "[recordurl]", "<img src=""../_engine/images/link.png"" align=""center"" style=""padding-right:3px;cursor:pointer"" onclick=""window.open('" & sRecordLink & "', '" & sHrefString & "');"" />", , , CompareMethod.Text)
        Else
            Return Replace(sHTML, "[recordurl]", "", , , CompareMethod.Text)
        End If
    End Function

    ''' <summary>
    ''' Renders a [file folder] placeholder as a table of the files in the project's
    ''' data\&lt;folder&gt;\ directory. The row with id trFileFolder in the engine template
    ''' system_FileFolder.htm is the pattern copied for each file. Delete icons and an upload iframe
    ''' appear according to GetFileFolderPermissions. The feature only runs for the Enterprise
    ''' edition reported by _Vars.AppEdition.
    ''' </summary>
    Public Function ProcessFileFolder(ByVal sPageHTML As String, ByVal sPageID As String, ByVal sProjectName As String, ByVal sProjectPath As String, ByVal sFolderName As String, ByRef cn As SqlCeConnection, request As HttpRequest, response As HttpResponse, ByVal sUserName As String, session As HttpSessionState, server As HttpServerUtility) As String

        Dim sHTML As String
        Dim sTemp As String
        Dim sFiles() As String
        Dim i As Integer
        Dim sRootPath As String
        Dim sEnginePath As String
        Dim sFileDate As String
        Dim sDate As String
        Dim sDelete As String
        Dim sFileSize As Long
        Dim stream_reader As StreamReader
        Dim sRowFileFolder As String
        Dim sFileFolderItem As String
        Dim sFileFolder As String
        Dim sBackgroundColor As String
        Dim sExtension As String
        Dim sIcon As String
        Dim sFile As String
        Dim sFileName As String
        Dim sFileLink As String
        Dim sSimpleDate As String
        Dim bCanAdd As Boolean
        Dim bCanDelete As Boolean

        ' The project path must end with the project name followed by one separator. For example,
        ' C:\site\demo\ (13 characters) with name demo (4) keeps Left 13-4-1=8 characters,
        ' C:\site\, so the engine folder becomes C:\site\_engine\.
        sRootPath = Left(sProjectPath, Len(sProjectPath) - Len(sProjectName) - 1)
        sEnginePath = sRootPath & "_engine\"

        sHTML = sPageHTML

        ' Any edition other than ENTERPRISE EDITION, compared case-insensitively, gets a notice in
        ' place of the placeholder before any file or database access.
        If UCase(_Vars.AppEdition(sProjectName, session)) <> "ENTERPRISE EDITION" Then
            Return Replace(sHTML, "[file folder]", "The 'File Folder' feature is not enabled. This feature requires the Enterprise edition.", , , CompareMethod.Text)
        End If

        'Open the file folder template
        stream_reader = New StreamReader(sEnginePath & "system_FileFolder.htm")
        sTemp = stream_reader.ReadToEnd
        stream_reader.Close()

        'get the row
        sRowFileFolder = _Page.GetOuterHTML(sTemp, "tr", "trFileFolder")

        'get file folder permissions
        GetFileFolderPermissions(cn, sProjectPath, sFolderName, session(sProjectName & "_securitygroup"), bCanAdd, bCanDelete)

        ' A missing folder is not an error. The row template is then replaced by nothing, leaving
        ' only the header and the upload control if allowed.
        If Directory.Exists(sProjectPath & "data\" & sFolderName & "\") Then

            'Generate a list of the files
            sFiles = Directory.GetFiles(sProjectPath & "data\" & sFolderName & "\")
            ' Array.Sort on the full paths orders the files by name, because every path shares the
            ' same folder prefix.
            Array.Sort(sFiles)

            ' Create FileInfo list
            For i = 0 To UBound(sFiles)

                Dim fiFile As New IO.FileInfo(sFiles(i))
                sFile = fiFile.Name
                ' A Thumbs.db file in any letter case is left out of the list.
                If UCase(sFile) <> "THUMBS.DB" Then
                    sExtension = UCase(fiFile.Extension)
                    ' The extension is upper-cased without its leading dot; for example,
                    ' report.Pdf gives PDF. It selects the icon file below.
                    If sExtension <> "" Then sExtension = Right(sExtension, Len(sExtension) - 1)
                    sFileLink = "data/" & sFolderName & "/" & sFile
                    ' The relative path is URL-encoded as a single query value and handed to
                    ' page.aspx as the file parameter.
                    sFileLink = server.UrlEncode(sFileLink)

                    sFileName = "<a title=""" & sFile & """ href=""page.aspx?pageid=" & sPageID & "&file=" & sFileLink & """>" & sFile & "</a>"
                    sFileFolderItem = sRowFileFolder
                    sFileFolderItem = Replace(sFileFolderItem, "[file name]", sFileName, , , CompareMethod.Text)
                    ' Created and modified times use the current culture's short date and short
                    ' time patterns joined by one space.
                    sFileDate = fiFile.CreationTime.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern) & " " & fiFile.CreationTime.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
                    sFileFolderItem = Replace(sFileFolderItem, "[file created]", sFileDate, , , CompareMethod.Text)
                    sDate = fiFile.LastWriteTime.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern) & " " & fiFile.LastWriteTime.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
                    sFileFolderItem = Replace(sFileFolderItem, "[file modified]", sDate, , , CompareMethod.Text)
                    ' GetSimpleDate's short form is displayed, and the full modified time is kept
                    ' in the span's title as hover text.
                    sSimpleDate = _Vars.GetSimpleDate(fiFile.LastWriteTime)
                    sFileFolderItem = Replace(sFileFolderItem, "[simple file date]", "<span title=""" & sDate & """>" & sSimpleDate & "</span>", , , CompareMethod.Text)
                    sFileSize = fiFile.Length
                    ' Dividing by 1000 gives a Double that is rounded when stored back into the
                    ' Long, using banker's rounding. For example, 1500 bytes shows 2 KB, 2500
                    ' bytes shows 2 KB and 400 bytes shows 0 KB.
                    sFileSize = sFileSize / 1000
                    ' The n0 format adds the current culture's group separators with no decimals;
                    ' for example, 1234567 becomes 1,234,567 KB under en-US.
                    sFileFolderItem = Replace(sFileFolderItem, "[file size]", String.Format("{0:n0}", sFileSize) & " KB", , , CompareMethod.Text)

                    ' The delete icon calls the client-side DeleteFile with the project, folder
                    ' and file name, and an empty record id since folder files belong to no
                    ' record.
                    If bCanDelete = True Then
                        sDelete = "<img "
                        sDelete = sDelete & " src=""../_engine/images/delete_faded.gif"""
                        sDelete = sDelete & " onclick=""DeleteFile('" & sProjectName & "','" & sFolderName & "','" & sFile & "','')"""
                        sDelete = sDelete & " style='cursor:pointer'"
                        sDelete = sDelete & ">"
                    Else
                        sDelete = ""
                    End If

                    sFileFolderItem = Replace(sFileFolderItem, "[delete]", sDelete, , , CompareMethod.Text)

                    ' Get icon
                    sIcon = ""
                    ' The icon is looked up as images\filetypes\<EXT>.png in the engine folder,
                    ' and a missing one falls back to unknown.png. A file without an extension
                    ' looks for a file named just .png.
                    If _Misc.FileExists(sEnginePath & "images\filetypes\" & sExtension & ".png") = True Then
                        sIcon = "../_engine/images/filetypes\" & sExtension & ".png"
                    Else
                        sIcon = "../_engine/images/filetypes/unknown.png"
                    End If

                    ' Add file icon
                    sFileFolderItem = Replace(sFileFolderItem, "[file icon]", "<img src=""" & sIcon & """>", , , CompareMethod.Text)

                    ' Add background color
                    If sBackgroundColor = "FileFolder_EvenRow" Then
                        sBackgroundColor = "FileFolder_OddRow"
                    Else
                        sBackgroundColor = "FileFolder_EvenRow"
                    End If

                    ' The class is set on the td with id tdFileFolder inside this copy of the row,
                    ' not on the page.
                    sFileFolderItem = _Page.SetTagAttribute(sFileFolderItem, "td", "tdFileFolder", "class", sBackgroundColor)

                    ' Append item to rows
                    sFileFolder = sFileFolder & sFileFolderItem

                End If

            Next
        End If

        'Add the attachment control
        If bCanAdd = True Then
            ' The upload iframe passes the project path and folder name to uploadfile.aspx, so
            ' uploads land in the same data\<folder> directory listed above.
            Dim sIframe As String
            sIframe = "<iframe border=0 frameborder=0 style='width:100%;height:45px;padding:10px' src=""../_engine/uploadfile.aspx?path=" & sProjectPath & "&folder=" & sFolderName & """></iframe>"
            sTemp = Replace(sTemp, "[file upload]", sIframe, , , CompareMethod.Text)
        Else
            sTemp = Replace(sTemp, "[file upload]", "", , , CompareMethod.Text)
        End If

        ' The template row text is replaced by all rendered rows in one step. This needs
        ' sRowFileFolder to appear verbatim in sTemp, which holds because it was cut from that
        ' same text.
        sTemp = Replace(sTemp, sRowFileFolder, sFileFolder)
        ' The finished template replaces the [file folder] placeholder, matched
        ' case-insensitively.
        sHTML = Replace(sHTML, "[file folder]", sTemp, , , CompareMethod.Text)

        Return sHTML

    End Function

    ''' <summary>
    ''' Fills the add and delete flags for one folder and security group. Both default to True and
    ''' are only overwritten when the _FileFolderPermissions table exists and a row matches both
    ''' group and folder. A missing table or a missing row means full access.
    ''' </summary>
    Public Sub GetFileFolderPermissions(ByRef cn As SqlCeConnection, ByVal sProjectPath As String, ByVal sFolderName As String, ByVal sSecurityGroup As String, ByRef bCanAdd As Boolean, ByRef bCanDelete As Boolean)

        Dim cmdPageProperties As SqlCeCommand
        Dim MyReader As SqlCeDataReader
        Dim sSQL As String

        bCanAdd = True
        bCanDelete = True

        If _Misc.DataTableExists(cn, "_FileFolderPermissions") = True Then

            sSQL = "Select * from [_FileFolderPermissions] where [security group]=@securitygroup and filefolder=@folder"
            cmdPageProperties = New SqlCeCommand(sSQL, cn)
            cmdPageProperties.Parameters.AddWithValue("@securitygroup", "" & sSecurityGroup)
            cmdPageProperties.Parameters.AddWithValue("@folder", "" & sFolderName)
            MyReader = cmdPageProperties.ExecuteReader()

            ' Only the first matching row is read. Its Add and delete columns are converted to
            ' Boolean through late binding.
            If MyReader.Read = True Then
                bCanAdd = MyReader("Add")
                bCanDelete = MyReader("delete")
            End If

            MyReader.Close()
            cmdPageProperties.Dispose()

        End If

    End Sub

    ''' <summary>
    ''' Builds the notification for an add, edit or delete from hidden configuration tables in the
    ''' page. tblOnAddEmail, tblOnEditEmail and tblOnDeleteEmail hold cells for prompt, from, to,
    ''' subject and body. Field placeholders are filled by GetEmailValues. If a prompt text remains,
    ''' it returns a script that opens EmailPrompt.aspx in a RadWindow with the values in its query
    ''' string; otherwise it sends directly through SendEmail and returns an alert script only when
    ''' sending fails.
    ''' </summary>
    Public Function EmailOnSave(ByVal sHTML As String, ByVal sProjectName As String, ByVal sRecordID As String, ByVal sAction As String, request As HttpRequest, ByRef cn As SqlCeConnection, response As HttpResponse, sDatasetTable As String, session As HttpSessionState, server As HttpServerUtility, sNewRecordID As String) As String

        Dim doc As HtmlAgilityPack.HtmlDocument
        Dim sEmailPrompt As String
        Dim sEmailFrom As String
        Dim sEmailTo As String
        Dim sEmailSubject As String
        Dim sEmailBody As String
        Dim sScript As String

        sEmailTo = Nothing
        sEmailFrom = Nothing
        sEmailSubject = Nothing
        sEmailBody = Nothing
        sEmailPrompt = Nothing

        'Exit if no Onadd, onedit, onsave, etc tables are defined
        If _Page.GetTagAttribute(sHTML, 1, "table", "tblOnAddEmail", "id") = "" And _Page.GetTagAttribute(sHTML, 1, "table", "tblOnEditEmail", "id") = "" And _Page.GetTagAttribute(sHTML, 1, "table", "tblOnDeleteEmail", "id") = "" Then
            Exit Function
        End If

        'Load the HTML as a document
        doc = New HtmlAgilityPack.HtmlDocument()
        doc.LoadHtml(sHTML)

        ' Get the prompt and email values
        If UCase(sAction) = "SAVE" And sRecordID = "" Then

            If _Page.GetTagAttribute(sHTML, 1, "table", "tblOnAddEmail", "id") <> "" Then

                ' Each cell's inner HTML is taken as it stands. Cells edited in a rich editor can
                ' therefore carry markup such as mailto links, &nbsp; and line breaks, which the
                ' steps below strip.
                sEmailPrompt = doc.GetElementbyId("tdOnAddEmail_prompt").InnerHtml
                sEmailFrom = doc.GetElementbyId("tdOnAddEmail_from").InnerHtml
                sEmailTo = doc.GetElementbyId("tdOnAddEmail_to").InnerHtml
                sEmailSubject = doc.GetElementbyId("tdOnAddEmail_subject").InnerHtml
                sEmailBody = doc.GetElementbyId("tdOnAddEmail_body").InnerHtml

            End If

        ElseIf UCase(sAction) = "SAVE" And sRecordID <> "" Then

            If _Page.GetTagAttribute(sHTML, 1, "table", "tblOnEditEmail", "id") <> "" Then

                sEmailPrompt = doc.GetElementbyId("tdOnEditEmail_prompt").InnerHtml
                sEmailFrom = doc.GetElementbyId("tdOnEditEmail_from").InnerHtml
                sEmailTo = doc.GetElementbyId("tdOnEditEmail_to").InnerHtml
                sEmailSubject = doc.GetElementbyId("tdOnEditEmail_subject").InnerHtml
                sEmailBody = doc.GetElementbyId("tdOnEditEmail_body").InnerHtml

            End If

        ElseIf UCase(sAction) = "DELETE" Then

            If _Page.GetTagAttribute(sHTML, 1, "table", "tblOnDeleteEmail", "id") <> "" Then

                sEmailPrompt = doc.GetElementbyId("tdOnDeleteEmail_prompt").InnerHtml
                sEmailFrom = doc.GetElementbyId("tdOnDeleteEmail_from").InnerHtml
                sEmailTo = doc.GetElementbyId("tdOnDeleteEmail_to").InnerHtml
                sEmailSubject = doc.GetElementbyId("tdOnDeleteEmail_subject").InnerHtml
                sEmailBody = doc.GetElementbyId("tdOnDeleteEmail_body").InnerHtml

            End If

        End If

        ' Strip out hyperlinks from the email
        If UCase(Left(sEmailFrom, 16)) = "<A HREF=""MAILTO:" Then
            sEmailFrom = Mid(sEmailFrom, InStr(sEmailFrom, """>") + 2)
            sEmailFrom = Replace(sEmailFrom, "</a>", "", , , CompareMethod.Text)
        End If
        If UCase(Left(sEmailTo, 16)) = "<A HREF=""MAILTO:" Then
            sEmailTo = Mid(sEmailTo, InStr(sEmailTo, """>") + 2)
            sEmailTo = Replace(sEmailTo, "</a>", "", , , CompareMethod.Text)
        End If

        'Replace field tags
        If sNewRecordID <> "" Then
            GetEmailValues(sEmailPrompt, sEmailFrom, sEmailTo, sEmailSubject, sEmailBody, cn, sDatasetTable, sNewRecordID, request)
        Else
            GetEmailValues(sEmailPrompt, sEmailFrom, sEmailTo, sEmailSubject, sEmailBody, cn, sDatasetTable, sRecordID, request)
        End If

        'Display a test message if under development and no password has been specified
        If sEmailPrompt = "" And UCase(session(sProjectName & "_AdminHasPassword")) = "FALSE" Then sEmailPrompt = "ShowTestMessage"

        ' Clean email values
        sEmailBody = Replace(sEmailBody, vbCrLf, "<br>") 'replace cr/lf with  <br> tag
        ' Order matters here. CR/LF pairs in the body were already turned into <br> above, so
        ' removing tabs and lone line feeds keeps the body's line breaks; in the other values,
        ' line breaks simply disappear.
        sEmailPrompt = Replace(sEmailPrompt, vbTab, "")
        sEmailFrom = Replace(sEmailFrom, vbTab, "")
        sEmailTo = Replace(sEmailTo, vbTab, "")
        sEmailSubject = Replace(sEmailSubject, vbTab, "")
        sEmailBody = Replace(sEmailBody, vbTab, "")
        sEmailPrompt = Replace(sEmailPrompt, vbLf, "")
        sEmailFrom = Replace(sEmailFrom, vbLf, "")
        sEmailTo = Replace(sEmailTo, vbLf, "")
        sEmailSubject = Replace(sEmailSubject, vbLf, "")
        sEmailBody = Replace(sEmailBody, vbLf, "")
        ' Subject, body and prompt are concatenated unencoded into the EmailPrompt.aspx query
        ' string below, where & and ? would break the URL, so they become %26 and %3F. In the
        ' subject, &nbsp; and &amp; are converted before the bare &; for example, Q&amp;A? becomes
        ' Q%26A%3F.
        sEmailSubject = Replace(sEmailSubject, "&nbsp;", "%20")
        sEmailSubject = Replace(sEmailSubject, "&amp;", "%26")
        sEmailSubject = Replace(sEmailSubject, "&", "%26")
        sEmailSubject = Replace(sEmailSubject, "?", "%3F")
        sEmailBody = Replace(sEmailBody, "&amp;", "%26")
        sEmailBody = Replace(sEmailBody, "&", "%26")
        sEmailBody = Replace(sEmailBody, "?", "%3F")
        sEmailBody = Replace(sEmailBody, "&nbsp;", "%20")
        sEmailPrompt = Replace(sEmailPrompt, "&amp;", "%26")
        sEmailPrompt = Replace(sEmailPrompt, "&", "%26")
        sEmailPrompt = Replace(sEmailPrompt, "?", "%3F")
        sEmailPrompt = Replace(sEmailPrompt, " ", "%20")
        sEmailPrompt = Replace(sEmailPrompt, "&nbsp;", "%20")
        ' From and To lose &nbsp; completely and are trimmed, but are not percent-encoded.
        sEmailFrom = Trim(Replace(sEmailFrom, "&nbsp;", "", , , CompareMethod.Text))
        sEmailTo = Trim(Replace(sEmailTo, "&nbsp;", "", , , CompareMethod.Text))

        ' Without a To address nothing is sent or prompted, and sScript stays Nothing.
        If sEmailTo <> "" Then
            If sEmailPrompt <> "" Then ' Prompt before sending email

                Dim sURL As String
                ' The prompt page is told to return to the caller's returnurl, or to the current
                ' full URL when none was given. That URL is URL-encoded as one parameter.
                sURL = request.QueryString("returnurl")
                If sURL = "" Then sURL = request.Url.AbsoluteUri()

                Dim sPrompt As String
                sPrompt = "../_engine/EmailPrompt.aspx?projectname=" & sProjectName & "&prompt=" & sEmailPrompt & "&to=" & sEmailTo & "&from=" & sEmailFrom & "&subject=" & sEmailSubject & "&body=" & sEmailBody & "&returnurl=" & server.UrlEncode(sURL)

                sScript = "<script type=""text/javascript"">" & vbCrLf
                ' In frames, the RadWindow is opened on the parent frame at once. Otherwise
                ' radopen runs after 1000 ms from a setTimeout code string. The URL is
                ' JavaScript-encoded twice because it sits inside a single-quoted literal inside a
                ' double-quoted literal: one layer of escapes is consumed when the page script is
                ' parsed, the other when setTimeout evaluates the string.
                If UCase(session(sProjectName & "_format")) = "FRAMES" Then
                    sScript = sScript & "parent.radopen(""" & HttpUtility.JavaScriptStringEncode(sPrompt) & """, ""RadWindow1"");"
                Else
                    sScript = sScript & "setTimeout(""radopen('" & HttpUtility.JavaScriptStringEncode(HttpUtility.JavaScriptStringEncode(sPrompt)) & "', 'RadWindow1')"", 1000);"
                End If
                sScript = sScript & "</script>" & vbCrLf

            Else ' Send email

                'Send email
                Dim sSendError As String
                ' SMTP server, credentials, SSL flag and port come from per-project session
                ' values. SendEmail returns Nothing on success, so only a failure produces an
                ' alert script.
                sSendError = SendEmail(sEmailTo, sEmailFrom, sEmailSubject, sEmailBody, session(sProjectName & "_prop_SMTPServer"), session(sProjectName & "_prop_SMTPUserName"), session(sProjectName & "_prop_SMTPPassword"), session(sProjectName & "_prop_SMTPEnableSSL"), session(sProjectName & "_prop_SMTPPort"))
                If sSendError <> "" Then sScript = "<script type=""text/javascript"">alert(""" & HttpUtility.JavaScriptStringEncode(sSendError) & """);</script>" & vbCrLf

            End If
        End If

        Return sScript

    End Function

    ''' <summary>
    ''' Sends one HTML message through SmtpClient. It returns Nothing when To is blank or the send
    ''' succeeds, and an error text when the send raises. A blank From is replaced by the To
    ''' address. SmtpClient settings are applied only when their session values are present.
    ''' </summary>
    Public Function SendEmail(ByVal sTo As String, ByVal sFrom As String, ByVal sSubject As String, ByVal sBody As String, ByVal SMTPServer As String, ByVal SMTPUserName As String, ByVal SMTPPassword As String, ByVal SMTPEnableSSL As String, ByVal SMTPPort As String) As String

        Dim sError As String
        Dim MyMail As New MailMessage

        ' If no TO address then disable the EMAIL

        If Trim(sTo) = "" Then
            Exit Function
        End If

        'Get the FROM address
        If Trim(sFrom) = "" Then
            sFrom = sTo
        End If

        sFrom = Trim(sFrom)
        sTo = Trim(sTo)

        'Add email details
        MyMail.To.Add(sTo)
        ' To.Add accepts a comma-separated list, so To may name several recipients. These address
        ' lines run before On Error is set, so an address that cannot be parsed raises to the
        ' caller rather than returning a message.
        MyMail.From = New MailAddress(sFrom)
        MyMail.Subject = sSubject
        MyMail.IsBodyHtml = True
        MyMail.Body = sBody

        ' Set SMTP details
        Dim smtp As SmtpClient = New SmtpClient(SMTPServer)
        ' Credentials are set only when both user name and password are non-empty; otherwise
        ' SmtpClient keeps its defaults.
        If SMTPUserName <> "" And SMTPPassword <> "" Then
            smtp.Credentials = New System.Net.NetworkCredential(SMTPUserName, SMTPPassword)
        End If
        ' SSL is enabled only for the text TRUE in any letter case; other values leave
        ' SmtpClient's default.
        If UCase(SMTPEnableSSL) = "TRUE" Then
            smtp.EnableSsl = True
        End If
        If SMTPPort <> "" Then
            ' An empty port setting leaves SmtpClient's default port. Other text is converted
            ' implicitly to the Integer property.
            smtp.Port = SMTPPort
        End If

        ' Send email
        On Error GoTo errHandler
        ' Only the send is covered by the error handler. Exit Function then returns Nothing, which
        ' callers read as success.
        smtp.Send(MyMail)
        Exit Function

errHandler:

        'Check for an SMTP error
        If Err.Number = 5 Then
            ' Err.Number 5 is the number Visual Basic assigns to most .NET exceptions without a
            ' specific mapping. Those get the exception message, its inner message if any, and a
            ' hint about the SMTP properties; any other number gets its description and number.
            sError = "Error: " & Err.GetException.Message.ToString
            If Not IsNothing(Err.GetException.InnerException) Then
                sError = sError & " " & Err.GetException.InnerException.Message
            End If
            Return sError & ". This error usually indicates that the SMTP server is not defined in properties, or the username and password is not correct. To specify the SMTP server, click 'Tools' and then 'Properties'."
        Else
            Return "Error: " & Err.Description & " (" & Err.Number & ")."
        End If

    End Function

    ''' <summary>
    ''' Fills [field:Name] placeholders, matched case-insensitively, in the five email parts passed
    ''' by reference. The first pass uses posted form values. The second pass, for an existing
    ''' record, uses stored columns the form left empty. It also builds the [field:All Fields] text
    ''' as one "Name = value&lt;br&gt;" line per field.
    ''' </summary>
    Public Sub GetEmailValues(ByRef sEmailprompt As String, ByRef sEmailFrom As String, ByRef sEmailTo As String, ByRef sEmailSubject As String, ByRef sEmailBody As String, ByRef cn As SqlCeConnection, ByVal sDatasetTable As String, ByVal sRecordID As String, request As HttpRequest)

        Dim cmdCommand As SqlCeCommand
        Dim MyReader As SqlCeDataReader
        Dim sFieldName As String
        Dim sFieldValue As String
        Dim sSQL As String
        Dim i As Integer
        Dim sAllFields As String

        For i = 0 To request.Form.Count - 1
            sFieldName = request.Form.AllKeys(i)
            sFieldValue = request.Form(i)

            ' Empty posted values are skipped here so that the stored value can fill the same
            ' placeholder in the second pass.
            If sFieldValue <> "" Then
                sEmailprompt = Replace(sEmailprompt, "[field:" & sFieldName & "]", sFieldValue, , , CompareMethod.Text)
                sEmailFrom = Replace(sEmailFrom, "[field:" & sFieldName & "]", sFieldValue, , , CompareMethod.Text)
                sEmailTo = Replace(sEmailTo, "[field:" & sFieldName & "]", sFieldValue, , , CompareMethod.Text)
                sEmailSubject = Replace(sEmailSubject, "[field:" & sFieldName & "]", sFieldValue, , , CompareMethod.Text)
                sEmailBody = Replace(sEmailBody, "[field:" & sFieldName & "]", sFieldValue, , , CompareMethod.Text)
            End If

            ' Add to all fields
            If Left(sFieldName, 1) <> "_" And UCase(sFieldName) <> "ID" And UCase(sFieldName) <> "TXTDATASETACTION" And UCase(sFieldName) <> "TXTDATASETID" And UCase(Left(sFieldName, 5)) <> "FIND_" Then
                sAllFields = sAllFields & sFieldName & " = " & sFieldValue & "<br>"
            End If

        Next

        ' With a record id, the stored row is read to fill placeholders the form did not supply.
        ' For a delete this works because ProcessDataSet calls EmailOnSave before DeleteRecord.
        If sRecordID <> "" Then

            'Insert the current values of all other fields
            sSQL = "Select * from [" & sDatasetTable & "] where [ID] = @id"
            cmdCommand = New SqlCeCommand(sSQL, cn)
            cmdCommand.Parameters.AddWithValue("@id", sRecordID)
            MyReader = cmdCommand.ExecuteReader()
            If MyReader.Read = True Then

                For i = 0 To MyReader.FieldCount - 1

                    sFieldName = MyReader.GetName(i)

                    ' A column with a non-empty posted value was already handled in the first
                    ' pass. For example, a posted Status=Open keeps Open in the message even if
                    ' the stored row says Closed.
                    If request.Form(sFieldName) = "" Then

                        ' Prefixing "" turns a DBNull column into empty text before it is
                        ' substituted.
                        sFieldValue = "" & MyReader.Item(sFieldName)

                        sEmailprompt = Replace(sEmailprompt, "[field:" & sFieldName & "]", sFieldValue, , , CompareMethod.Text)
                        sEmailFrom = Replace(sEmailFrom, "[field:" & sFieldName & "]", sFieldValue, , , CompareMethod.Text)
                        sEmailTo = Replace(sEmailTo, "[field:" & sFieldName & "]", sFieldValue, , , CompareMethod.Text)
                        sEmailSubject = Replace(sEmailSubject, "[field:" & sFieldName & "]", sFieldValue, , , CompareMethod.Text)
                        sEmailBody = Replace(sEmailBody, "[field:" & sFieldName & "]", sFieldValue, , , CompareMethod.Text)

                        ' The stored-value pass only leaves out underscore names and ID, since
                        ' action and find_ fields are not table columns.
                        If Left(sFieldName, 1) <> "_" And UCase(sFieldName) <> "ID" Then
                            sAllFields = sAllFields & sFieldName & " = " & sFieldValue & "<br>"
                        End If

                    End If
                Next
            End If

            MyReader.Close()
            cmdCommand.Dispose()
            cmdCommand = Nothing

        End If

        'Add the all fields value
        sEmailBody = Replace(sEmailBody, "[field:All Fields]", sAllFields, , , CompareMethod.Text)

    End Sub

    ''' <summary>
    ''' Removes one dataset row by id together with its attachment folder. For the users dataset, it
    ''' also removes the _Users login whose username is stored on that row. The username must be
    ''' read before the row is deleted, which fixes the order of the steps.
    ''' </summary>
    Public Sub DeleteRecord(ByVal sProjectPath As String, ByVal sDatasetTable As String, ByVal sUsersDataset As String, ByVal sRecordID As String, ByRef cn As SqlCeConnection)

        Dim cmdCommand As SqlCeCommand
        Dim MyReader As SqlCeDataReader
        Dim sSQL As String
        Dim sUserName As String

        'Delete user if dataset is a users dataset
        If UCase(sUsersDataset) = UCase(sDatasetTable) Then
            sSQL = "Select * from [" & sDatasetTable & "] where id=@id"
            cmdCommand = New SqlCeCommand(sSQL, cn)
            cmdCommand.Parameters.AddWithValue("@id", "" & sRecordID)
            MyReader = cmdCommand.ExecuteReader()
            If MyReader.Read = True Then
                sUserName = "" & MyReader("username")
            End If
            MyReader.Close()
            cmdCommand.Dispose()
            cmdCommand = Nothing

            sSQL = "Delete from [_users] where username=@username"

            cmdCommand = New SqlCeCommand(sSQL, cn)
            cmdCommand.Parameters.AddWithValue("@username", "" & sUserName)
            ' The DELETE runs through ExecuteReader, which executes the statement as the reader is
            ' created; the reader is then closed at once.
            MyReader = cmdCommand.ExecuteReader()
            MyReader.Close()
            cmdCommand.Dispose()
            cmdCommand = Nothing
        End If

        'Delete record
        sSQL = "Delete from [" & sDatasetTable & "] where id=@id"
        cmdCommand = New SqlCeCommand(sSQL, cn)
        cmdCommand.Parameters.AddWithValue("@id", "" & sRecordID)
        MyReader = cmdCommand.ExecuteReader()
        MyReader.Close()
        cmdCommand.Dispose()
        cmdCommand = Nothing

        'Delete any file attachments
        On Error Resume Next
        ' On Error Resume Next wraps the attachment removal, so a failure while deleting files is
        ' ignored after the row is already gone. The folder data\attachments\<table>\<id>\ is
        ' removed with all its contents.
        If Directory.Exists(sProjectPath & "data\attachments\" & sDatasetTable & "\" & sRecordID & "\") Then
            Directory.Delete(sProjectPath & "data\attachments\" & sDatasetTable & "\" & sRecordID, True)
        End If
        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' Checks a posted save against the template: required inputs and selects and, for the users
    ''' dataset, the username and the password characters. On any failure it sets the action, passed
    ''' by reference, to ADD for a new record or EDIT for an existing one, and prepends the warnings
    ''' to sHTML. At the end EDIT becomes RE_EDIT, so ProcessDataSet redisplays the form with the
    ''' posted values instead of saving.
    ''' </summary>
    Public Sub ValidateFieldValues(ByRef sHTML As String, ByRef sAction As String, ByVal sActionID As String, ByVal request As HttpRequest, ByRef cn As SqlCeConnection, ByVal sUsersDataset As String, ByVal sDatasetTable As String)

        Dim sRequired As String
        Dim sPassword As String
        Dim sWarning As String = ""
        Dim sFieldValue As String
        Dim cmdCommand As SqlCeCommand
        Dim MyReader As SqlCeDataReader
        Dim sSQL As String
        Dim sFieldID As String
        Dim sMessage As String

        'Validate input fields
        Dim i As Integer
        ' Scans each <input in turn. GetTagAttribute at position i reads that tag's id, and the
        ' posted value under that id is tested against the tag's fieldrequired attribute.
        i = InStr(sHTML, "<input", CompareMethod.Text)
        Do While i <> 0
            sFieldID = _Page.GetTagAttribute(sHTML, i, "input", "", "id")
            If sFieldID <> "" Then
                sFieldValue = request.Form(sFieldID)
                sRequired = _Page.GetTagAttribute(sHTML, i, "input", sFieldID, "fieldrequired")
            End If

            ' A value of only spaces counts as empty. A record without an id goes back to the add
            ' form, and one with an id goes back to edit.
            If UCase(sRequired) = "TRUE" And Trim(sFieldValue) = "" Then
                If sActionID = "" Then sAction = "ADD" Else sAction = "EDIT"
                sWarning = sWarning & "<br><img style=""width:16px;height:16px;"" src=""../_engine/images/warning_icon.png""> Please enter a value for '" & sFieldID & "'"
            End If
            i = InStr(i + 1, sHTML, "<input", CompareMethod.Text)
        Loop

        'Validate select fields
        i = InStr(sHTML, "<select", CompareMethod.Text)
        Do While i <> 0
            sFieldID = _Page.GetTagAttribute(sHTML, i, "select", "", "id")
            If sFieldID <> "" Then
                sFieldValue = request.Form(sFieldID)
                ' Non-breaking spaces are removed before the test because InsertListItems adds a
                ' blank option whose text is &nbsp;, which the browser posts as that character.
                ' Picking the blank option therefore counts as no value.
                sFieldValue = Replace(sFieldValue, Chr(160), "")
                sRequired = _Page.GetTagAttribute(sHTML, i, "select", sFieldID, "fieldrequired")
            End If

            If UCase(sRequired) = "TRUE" And Trim(sFieldValue) = "" Then
                If sActionID = "" Then sAction = "ADD" Else sAction = "EDIT"
                sWarning = sWarning & "<br><img style=""width:16px;height:16px;"" src=""../_engine/images/warning_icon.png""> Please enter a value for '" & sFieldID & "'"
            End If
            i = InStr(i + 1, sHTML, "<select", CompareMethod.Text)
        Loop

        If UCase(sUsersDataset) = UCase(sDatasetTable) Then
            ' A missing username blocks adding a new account with a warning. On an existing record
            ' it only routes back to edit.
            If request.Form("username") = "" Then
                If request.Form("txtdatasetid") = "" Then
                    sAction = "ADD"
                    sWarning = sWarning & "<img src='../_engine/images/warning_icon.png'> Please enter a username<br><br>"
                Else
                    sAction = "EDIT"
                End If
            End If
            'an edited record may not take the username of another account
            If request.Form("username") <> "" Then
                ' Finds a _Users row with the posted username whose name is not the one currently
                ' stored on this dataset row. For example, renaming record 5 from user1 to user2
                ' fails only if a user2 account already exists, while saving record 5 unchanged as
                ' user1 passes.
                sSQL = "Select * from [_Users] where username=@username and username not in (Select [username] from [" & sDatasetTable & "] where id=@id)"
                cmdCommand = New SqlCeCommand(sSQL, cn)
                cmdCommand.Parameters.AddWithValue("@username", request.Form("username"))
                cmdCommand.Parameters.AddWithValue("@id", "" & sActionID)
                MyReader = cmdCommand.ExecuteReader()
                If MyReader.Read = True Then
                    If sActionID = "" Then sAction = "ADD" Else sAction = "EDIT"
                    sWarning = sWarning & "<img src='../_engine/images/warning_icon.png'> The username '" & request.Form("username") & "' already exists. Please enter a different username.<br><br>"
                End If
                MyReader.Close()
                cmdCommand.Dispose()
                cmdCommand = Nothing
            End If

            'Look for invalid password
            sPassword = request.Form("password")

            ' The password is checked against a fixed list of characters in this order, and only
            ' the first one found is reported; for example, a&b# reports only the &.
            If InStr(sPassword, """", CompareMethod.Binary) > 0 Then
                sMessage = sMessage & "The password cannot contain double quote characters."
            ElseIf InStr(sPassword, "+", CompareMethod.Binary) > 0 Then
                sMessage = sMessage & "The password cannot contain the + character."
            ElseIf InStr(sPassword, "&", CompareMethod.Binary) > 0 Then
                sMessage = sMessage & "The password cannot contain the & character."
            ElseIf InStr(sPassword, "%", CompareMethod.Binary) > 0 Then
                sMessage = sMessage & "The password cannot contain the % character."
            ElseIf InStr(sPassword, "#", CompareMethod.Binary) > 0 Then
                sMessage = sMessage & "The password cannot contain the # character."
            ElseIf InStr(sPassword, "*", CompareMethod.Binary) > 0 Then
                sMessage = sMessage & "The password cannot contain the * character."
            ElseIf InStr(sPassword, "'", CompareMethod.Binary) > 0 Then
                sMessage = sMessage & "The password cannot contain the ' character."
            ElseIf InStr(sPassword, ":", CompareMethod.Binary) > 0 Then
                sMessage = sMessage & "The password cannot contain the : character."
            ElseIf InStr(sPassword, "]", CompareMethod.Binary) > 0 Then
                sMessage = sMessage & "The password cannot contain the ] character."
            ElseIf InStr(sPassword, "[", CompareMethod.Binary) > 0 Then
                sMessage = sMessage & "The password cannot contain the [ character."
            ElseIf InStr(sPassword, ">", CompareMethod.Binary) > 0 Then
                sMessage = sMessage & "The password cannot contain the > character."
            ElseIf InStr(sPassword, "<", CompareMethod.Binary) > 0 Then
                sMessage = sMessage & "The password cannot contain the < character."
            ElseIf InStr(sPassword, "\", CompareMethod.Binary) > 0 Then
                sMessage = sMessage & "The password cannot contain the \ character."
            End If

            If sMessage <> "" Then
                sWarning = sWarning & "<img src='../_engine/images/warning_icon.png'>" & sMessage & "</br></br>"
                If sActionID = "" Then sAction = "ADD" Else sAction = "EDIT"
            End If
        End If

        ' EDIT becomes RE_EDIT so ProcessDataSet reloads the stored values and then lays the
        ' posted ones over them. ADD stays ADD. When every check passed, sAction is still SAVE and
        ' the save goes ahead.
        If sAction = "EDIT" Then sAction = "RE_EDIT"

        ' Warnings go in front of the page HTML, and the selected form is rendered after them.
        If sWarning <> "" Then sHTML = sWarning & sHTML

    End Sub

    ''' <summary>
    ''' Returns an error text when the named table does not exist in the database, and Nothing
    ''' otherwise.
    ''' </summary>
    Public Function ValidateDatasetFind(ByVal sHTML As String, ByVal sDatasetTable As String, ByRef cn As SqlCeConnection) As String
        Dim sWarning As String = Nothing

        If _Misc.DataTableExists(cn, sDatasetTable) = False Then
            sWarning = "Error: Dataset Table '" & sDatasetTable & "' could not be found."
        End If

        Return sWarning

    End Function

    ''' <summary>
    ''' For the users dataset, and only when the form has a username input, it requires inputs with
    ''' ids full name and password, and a security group select or input. It returns an error block
    ''' listing each missing field, or Nothing when none is missing or the dataset is not the users
    ''' dataset.
    ''' </summary>
    Public Function ValidateDatasetDetail(ByVal sHTML As String, ByVal sDatasetTable As String, ByVal sUsersDataset As String) As String
        Dim sWarning As String = Nothing
        If UCase(sUsersDataset) = UCase(sDatasetTable) And _Page.GetTagAttribute(sHTML, 1, "input", "username", "id") <> "" Then
            If _Page.GetTagAttribute(sHTML, 1, "input", "full name", "id") = "" Then
                sWarning = sWarning & "The 'full name' text field is missing. Select from existing fields to add.<br>"
            End If
            If _Page.GetTagAttribute(sHTML, 1, "input", "password", "id") = "" Then
                sWarning = sWarning & "The 'password' text field is missing. Select from existing fields to add.<br>"
            End If
            If _Page.GetTagAttribute(sHTML, 1, "select", "security group", "id") = "" And _Page.GetTagAttribute(sHTML, 1, "input", "security group", "id") = "" Then
                sWarning = sWarning & "The 'security group' dropdown listis missing. Select from existing fields to add.<br>"
            End If
        End If
        ' Appending to Nothing gives just the appended text, and Nothing <> "" is False in Visual
        ' Basic, so the header is only added when at least one missing field was listed.
        If sWarning <> "" Then
            sWarning = "<img src='../_engine/images/error.png'><font size=4>Error</font><br>The '" & sDatasetTable & "' dataset is associated with the '_USERS' table and the following fields are missing:<br>" & sWarning
        End If
        Return sWarning
    End Function

    ''' <summary>
    ''' Prepares the blank add form. It resolves [conditional username], fills list options, adds
    ''' date pickers and sets the save and cancel handlers. It puts a notice in the attachments
    ''' placeholder, hides the find and email configuration tables, applies find values and parent
    ''' values, and removes the previous/next placeholders.
    ''' </summary>
    Public Function AddRecord(ByVal sPageHTML As String, ByVal sDatasetTable As String, ByRef cn As SqlCeConnection, ByVal sError As String, ByVal request As HttpRequest, ByVal bCanEditValueLists As Boolean, sUserName As String, sSecurityGroup As String) As String

        Dim sNewRecord As String
        Dim sFileAttachmentMessage As String

        sNewRecord = sPageHTML

        'Display username
        InsertConditionalUsername(sNewRecord, sUserName, sSecurityGroup, False)

        'Insert list items
        sNewRecord = InsertListItems(sNewRecord, sDatasetTable, cn, bCanEditValueLists)

        'Append all buttons
        sNewRecord = InsertDateButtons(sNewRecord, sUserName, True)
        ' Save and cancel are wired by the input ids btnsave and btncancel. Adding always gets a
        ' save handler, and date pickers were requested with edit permission set to True above.
        sNewRecord = _Page.SetTagAttribute(sNewRecord, "input", "btnsave", "onclick", "SaveRecord()")
        sNewRecord = _Page.SetTagAttribute(sNewRecord, "input", "btncancel", "onclick", "CancelRecord()")

        'Add file attachment box
        sFileAttachmentMessage = "<table style=""background-color:#E6E6E6;width:100%;height:30px"" border=""0"" cellspacing=""0"" cellpadding=""2""><tr><td style=""width:200px"">File Attachments</td><td align=""right"" style=""color:#666666""><img style=""vertical-align: middle;padding-right:5px"" src=""../_engine/images/info.png""/>Files can be attached after this record is saved.&nbsp;</td></tr></table>"
        ' Attachments are stored under the record id, which does not exist until the record is
        ' saved, so only a notice replaces the placeholder.
        sNewRecord = Replace(sNewRecord, "[file attachments]", sFileAttachmentMessage, , , CompareMethod.Text)

        'Hide the find table and search icon if it is present
        sNewRecord = _Page.SetTagAttribute(sNewRecord, "table", "tbldataset_find", "style", "display:none")

        'Hide the email on add table if it is present
        sNewRecord = _Page.SetTagAttribute(sNewRecord, "table", "tblOnAddEmail", "style", "display:none")
        ' The email configuration tables are hidden with display:none rather than removed, so they
        ' stay in the markup but are not shown.
        sNewRecord = _Page.SetTagAttribute(sNewRecord, "table", "tblOnEditEmail", "style", "display:none")
        sNewRecord = _Page.SetTagAttribute(sNewRecord, "table", "tblOnDeleteEmail", "style", "display:none")

        'Set find values 
        sNewRecord = GetFindValues(sNewRecord, "select * from [" & sDatasetTable & "]", request, cn)

        'Insert parent values
        sNewRecord = InsertParentValues(sNewRecord, request.QueryString("returnrecordid"), request.QueryString("parentdatasource"), cn)

        'Insert prev and next links
        sNewRecord = Replace(sNewRecord, "[next record]", "", , , CompareMethod.Text)
        sNewRecord = Replace(sNewRecord, "[previous record]", "", , , CompareMethod.Text)

        Return sNewRecord

    End Function

    ''' <summary>
    ''' Replaces [parent.Column] placeholders with values from the parent record named by id and
    ''' table. It returns the HTML unchanged when either argument is empty or no [parent. text is
    ''' present, so it can be called unconditionally.
    ''' </summary>
    Public Function InsertParentValues(ByVal sPageHTML As String, ByVal sParentID As String, ByVal sParentTable As String, ByRef cn As SqlCeConnection) As String
        Dim sHTML As String = sPageHTML
        Dim sSQL As String
        Dim cmdCommand As SqlCeCommand
        Dim MyReader As SqlCeDataReader
        Dim i As Integer
        If sParentID = "" Or sParentTable = "" Or Not InStr(sHTML, "[parent.", CompareMethod.Text) > 0 Then
            Return sHTML
        End If
        ' The table name goes inside brackets with any ] doubled, so a name like a]b becomes
        ' [a]]b]. The id is passed as a parameter.
        sSQL = "Select * from [" & Replace(sParentTable, "]", "]]") & "] where id = @id"
        cmdCommand = New SqlCeCommand(sSQL, cn)
        cmdCommand.Parameters.AddWithValue("@id", sParentID)
        MyReader = cmdCommand.ExecuteReader()
        If MyReader.Read = True Then

            For i = 0 To MyReader.FieldCount - 1
                ' Each column replaces [parent.Name], matched case-insensitively, and a DBNull
                ' value gives empty text. If no row matches, the placeholders are left as they
                ' are.
                sHTML = Replace(sHTML, "[parent." & MyReader.GetName(i) & "]", "" & MyReader.Item(i), , , CompareMethod.Text)
            Next

        End If
        MyReader.Close()
        cmdCommand.Dispose()
        cmdCommand = Nothing
        Return sHTML
    End Function

    ''' <summary>
    ''' For the users dataset, it fills full name and security group from _Users and clears the
    ''' password input's value; SaveUserRecord keeps the stored password when the posted one is
    ''' blank. The username input becomes a hidden field carrying the name plus plain text showing
    ''' it. When no _Users row matches, the HTML is returned unchanged.
    ''' </summary>
    Public Function DisplayUserDetails(ByVal sPageHTML As String, ByVal sUserName As String, ByRef cn As SqlCeConnection) As String

        Dim cmdCommand As SqlCeCommand
        Dim MyReader As SqlCeDataReader
        Dim sSQL As String
        Dim sHTML As String

        sHTML = sPageHTML

        sSQL = "Select * from [_Users] where username=@username"
        cmdCommand = New SqlCeCommand(sSQL, cn)
        cmdCommand.Parameters.AddWithValue("@username", "" & sUserName)
        MyReader = cmdCommand.ExecuteReader()

        If MyReader.Read = True Then
            sHTML = _Page.SetTagAttribute(sHTML, "input", "password", "value", "")
            sHTML = _Page.SetTagAttribute(sHTML, "input", "full name", "value", MyReader("full name"))
            sHTML = _Page.SetTagAttribute(sHTML, "input", "security group", "value", MyReader("security group"))
            ' Security group is written both as an input value and as the selected option, because
            ' the form may use either control, as ValidateDatasetDetail allows.
            sHTML = SelectListItem(sHTML, "security group", MyReader("security group"))
            sHTML = _Page.ReplaceTag(sHTML, "input", "username", "<input id=""username"" name=""username"" value=""" & sUserName & """ type=""hidden""><div class=""fieldbox"" style=""color:#666666"">" & sUserName & "</div>", True)
        End If

        MyReader.Close()
        cmdCommand.Dispose()
        cmdCommand = Nothing

        Return sHTML

    End Function

    ''' <summary>
    ''' Fills the template from the row whose ID equals the record id. For each column it replaces
    ''' [link:Name], [email:Name], [image:Name] and [Name], then sets the matching control by data
    ''' type: NTEXT to a textarea, BIT to a checkbox, and anything else to an input or select.
    ''' Without edit permission, controls are replaced by plain values and the save button is
    ''' hidden. Attachments, hidden find and email tables, find values and parent values follow.
    ''' </summary>
    Public Function EditRecord(ByVal sProjectName As String, ByVal sProjectPath As String, ByVal sPageID As String, ByVal sPageHTML As String, ByVal sDatasetTable As String, ByVal sRecordID As String, ByVal sUserName As String, request As HttpRequest, ByRef cn As SqlCeConnection, bCAnEdit As Boolean, bCanEditValueLists As Boolean) As String

        Dim sSQL As String
        Dim cmdCommand As SqlCeCommand
        Dim MyReader As SqlCeDataReader
        Dim sEditRecord As String
        Dim i As Integer
        Dim sFieldName As String
        Dim sFieldValue As String
        Dim sDataType As String
        Dim bIsChecked As Boolean
        Dim sCheckbox As String
        Dim sSelect As String
        Dim sEditParentID As String = ""
        Dim sEditParentTable As String = ""
        Dim bParentIDPresent As Boolean = False

        'Populate the new record html
        sEditRecord = sPageHTML

        ' Add the list items
        sEditRecord = InsertListItems(sEditRecord, sDatasetTable, cn, bCanEditValueLists)

        ' Add the buttons
        sEditRecord = InsertDateButtons(sEditRecord, sUserName, bCAnEdit)

        'Get a record from database and add values to form
        sSQL = "select * from [" & sDatasetTable & "] where ID=@id"
        cmdCommand = New SqlCeCommand(sSQL, cn)
        cmdCommand.Parameters.AddWithValue("@id", "" & sRecordID)
        MyReader = cmdCommand.ExecuteReader()

        'Check to see if _PARENT fields are present
        For i = 0 To MyReader.FieldCount - 1
            ' Column names are available before Read, so this only learns whether the table has a
            ' _parentid column. SaveRecord adds _ParentID and _ParentTable together when they are
            ' missing.
            If UCase(MyReader.GetName(i)) = "_PARENTID" Then bParentIDPresent = True
        Next

        ' Insert values into form
        If MyReader.Read = True Then

            ' When _ParentID exists, _ParentTable is read as well; the parent values are applied
            ' at the end of the method.
            If bParentIDPresent = True Then
                sEditParentID = "" & MyReader("_parentid")
                sEditParentTable = "" & MyReader("_parentTable")
            End If

            For i = 0 To MyReader.FieldCount - 1

                'Get column name and value
                sFieldName = MyReader.GetName(i)
                ' Prefixing "" turns DBNull into empty text, so null columns clear their
                ' placeholders.
                sFieldValue = "" & MyReader.Item(i)
                sDataType = UCase(MyReader.GetDataTypeName(i))

                'Insert the link tag
                sEditRecord = Replace(sEditRecord, "[link:" & sFieldName & "]", "<a href=""" & sFieldValue & """ target=""_blank"">" & sFieldValue & "</a>", , , CompareMethod.Text)

                'Insert the email tag
                sEditRecord = Replace(sEditRecord, "[email:" & sFieldName & "]", "<a href=""mailto:" & sFieldValue & """ target=""_blank"">" & sFieldValue & "</a>", , , CompareMethod.Text)

                'Insert the image tag
                sEditRecord = Replace(sEditRecord, "[image:" & sFieldName & "]", "<img src=""" & sFieldValue & """ border=""0"">", , , CompareMethod.Text)

                'Insert the field value
                sEditRecord = Replace(sEditRecord, "[" & sFieldName & "]", sFieldValue, , , CompareMethod.Text)

                ' NTEXT columns map to textareas. Read-only mode replaces the whole textarea with
                ' the value text, and editable mode sets its inner content.
                If sDataType = "NTEXT" Then

                    If _Page.GetTagAttribute(sEditRecord, 1, "textarea", sFieldName, "id") <> "" Then
                        If bCAnEdit = False Then
                            sEditRecord = _Page.ReplaceTag(sEditRecord, "textarea", sFieldName, sFieldValue, False)
                        Else
                            sEditRecord = _Page.SetInnerHTML(sEditRecord, "textarea", sFieldName, sFieldValue)
                        End If

                    End If

                ElseIf sDataType = "BIT" Then

                    ' BIT columns map to checkbox inputs. Every "checked" text in the tag is
                    ' removed, case-insensitively, and " checked" is re-added just before the
                    ' first > when the value is True. For example, in <input id=a>, InStr finds >
                    ' at 12, and Insert at index 11 gives <input id=a checked>. The tag is written
                    ' back whatever the edit permission.
                    If _Page.GetTagAttribute(sEditRecord, 1, "input", sFieldName, "id") <> "" Then

                        ' Get input control
                        sCheckbox = _Page.GetOuterHTML(sEditRecord, "input", sFieldName)

                        ' Show checkbox as checked or not checked
                        bIsChecked = InStr(sCheckbox, "checked", CompareMethod.Text) > 0
                        If bIsChecked = True Then
                            sCheckbox = Replace(sCheckbox, "checked", "", , , CompareMethod.Text)
                        End If

                        If UCase(sFieldValue) = "TRUE" Then
                            sCheckbox = sCheckbox.Insert(InStr(sCheckbox, ">", CompareMethod.Binary) - 1, " checked")
                        End If

                        sEditRecord = _Page.ReplaceTag(sEditRecord, "input", sFieldName, sCheckbox, True)

                    End If

                Else

                    ' Other types map to an input's value attribute or a select. For a select,
                    ' existing <option selected> markers are cleared and the option whose exact
                    ' markup is <option>value</option> is marked, so options carrying attributes
                    ' such as value= are not matched.
                    If _Page.GetTagAttribute(sEditRecord, 1, "input", sFieldName, "id") <> "" Then
                        If bCAnEdit = False Then
                            sEditRecord = _Page.ReplaceTag(sEditRecord, "input", sFieldName, sFieldValue, True)
                        Else
                            sEditRecord = _Page.SetTagAttribute(sEditRecord, "input", sFieldName, "value", sFieldValue)
                        End If
                    ElseIf _Page.GetTagAttribute(sEditRecord, 1, "select", sFieldName, "id") <> "" Then
                        If bCAnEdit = False Then
                            sEditRecord = _Page.ReplaceTag(sEditRecord, "select", sFieldName, sFieldValue, False)
                        Else
                            sSelect = _Page.GetOuterHTML(sEditRecord, "select", sFieldName)
                            sSelect = Replace(sSelect, "<option selected>", "<option>", , , CompareMethod.Text)
                            sSelect = Replace(sSelect, "<option>" & sFieldValue & "</option>", "<option selected>" & sFieldValue & "</option>", , , CompareMethod.Text)
                            sEditRecord = _Page.ReplaceTag(sEditRecord, "select", sFieldName, sSelect, False)
                        End If
                    End If

                End If

            Next

        Else

            ' A missing id still returns the form, with an error line in front and the
            ' placeholders unreplaced.
            sEditRecord = "Error: Record with Record ID '" & sRecordID & "' not found.<br><br>" & sEditRecord

        End If

        MyReader.Close()
        cmdCommand.Dispose()
        cmdCommand = Nothing

        'Set the save and cancel buttons
        If bCAnEdit = True Then
            ' Without edit permission the save button is hidden, while cancel keeps its handler so
            ' the user can leave.
            sEditRecord = _Page.SetTagAttribute(sEditRecord, "input", "btnsave", "onclick", "SaveRecord()")
        Else
            sEditRecord = _Page.SetTagAttribute(sEditRecord, "input", "btnsave", "style", "display:none")
        End If
        sEditRecord = _Page.SetTagAttribute(sEditRecord, "input", "btncancel", "onclick", "CancelRecord()")

        'Add file attachment box
        sEditRecord = ShowFileAttachments(sProjectName, sPageID, sProjectPath, sEditRecord, sDatasetTable, sRecordID, bCAnEdit)

        'Hide the search table and search icon if it is present
        sEditRecord = _Page.SetTagAttribute(sEditRecord, "table", "tbldataset_find", "style", "display:none")

        'Hide the email on add table if it is present
        sEditRecord = _Page.SetTagAttribute(sEditRecord, "table", "tblOnAddEmail", "style", "display:none")
        sEditRecord = _Page.SetTagAttribute(sEditRecord, "table", "tblOnEditEmail", "style", "display:none")
        sEditRecord = _Page.SetTagAttribute(sEditRecord, "table", "tblOnDeleteEmail", "style", "display:none")

        'Get find values
        sEditRecord = GetFindValues(sEditRecord, "select * from [" & sDatasetTable & "]", request, cn)

        ' Add parent values
        sEditRecord = InsertParentValues(sEditRecord, sEditParentID, sEditParentTable, cn)

        ' Parent values come from the row's stored _ParentID and _ParentTable, not from the query
        ' string as in AddRecord.
        Return sEditRecord

    End Function

    ''' <summary>
    ''' Replaces [file attachments] with a header row and a list of the files in
    ''' data\attachments\&lt;table&gt;\&lt;record&gt;\. In edit mode the header holds an upload
    ''' iframe and each file gets a delete icon. Each file links through page.aspx with its relative
    ''' path as the file parameter. A missing folder gives an empty list.
    ''' </summary>
    Public Function ShowFileAttachments(ByVal sProjectName As String, ByVal sPageID As String, ByVal sProjectPath As String, ByVal sPageHTML As String, ByVal sDatasetTable As String, ByVal sRecordID As String, ByVal bCanEdit As Boolean) As String

        Dim sFileAttachmentSystemBox As String = Nothing
        Dim objDirectory As DirectoryInfo
        Dim srFile As FileInfo
        Dim bcolor As String
        Dim sHTML As String
        Dim sFileName As String

        sHTML = sPageHTML

        'Create File attachment System box
        sFileAttachmentSystemBox = "<table style=""background-color:#E6E6E6"" border=0 width=100% cellspacing=0 cellpadding=2>"

        If bCanEdit = True Then
            ' The iframe gets the folder attachments\<table>\<id>, so uploads land where this
            ' method and DeleteRecord look.
            sFileAttachmentSystemBox = sFileAttachmentSystemBox & "<tr><td valign=""middle""><iframe style=""width:80px;height:36px;float:right"" Frameborder=0 src=""../_engine/uploadfile.aspx?path=" & sProjectPath & "&recordid=" & sRecordID & "&folder=attachments\" & sDatasetTable & "\" & sRecordID & """ allowTransparency=""true""></iframe><font size=2 color=#444444>&nbsp;File Attachments</font></td></tr>"
        Else
            sFileAttachmentSystemBox = sFileAttachmentSystemBox & "<tr><td><font size=2 color=#444444>&nbsp;File Attachments</font></td></tr>"
        End If

        sFileAttachmentSystemBox = sFileAttachmentSystemBox & "</table>"
        sFileAttachmentSystemBox = sFileAttachmentSystemBox & "<table style=""border:1px solid #E6E6E6;"" border=0 width=100% cellspacing=0 cellpadding=3>"

        objDirectory = New DirectoryInfo(sProjectPath & "data\attachments\" & sDatasetTable & "\" & sRecordID & "\")

        If objDirectory.Exists Then
            For Each srFile In objDirectory.GetFiles
                bcolor = "#FDFCFC"
                sFileName = srFile.Name
                sFileAttachmentSystemBox = sFileAttachmentSystemBox & "<tr bgcolor=" & bcolor & ">"

                If bCanEdit = True Then
                    ' Backslashes are doubled because the folder is written into a JavaScript
                    ' string literal, where \\ gives one backslash, so DeleteFile receives
                    ' attachments\<table>\<id>.
                    sFileAttachmentSystemBox = sFileAttachmentSystemBox & "<td width=23><img width=16 height=16 style='cursor:hand' src='../_engine/images/delete.gif' onclick=""DeleteFile('" & sProjectName & "','attachments\\" & sDatasetTable & "\\" & sRecordID & "','" & srFile.Name & "','" & sRecordID & "')""></td>"
                Else
                    sFileAttachmentSystemBox = sFileAttachmentSystemBox & "<td width=23>&nbsp;</td>"
                End If

                ' The download link uses forward slashes and the same data\attachments layout as
                ' the upload folder.
                sFileAttachmentSystemBox = sFileAttachmentSystemBox & "<td class=""pagelist""><a title=""" & srFile.Name & """ href=""page.aspx?pageid=" & sPageID & "&file=data/attachments/" & sDatasetTable & "/" & sRecordID & "/" & srFile.Name & """>" & srFile.Name & "</a>"

                sFileAttachmentSystemBox = sFileAttachmentSystemBox & "</tr>"

            Next srFile
        End If
        objDirectory = Nothing

        sFileAttachmentSystemBox = sFileAttachmentSystemBox & "</table>"

        ' Add file attachment box
        sHTML = Replace(sHTML, "[file attachments]", sFileAttachmentSystemBox, , , CompareMethod.Text)

        Return sHTML

    End Function

    ''' <summary>
    ''' For inputs of type datex, it inserts a calendar icon link after the tag. The link opens
    ''' CalendarPopup with the current culture's short date pattern. It also sets a title hint and
    ''' adds the calendar script and its container div. The HTML is returned unchanged when no datex
    ''' text appears or edit permission is False. A field with a non-empty fieldlocked attribute
    ''' gets no picker unless the user name is ADMIN.
    ''' </summary>
    Public Function InsertDateButtons(ByVal sHTML As String, ByVal sUserName As String, ByVal bCanEdit As Boolean) As String

        Dim sDatePicker As String
        Dim sScript As String
        Dim sDatasource As String
        Dim i As Integer
        Dim j As Integer
        Dim sTagName As String
        Dim sFieldName As String
        Dim sAnchorScript As String

        ' If no datex fields are present then exit
        If InStr(sHTML, "type=datex", CompareMethod.Text) = 0 And InStr(sHTML, "type=""datex", CompareMethod.Text) = 0 Then
            ' This quick text test matches type=datex and type="datex in any letter case; pages
            ' with neither skip all the work below.
            Return sHTML
        End If

        ' If fields are not editable then exit
        If bCanEdit = False Then
            Return sHTML
        End If

        ' Add the datepicker
        sDatePicker = sHTML
        sScript = "<script type='text/JavaScript' src='../_engine/CalendarPopup.js'></script>"
        sScript = sScript & "<SCRIPT LANGUAGE='JavaScript'>var cal1x = new CalendarPopup('testdiv1');document.write(getCalendarStyles());</SCRIPT>"
        ' The scripts are put in front before scanning, so every position found below already
        ' includes their length.
        sDatePicker = sScript & sDatePicker

        ' Loop through each date field
        i = InStr(sDatePicker, "<input", CompareMethod.Text)
        Do While i <> 0

            'Exit if field is not a date field
            sTagName = _Page.GetTagAttribute(sDatePicker, i, "input", "", "type")
            ' GoTo nextdate skips to the step that advances to the next <input.
            If UCase(sTagName) <> "DATEX" Then GoTo nextdate

            sDatasource = _Page.GetTagAttribute(sDatePicker, i, "input", "", "fieldlocked")
            If sDatasource = "" Or UCase(sUserName) = "ADMIN" Then

                Dim getAnchor As String
                ' j below is InStr's 1-based position of the first > after the tag start. Used as
                ' a 0-based index for Insert, it points just past that >, so the icon link follows
                ' the input. For example, <input id=d type=datex> has its > at 23, and Insert at
                ' 23 appends after it.
                sFieldName = _Page.GetTagAttribute(sDatePicker, i, "input", "", "ID")

                ' Find the end of the input tag
                j = InStr(i, sDatePicker, ">", CompareMethod.Text)

                'Create calendar picker name
                getAnchor = "cal1x.select(document.getElementById('" & sFieldName & "'),'" & sFieldName & "_anchor','" & System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern & "'); return false;"

                ' Create datepicker link
                sAnchorScript = "<A onClick=""" & getAnchor & """ NAME='" & sFieldName & "_anchor' ID='" & sFieldName & "_anchor'><img src=""../_engine/images/datepicker.png"" style=""cursor:hand"" align=""middle""></A>"

                'Add the link
                sDatePicker = sDatePicker.Insert(j, sAnchorScript)

                ' Change the mouseover value
                sDatePicker = _Page.SetTagAttribute(sDatePicker, "input", sFieldName, "title", "Enter date in format: " & System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)

            End If

nextdate:
            ' Searching from i+1 moves past the current tag, and the inserted anchor contains no
            ' <input text, so it is not visited again.
            i = InStr(i + 1, sDatePicker, "<input", CompareMethod.Text)
        Loop

        ' The hidden div with id testdiv1 is the container named in the CalendarPopup constructor
        ' above.
        sDatePicker = sDatePicker & "<DIV ID='testdiv1' STYLE='position:absolute;visibility:hidden;background-color:white;layer-background-color:white;'></DIV>"

        Return sDatePicker

    End Function

    ''' <summary>
    ''' Prepares each select in the page. It adds a blank option, an (Edit List) option when value
    ''' lists may be edited (never for security group), and mousedown and change handlers that call
    ''' EditList with the dataset. The security group list is filled from _SecurityGroups. Then
    ''' _ListItems rows for this dataset add options to the select whose id matches the row's field,
    ''' either as a literal value or as the result of a SELECT query, with the select's defaultvalue
    ''' marked as selected.
    ''' </summary>
    Public Function InsertListItems(ByVal sPageHTML As String, ByVal sDatasetTable As String, ByRef cn As SqlCeConnection, ByVal bCanEditValueLists As Boolean) As String

        Dim cmdListItems As SqlCeCommand
        Dim MyReader As SqlCeDataReader
        Dim sSQL As String
        Dim sFieldName As String
        Dim sHTML As String
        Dim sSelect As String
        Dim pos2 As Integer
        Dim closepos As Integer
        Dim pos As Integer
        Dim sDefaultValue As String

        'Insert list items
        sHTML = sPageHTML

        'Add user events to select fields
        pos = InStr(sHTML, "<select", CompareMethod.Text)
        Do While pos <> 0

            ' pos2 is the 1-based position of the opening tag's >. As a 0-based Insert index, pos2
            ' is just after the >, and pos2-1 is just before it. For example, in <select id=x> the
            ' > is at 13, so options go at 13 and the attributes at 12.
            pos2 = InStr(pos, sHTML, ">", CompareMethod.Text)
            sFieldName = _Page.GetTagAttribute(sHTML, pos, "select", "", "id")

            ' Don't show edit value lists for security group dropdown
            If bCanEditValueLists = True And UCase(sFieldName) <> "SECURITY GROUP" Then sHTML = sHTML.Insert(pos2, "<option>(Edit List)</option>")

            ' Both options are inserted at the same index, so the blank one inserted second ends
            ' up first, ahead of (Edit List). The attribute insert comes after them at a lower
            ' index, so it does not shift those positions.
            sHTML = sHTML.Insert(pos2, "<option>&nbsp;</option>")
            ' The mousedown handler stores the current selectedIndex in a data attribute before
            ' the change event calls EditList.
            sHTML = sHTML.Insert(pos2 - 1, " onmousedown=""this.setAttribute('data',this.options.selectedIndex, 0)"" onchange=""EditList(this,'" & sDatasetTable & "')""")

            If UCase(sFieldName) = "SECURITY GROUP" Then
                sDefaultValue = _Page.GetTagAttribute(sHTML, pos, "select", "", "defaultvalue")
                ' pos still points at this select's start, which is valid because every insert
                ' above was made after it.
                sHTML = GetSQLListItems(sHTML, "select [Security group] from [_SecurityGroups]", "security group", sDefaultValue, cn, pos)
            End If

            ' Searching from pos+1 moves past the select just handled.
            pos = InStr(pos + 1, sHTML, "<select", CompareMethod.Text)
        Loop

        ' Add items from the _list items table
        sSQL = "Select * from [_ListItems] where [dataset] = @dataset order by [field], [ID]"
        cmdListItems = New SqlCeCommand(sSQL, cn)
        cmdListItems.Parameters.AddWithValue("@dataset", "" & sDatasetTable)
        MyReader = cmdListItems.ExecuteReader()
        ' Rows come sorted by field and then ID, so each field's options appear in the order they
        ' were added to _ListItems.
        Do While MyReader.Read = True

            ' The select is found by the row's field value, then located again by its exact text
            ' to get its position for the inserts. A field with no select on the page is skipped.
            sSelect = _Page.GetOuterHTML(sHTML, "select", MyReader("field"))

            If Trim(sSelect) <> "" Then

                pos = InStr(sHTML, sSelect, CompareMethod.Text)
                If pos > 0 Then

                    'Get the close position
                    closepos = InStr(pos, sHTML, "</select>", CompareMethod.Text)
                    sDefaultValue = _Page.GetTagAttribute(sHTML, pos, "select", "", "defaultvalue")

                    'Insert the values
                    If MyReader("value") & "" <> "" Then
                        ' A value starting with SELECT and a space, in any letter case, is run as
                        ' a query whose first column supplies the options.
                        If UCase(Left(MyReader("value"), 7)) = "SELECT " Then
                            sHTML = GetSQLListItems(sHTML, MyReader("value"), MyReader("field"), sDefaultValue, cn, pos)
                        Else
                            If UCase(sDefaultValue) = UCase(MyReader("value")) Then
                                ' closepos is the 1-based start of </select>, so Insert at
                                ' closepos-1 places the option just before the closing tag, after
                                ' options added by earlier rows. A value equal to defaultvalue,
                                ' compared case-insensitively, is marked selected.
                                sHTML = sHTML.Insert(closepos - 1, "<option selected>" & MyReader("value") & "</option>")
                            Else
                                sHTML = sHTML.Insert(closepos - 1, "<option>" & MyReader("value") & "</option>")
                            End If

                        End If
                    End If

                End If

            End If
        Loop
        MyReader.Close()
        cmdListItems.Dispose()

        Return sHTML

    End Function

    ''' <summary>
    ''' Runs sValue as SQL and inserts each row's first column as an option before the first
    ''' &lt;/select&gt; after iPos, marking the one equal to sDefaultValue, case-insensitively, as
    ''' selected. If the query fails, the query text itself is inserted as a single option.
    ''' </summary>
    Public Function GetSQLListItems(ByVal sPageHTML As String, ByVal sValue As String, ByVal sField As String, ByVal sDefaultValue As String, ByRef cn As SqlCeConnection, ByVal iPos As Integer) As String

        Dim sSQL As String
        Dim sHTML As String
        Dim cmdCommand As SqlCeCommand
        Dim MyReader As SqlCeDataReader
        Dim closepos As String
        Dim bHasError As Boolean

        'Build list items
        sHTML = sPageHTML
        ' The handler sets bHasError and resumes at the statement after the failing one. A failed
        ' ExecuteReader therefore leads into the bHasError branch, and the later Close and Dispose
        ' calls on unset objects raise again and are absorbed the same way.
        On Error GoTo errHandler
        sSQL = sValue
        cmdCommand = New SqlCeCommand(sSQL, cn)
        MyReader = cmdCommand.ExecuteReader()

        If bHasError = True Then

            closepos = InStr(iPos, sHTML, "</select>", CompareMethod.Text)
            sHTML = sHTML.Insert(CInt(closepos) - 1, "<option>" & sValue & "</option>")

        Else

            Do While MyReader.Read = True
                ' closepos is recalculated for every row because each insert moves </select>
                ' further along. Rows A, B and C produce
                ' <option>A</option><option>B</option><option>C</option> in that order.
                closepos = InStr(iPos, sHTML, "</select>", CompareMethod.Text)
                If UCase(sDefaultValue) = UCase(MyReader(0)) Then
                    sHTML = sHTML.Insert(CInt(closepos) - 1, "<option selected>" & MyReader(0) & "</option>")
                Else
                    sHTML = sHTML.Insert(CInt(closepos) - 1, "<option>" & MyReader(0) & "</option>")
                End If
            Loop

        End If


        MyReader.Close()
        cmdCommand.Dispose()

        Return sHTML

errHandler:

        bHasError = True
        Resume Next

    End Function

    ''' <summary>
    ''' Prepends the hidden txtdatasetaction and txtdatasetid inputs, with the id HTML-attribute
    ''' encoded. It wraps everything in a post form unless the format is FLAT, and switches the find
    ''' and detail tables and cells from their design classes to the _Live classes.
    ''' </summary>
    Public Function AddDatasetTagsandEvents(ByVal sPageHTML As String, ByVal sActionID As String, ByVal bcanEdit As Boolean, ByVal sHelpFormat As String) As String

        Dim sHTML As String

        'Insert action and action id tags
        sHTML = sPageHTML
        ' txtdatasetaction starts empty. ProcessDataSet reads both fields on the next post, and an
        ' empty action makes it fall back to the query string.
        sHTML = "<input type=""hidden"" name=""txtdatasetaction"" id=""txtdatasetaction""><input type=""hidden"" name=""txtdatasetid"" id=""txtdatasetid"" value=""" & HttpUtility.HtmlAttributeEncode(sActionID) & """>" & sHTML

        'Insert Form tag
        If UCase(sHelpFormat) <> "FLAT" Then
            ' In FLAT format no form element is added here.
            sHTML = "<FORM id=Form1 name=Form1 method=post runat=server>" & sHTML & "</form>"
        End If

        ' Change style settings for active page
        sHTML = _Page.SetTagAttribute(sHTML, "table", "tbldataset_find", "class", "DatasetFind_Live")
        sHTML = _Page.SetTagAttribute(sHTML, "td", "tddataset_find_fields", "class", "DatasetFind_Fields_Live")
        sHTML = _Page.SetTagAttribute(sHTML, "td", "tddataset_detail_fields", "class", "DatasetDetail_Fields_Live")
        sHTML = _Page.SetTagAttribute(sHTML, "table", "tbldataset_detail", "class", "DatasetDetail_Live")

        Return sHTML

    End Function

    ''' <summary>
    ''' Copies the users-dataset values into _Users. A new record inserts username, full name,
    ''' password and security group. An existing record updates the _Users row whose username equals
    ''' the posted username.
    ''' </summary>
    Public Sub SaveUserRecord(ByVal sRecordID As String, ByVal request As HttpRequest, ByRef cn As SqlCeConnection)

        Dim cmdCommand As SqlCeCommand
        Dim sSQL As String

        If sRecordID = "" Then
            'Add user
            sSQL = "INSERT INTO [_users] ([username],[full name],[password],[security group]) VALUES (@username, @fullname, @password, @securitygroup)"
            cmdCommand = New SqlCeCommand(sSQL, cn)
            cmdCommand.Parameters.AddWithValue("@username", "" & request.Form("username"))
            cmdCommand.Parameters.AddWithValue("@fullname", "" & request.Form("full name"))
            cmdCommand.Parameters.AddWithValue("@password", "" & request.Form("password"))
            cmdCommand.Parameters.AddWithValue("@securitygroup", "" & request.Form("security group"))
            cmdCommand.ExecuteNonQuery()
            cmdCommand.Dispose()
        Else
            'update user; a blank password keeps the stored one
            sSQL = "UPDATE [_users] SET "
            sSQL = sSQL & "[full name] = @fullname, "
            ' The password clause and its parameter are added under the same test, so the
            ' statement never names an @password that is not supplied.
            If "" & request.Form("password") <> "" Then sSQL = sSQL & "[password] = @password, "
            sSQL = sSQL & "[security group] = @securitygroup "
            sSQL = sSQL & "WHERE [username] = @username"
            cmdCommand = New SqlCeCommand(sSQL, cn)
            cmdCommand.Parameters.AddWithValue("@fullname", "" & request.Form("full name"))
            If "" & request.Form("password") <> "" Then cmdCommand.Parameters.AddWithValue("@password", "" & request.Form("password"))
            cmdCommand.Parameters.AddWithValue("@securitygroup", "" & request.Form("security group"))
            cmdCommand.Parameters.AddWithValue("@username", "" & request.Form("username"))
            cmdCommand.ExecuteNonQuery()
            cmdCommand.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Inserts or updates a dataset row from the posted form. It first reads the table through
    ''' select * to learn its column names and types, adding _ParentID and _ParentTable columns if
    ''' they are missing. It then builds a parameterised INSERT ... SELECT or UPDATE over the
    ''' non-system columns. The return value is the new id for an add and Nothing for an update.
    ''' </summary>
    Public Function SaveRecord(ByVal sDatasetTable As String, ByVal sRecordID As String, ByVal request As HttpRequest, ByRef cn As SqlCeConnection, ByVal sUserName As String) As String

        Dim sSQL As String
        Dim sFieldValue As String
        Dim sInsertFieldList As String
        Dim sInsertFieldValues As String
        Dim cmdCommand As SqlCeCommand
        Dim MyReader As SqlCeDataReader
        Dim sFieldName As String
        Dim iFieldsize As Integer
        Dim sDataType As String
        Dim i As Integer
        Dim sState As String
        Dim sReturnRecordID As String
        Dim sParentDatasource As String
        Dim bParentIDPresent As Boolean = False
        Dim oFieldValue As Object
        Dim oParameters As New System.Collections.Generic.List(Of SqlCeParameter)

        'Get the return record id
        sReturnRecordID = request.QueryString("returnrecordid")
        sParentDatasource = request.QueryString("parentdatasource")

        'Check to see if _PARENT fields are present
        sSQL = "Select * from [" & sDatasetTable & "]"
        ' This select is only used for its schema: column names and type names drive both
        ' statement builders.
        cmdCommand = New SqlCeCommand(sSQL, cn)
        MyReader = cmdCommand.ExecuteReader()
        For i = 0 To MyReader.FieldCount - 1
            If UCase(MyReader.GetName(i)) = "_PARENTID" Then bParentIDPresent = True
        Next
        ' When the parent columns are missing, the reader is closed, both columns are added, and
        ' the select is run again so the schema used below includes them.
        If bParentIDPresent = False Then
            MyReader.Close()
            cmdCommand.Dispose()
            cmdCommand = Nothing
            cmdCommand = New SqlCeCommand("ALTER TABLE [" & sDatasetTable & "] ADD [_ParentID] nvarchar(255)", cn)
            cmdCommand.ExecuteNonQuery()
            cmdCommand = New SqlCeCommand("ALTER TABLE [" & sDatasetTable & "] ADD [_ParentTable] nvarchar(255)", cn)
            cmdCommand.ExecuteNonQuery()
            cmdCommand.Dispose()
            cmdCommand = Nothing
            cmdCommand = New SqlCeCommand(sSQL, cn)
            MyReader = cmdCommand.ExecuteReader()
        End If


        If sRecordID = "" Then
            'Add Record 

            'Create a new record id
            sRecordID = Format(Now, "yyyyMMddhhmmssffff")

            'Insert blank record to database
            SaveRecord = sRecordID
            ' The function's return value was set to the new id just above; the update path never
            ' assigns it. The id is the clock formatted yyyyMMddhhmmssffff, so a time of
            ' 2:05:09.1234 ends in 0205091234.
            sSQL = "INSERT INTO [" & sDatasetTable & "] ("
            sInsertFieldList = sInsertFieldList & "[ID], "
            sInsertFieldValues = sInsertFieldValues & "@id, "
            oParameters.Add(New SqlCeParameter("@id", "" & sRecordID))
            sInsertFieldList = sInsertFieldList & "[_ParentID], "
            sInsertFieldValues = sInsertFieldValues & "@parentid, "
            oParameters.Add(New SqlCeParameter("@parentid", "" & sReturnRecordID))
            sInsertFieldList = sInsertFieldList & "[_ParentTable], "
            sInsertFieldValues = sInsertFieldValues & "@parenttable, "
            oParameters.Add(New SqlCeParameter("@parenttable", "" & sParentDatasource))
            sInsertFieldList = sInsertFieldList & "[_created by], "
            sInsertFieldValues = sInsertFieldValues & "@createdby, "
            oParameters.Add(New SqlCeParameter("@createdby", "" & sUserName))
            sInsertFieldList = sInsertFieldList & "[_created date], "
            ' Created and modified dates come from GETDATE() inside the SQL rather than from
            ' parameters.
            sInsertFieldValues = sInsertFieldValues & "GETDATE(), "
            sInsertFieldList = sInsertFieldList & "[_modified by], "
            sInsertFieldValues = sInsertFieldValues & "@modifiedby, "
            oParameters.Add(New SqlCeParameter("@modifiedby", "" & sUserName))
            sInsertFieldList = sInsertFieldList & "[_modified date], "
            sInsertFieldValues = sInsertFieldValues & "GETDATE(), "

            For i = 0 To MyReader.FieldCount - 1
                sDataType = UCase(MyReader.GetDataTypeName(i))
                sFieldName = MyReader.GetName(i)
                iFieldsize = GetFieldSize(MyReader, i)
                ' ID and any column starting with _ are skipped, so they are set only by the fixed
                ' system values above.
                If UCase(sFieldName) <> "ID" And Left(sFieldName, 1) <> "_" Then
                    If sDataType = "BIT" Then
                        ' An unchecked checkbox is not posted at all, so a missing value means
                        ' False here and any posted value, even an empty one, means True.
                        If IsNothing(request.Form(sFieldName)) = True Then
                            oFieldValue = False
                        Else
                            oFieldValue = True
                        End If
                    ElseIf sDataType = "BIGINT" Then
                        ' Numeric text is passed as a string parameter, and anything else,
                        ' including empty, stores NULL.
                        If IsNumeric(request.Form(sFieldName)) = True Then
                            oFieldValue = "" & request.Form(sFieldName)
                        Else
                            oFieldValue = DBNull.Value
                        End If
                    ElseIf sDataType = "DATETIME" Then
                        If IsDate(request.Form(sFieldName)) = True Then
                            ' On an add, the posted date is parsed with the current culture and
                            ' passed as yyyyMMdd text, so any time part is dropped.
                            oFieldValue = CDate(request.Form(sFieldName)).ToString("yyyyMMdd")
                        Else
                            oFieldValue = DBNull.Value
                        End If
                    Else

                        sFieldValue = "" & (request.Form(sFieldName))

                        'Truncate size of value if maximum is exceeded
                        If sDataType = "NVARCHAR" And Len(sFieldValue) > 250 Then
                            sFieldValue = Left(sFieldValue, 250)
                        End If

                        oFieldValue = sFieldValue

                    End If

                    sInsertFieldList = sInsertFieldList & "[" & sFieldName & "], "
                    ' Parameters are named @f plus the column index, such as @f3, so names stay
                    ' unique and match the placeholder in the statement.
                    sInsertFieldValues = sInsertFieldValues & "@f" & i & ", "
                    oParameters.Add(New SqlCeParameter("@f" & i, oFieldValue))
                End If

            Next

            ' Each entry ends with ", ", so the last two characters are removed; for example,
            ' [ID], [x],  becomes [ID], [x].
            If Right(sInsertFieldList, 2) = ", " Then
                sInsertFieldList = Left(sInsertFieldList, Len(sInsertFieldList) - 2)
                sInsertFieldValues = Left(sInsertFieldValues, Len(sInsertFieldValues) - 2)
            End If

            ' INSERT INTO [t] (columns) SELECT values uses a SELECT with no FROM to supply the
            ' single row, which allows GETDATE() calls alongside parameters.
            sSQL = sSQL & sInsertFieldList & ") SELECT " & sInsertFieldValues
            sState = "ADD"

        Else
            'Update record 

            sSQL = "UPDATE [" & sDatasetTable & "] SET "

            'Save modified by and date in all cases
            sSQL = sSQL & "[_modified by] = @modifiedby, "
            ' Modifier and modified date are stamped on each update, even if no other column
            ' changes.
            oParameters.Add(New SqlCeParameter("@modifiedby", "" & sUserName))
            sSQL = sSQL & "[_modified date] = GETDATE(), "

            For i = 0 To MyReader.FieldCount - 1

                sDataType = UCase(MyReader.GetDataTypeName(i))
                sFieldName = MyReader.GetName(i)

                If UCase(sFieldName) <> "ID" And Left(sFieldName, 1) <> "_" Then

                    If sDataType = "BIT" Then
                        ' On an update, a missing or empty posted value means False and any other
                        ' posted value means True.
                        If request.Form(sFieldName) = "" Then
                            oFieldValue = False
                        Else
                            oFieldValue = True
                        End If
                    ElseIf sDataType = "BIGINT" Then
                        If IsNumeric(request.Form(sFieldName)) = True Then
                            oFieldValue = "" & request.Form(sFieldName)
                        Else
                            oFieldValue = DBNull.Value
                        End If
                    ElseIf sDataType = "DATETIME" Then
                        If IsDate(request.Form(sFieldName)) = True Then
                            ' On an update, the posted date text is passed unchanged for the
                            ' database to convert.
                            oFieldValue = "" & request.Form(sFieldName)
                        Else
                            oFieldValue = DBNull.Value
                        End If
                    Else

                        sFieldValue = "" & (request.Form(sFieldName))

                        'Truncate the value if maximum length is exceeded
                        If sDataType = "NVARCHAR" And Len(sFieldValue) > 250 Then
                            sFieldValue = Left(sFieldValue, 250)
                        End If

                        oFieldValue = sFieldValue

                    End If

                    sSQL = sSQL & "[" & sFieldName & "] = @f" & i & ", "
                    oParameters.Add(New SqlCeParameter("@f" & i, oFieldValue))

                End If

            Next

            ' The fixed modified columns guarantee at least one trailing ", " to remove before the
            ' WHERE clause.
            If Right(sSQL, 2) = ", " Then sSQL = Left(sSQL, Len(sSQL) - 2)

            sSQL = sSQL & " WHERE ID = @id"
            oParameters.Add(New SqlCeParameter("@id", "" & sRecordID))
            sState = "EDIT"

        End If

        'Execute insert or update
        MyReader.Close()
        cmdCommand.Dispose()
        cmdCommand = Nothing

        ' The schema reader was closed first. The collected parameters are then attached to a
        ' fresh command that runs the INSERT or UPDATE.
        cmdCommand = New SqlCeCommand(sSQL, cn)
        For Each oParameter As SqlCeParameter In oParameters
            cmdCommand.Parameters.Add(oParameter)
        Next
        cmdCommand.ExecuteNonQuery()
        cmdCommand.Dispose()
        cmdCommand = Nothing

    End Function

    ''' <summary>
    ''' Returns the value in the schema-table row for the field at schema column index 2.
    ''' </summary>
    Public Function GetFieldSize(ByVal MyReader As SqlCeDataReader, ByVal iFieldIndex As Integer) As Integer
        Dim MyTable As DataTable = MyReader.GetSchemaTable
        Return MyTable.Rows(iFieldIndex).Item(MyTable.Columns(2).Ordinal)
    End Function

    ''' <summary>
    ''' Renders the find view. It fills the find_ controls from the post or query string, builds the
    ''' filtered SQL with BuildDatasetSQL, and repeats the row with id trdataset_find_detail once
    ''' per result with its placeholders filled. Delete and add icons follow the permissions, the
    ''' detail and email tables are hidden, and non-find input values are cleared. It returns an
    ''' error text instead when the row template is missing or the find query fails.
    ''' </summary>
    Public Function InsertSearchResults(ByVal sPageHTML As String, ByVal sPageID As String, ByVal sProjectName As String, ByVal sDatasetTable As String, ByVal sFindQuery As String, ByRef cn As SqlCeConnection, request As HttpRequest, session As HttpSessionState) As String

        Dim sHTML As String
        Dim sDatasetID As String
        Dim bOpenDetailRow As Boolean = False
        Dim cmdCommand As SqlCeCommand
        Dim MyReader As SqlCeDataReader
        Dim j As Integer
        Dim sSQL As String
        Dim sFieldName As String
        Dim sFieldValue As String
        Dim sDataType As String
        Dim sFindRow As String
        Dim sHTMLRows As String
        Dim sList As String
        Dim sFindRowTemp As String
        Dim bCanRead As Boolean
        Dim bCanEdit As Boolean
        Dim bCanDelete As Boolean
        Dim bCanAdd As Boolean

        ' Populate the find html
        sHTML = sPageHTML

        ' Get the find row
        sFindRow = _Page.GetOuterHTML(sHTML, "tr", "trdataset_find_detail")
        If sFindRow = "" Then
            Return "Error: Find detail row with ID 'trDataset_Find_Detail' could not be found."
        End If

        ' Check if the detail table is present
        If _Page.GetTagAttribute(sHTML, 1, "table", "tbldataset_detail", "id") <> "" Then bOpenDetailRow = True

        ' Encode a value that starts with ">"
        sHTML = Replace(sHTML, "value="">", "value=""&gt;", , , CompareMethod.Text)

        ' Get permissions
        bCanAdd = True
        bCanEdit = True
        bCanDelete = True
        bCanRead = True
        GetDatasetPermissions(cn, sDatasetTable, session(sProjectName & "_securitygroup"), bCanAdd, bCanEdit, bCanDelete, bCanRead)
        ' On the find form, a conditional username becomes a hidden value ~name. BuildDatasetSQL
        ' reads a leading ~ as an exact match, so only that user's rows are listed.
        InsertConditionalUsername(sHTML, session(sProjectName & "_username"), session(sProjectName & "_securitygroup"), True)

        ' Add find field values
        sHTML = GetFindValues(sHTML, sFindQuery, request, cn)
        ' GetFindValues returns text starting with Error: when the find query fails, and that text
        ' replaces the whole page.
        If UCase(Left(sHTML, 6)) = "ERROR:" Then
            Return sHTML
        End If

        'Set the default sort value
        sSQL = BuildDatasetSQL(sHTML, sFindQuery, cn)

        'Loop through all rows in the table
        If sSQL <> "" Then

            ' An empty SQL string means no criteria were entered and showall is not TRUE, so the
            ' No Records Found row is shown without querying.
            cmdCommand = New SqlCeCommand(sSQL, cn)

            MyReader = cmdCommand.ExecuteReader()

            Do While MyReader.Read = True

                'Get the ID of the record
                sDatasetID = ""
                ' The id is found by scanning column names, so a query without an ID column still
                ' renders, with empty ids in the links.
                For j = 0 To MyReader.FieldCount - 1
                    If UCase(MyReader.GetName(j)) = "ID" Then sDatasetID = MyReader.Item("id")
                Next

                ' Create the rowHTML
                sFindRowTemp = sFindRow

                For j = 0 To MyReader.FieldCount - 1

                    sDataType = UCase(MyReader.GetDataTypeName(j))
                    sFieldName = MyReader.GetName(j)

                    ' Values are HTML-encoded before they are placed in the row; DBNull becomes
                    ' empty text.
                    sFieldValue = HttpUtility.HtmlEncode("" & MyReader.Item(sFieldName))


                    'Convert date time fields to datestring
                    If UCase(sDataType) = "DATETIME" And IsDate(sFieldValue) Then
                        ' A date-time whose text has a colon or AM/PM shows as short date plus
                        ' h:mmtt; for example, 14:30 shows 2:30PM. Visual Basic's text form of a
                        ' date at exactly midnight has no time part, so such values show the date
                        ' only.
                        If InStr(sFieldValue, ":", CompareMethod.Binary) > 0 Or InStr(sFieldValue, "AM", CompareMethod.Text) > 0 Or InStr(sFieldValue, "PM", CompareMethod.Text) > 0 Then
                            sFieldValue = CDate(sFieldValue).ToString("d") & "&nbsp;" & CDate(sFieldValue).ToString("h:mmtt")
                        Else
                            sFieldValue = CDate(sFieldValue).ToString("d")
                        End If
                    End If

                    ' Get page name if fieldid is pagenamefromid
                    If UCase(sFieldName) = "PAGENAMEFROMID" Then

                        ' Get contents XML
                        sList = _Contents_Functions.GetContentsXML(cn)

                        'Get the page name based on the fieldname
                        sFieldValue = _Contents_Functions.GetXMLPageName(sFieldValue, sList)

                    End If

                    'Build dataset search results
                    If bOpenDetailRow = True Then
                        ' With a detail table on the page, [open:Name] and [image:Name] become
                        ' links that call the client-side EditRecord with the row id. Without one,
                        ' they show the plain value or image.
                        sFindRowTemp = Replace(sFindRowTemp, "[open:" & sFieldName & "]", "<a href=""#"" onclick=""EditRecord('" & sDatasetID & "');return false;"">" & sFieldValue & "</a>", , , CompareMethod.Text)
                        sFindRowTemp = Replace(sFindRowTemp, "[image:" & sFieldName & "]", "<a href=""#"" onclick=""EditRecord('" & sDatasetID & "');return false;""><img src=""" & sFieldValue & """ border=""0""></a>", , , CompareMethod.Text)
                    Else
                        sFindRowTemp = Replace(sFindRowTemp, "[open:" & sFieldName & "]", sFieldValue, , , CompareMethod.Text)
                        sFindRowTemp = Replace(sFindRowTemp, "[image:" & sFieldName & "]", "<img src=""" & sFieldValue & """>", , , CompareMethod.Text)
                    End If

                    sFindRowTemp = Replace(sFindRowTemp, "[link:" & sFieldName & "]", "<a href=""" & sFieldValue & """ target=""_blank"">" & sFieldValue & "</a>", , , CompareMethod.Text)
                    sFindRowTemp = Replace(sFindRowTemp, "[email:" & sFieldName & "]", "<a href=""mailto:" & sFieldValue & """ target=""_blank"">" & sFieldValue & "</a>", , , CompareMethod.Text)
                    ' The bare [Name] placeholder is filled after the prefixed forms, using the
                    ' same encoded value.
                    sFindRowTemp = Replace(sFindRowTemp, "[" & sFieldName & "]", sFieldValue, , , CompareMethod.Text)

                Next

                ' Add delete icon
                If bCanDelete = True Then
                    ' Each row's delete icon calls DeleteRecord with its id, or is hidden with
                    ' visibility:hidden when deleting is not allowed, so the layout keeps its
                    ' space.
                    sFindRowTemp = _Page.SetTagAttribute(sFindRowTemp, "img", "imgDeleteRecord", "onclick", "DeleteRecord('" & sDatasetID & "')")
                Else
                    sFindRowTemp = _Page.SetTagAttribute(sFindRowTemp, "img", "imgDeleteRecord", "style", "visibility:hidden")
                End If

                ' append row
                sHTMLRows = sHTMLRows & sFindRowTemp
            Loop

            MyReader.Close()
            cmdCommand.Dispose()

        Else
            ' Only reached when BuildDatasetSQL returned no SQL; a query that runs but returns no
            ' rows leaves the list empty instead.
            sHTMLRows = "<tr><td class=""DatasetFind_Detail""><font color=""#B6B3B3"">No Records Found...</font></td></tr>"
        End If

        ' Set the add dateset record text
        If bCanAdd = True Then
            ' The add icon gets its handler only when adding is allowed.
            sHTML = _Page.SetTagAttribute(sHTML, "img", "imgAddDatasetRecord", "onclick", "AddRecord()")
        Else
            sHTML = _Page.SetTagAttribute(sHTML, "img", "imgAddDatasetRecord", "style", "visibility:hidden")
        End If

        ' Replace the rows
        sHTML = Replace(sHTML, sFindRow, sHTMLRows, , , CompareMethod.Text)

        ' Hide the detail table if it is present
        sHTML = _Page.SetTagAttribute(sHTML, "table", "tbldataset_detail", "style", "display:none")

        'Hide the email on add table if it is present
        sHTML = _Page.SetTagAttribute(sHTML, "table", "tblOnAddEmail", "style", "display:none")
        sHTML = _Page.SetTagAttribute(sHTML, "table", "tblOnEditEmail", "style", "display:none")
        sHTML = _Page.SetTagAttribute(sHTML, "table", "tblOnDeleteEmail", "style", "display:none")

        'Return results
        ClearDefaultValues(sHTML)
        ' The ClearDefaultValues call above blanks each input value except the find_ boxes and
        ' btnsearch, so the search boxes keep their criteria.
        Return sHTML

    End Function

    ''' <summary>
    ''' Finds tables whose id starts with tbldataset_summary and replaces each one, through the
    ''' first &lt;/table&gt; after it, with GetDatasetSummary's output. The detail table's
    ''' datasource and the parent record id are passed along for the child links.
    ''' </summary>
    Public Function InsertDatasetSummaries(ByVal sPageHTML As String, ByRef cn As SqlCeConnection, request As HttpRequest, ByVal sPageID As String, sDatasetRecordID As String) As String

        Dim sHTML As String
        Dim pos As Integer
        Dim sTag As String
        Dim sSummary As String
        Dim endtable As Integer
        Dim i As Integer
        Dim sDetailDataSource As String = _Page.GetTagAttribute(sPageHTML, 1, "table", "tbldataset_detail", "datasource")

        'Loop through html looking for datasetsummary tag
        sHTML = sPageHTML
        pos = InStr(sHTML, "<table", CompareMethod.Text)


        Do While pos <> 0

            ' Loop guard
            i = i + 1
            ' The guard counts every <table tag examined, summary or not, so only the first 50
            ' tables in the page are considered.
            If i > 50 Then Exit Do

            ' Get the table id
            sTag = _Page.GetTagAttribute(sHTML, pos, "table", "", "id")
            If UCase(Left(sTag, 18)) = "TBLDATASET_SUMMARY" Then

                'find the end table
                endtable = InStr(pos, sHTML, "</table>", CompareMethod.Text)
                If endtable > 0 Then

                    ' 8 is the length of </table>. For example, a table starting at 101 with
                    ' </table> at 300 takes 300-101+8=207 characters, ending at character 307.
                    sSummary = Mid(sHTML, pos, endtable - pos + 8)

                    'Clean up the summary and insert into dataset
                    sSummary = GetDatasetSummary(sSummary, cn, request, sPageID, sDatasetRecordID, sDetailDataSource)

                    'Add back into html
                    sHTML = Mid(sHTML, 1, pos - 1) & sSummary & Mid(sHTML, endtable + 8)

                End If

            End If

            ' Searching from pos+1 continues after the table just handled, in the updated text.
            pos = InStr(pos + 1, sHTML, "<table", CompareMethod.Text)

        Loop

        Return sHTML

    End Function

    ''' <summary>
    ''' Renders one summary list. The query comes from the table's sqlquery attribute or its
    ''' datasource, and is filtered by _parentid when a parent record id is given and the query has
    ''' no " where ". The first tr is the row template, repeated per row with placeholders filled,
    ''' with optional delete links and an add footer. Any runtime error sets bHasError and resumes;
    ''' a failed query yields an error message in place of the table.
    ''' </summary>
    Public Function GetDatasetSummary(ByVal sRawSummary As String, ByRef cn As SqlCeConnection, request As HttpRequest, ByVal sPageID As String, sDatasetRecordID As String, sDetailDataSource As String) As String

        Dim MyReader As SqlCeDataReader
        Dim cmdCommand As SqlCeCommand
        Dim sHTML As String
        Dim sSQL As String
        Dim sFieldValue As String
        Dim sDataType As String
        Dim sDeleteRecord As String
        Dim sSummaryTD As String
        Dim sSummary As String
        Dim sTable As String
        Dim sFieldName As String
        Dim i As Integer
        Dim bAllowAdd As Boolean
        Dim bAllowDelete As Boolean
        Dim pos As Integer
        Dim sSummaryHTML As String = sRawSummary
        Dim bHasError As Boolean
        Dim sRowClass As String
        Dim sID As String
        Dim sOpenPage As String

        On Error GoTo errHandler

        'get table
        sTable = _Page.GetTagAttribute(sSummaryHTML, 1, "table", "", "sqlquery")

        'use the datasource if no query is specified
        If sTable = "" Then
            sTable = _Page.GetTagAttribute(sSummaryHTML, 1, "table", "", "datasource")
            ' A datasource without select text becomes select * from [name], and one that already
            ' contains "select " is used as a query as it stands.
            If InStr(sTable, "select ", CompareMethod.Text) = 0 And sTable <> "" Then
                sTable = "select * from [" & sTable & "]"
            End If
        End If

        'replace inequalities if necessary
        sTable = Replace(sTable, "›", ">", , , CompareMethod.Text)
        ' Angle brackets may be stored in the attribute as single guillemets or their entities;
        ' they are turned back into > and <, so where qty › 5 becomes where qty > 5.
        sTable = Replace(sTable, "&rsaquo;", ">", , , CompareMethod.Text)
        sTable = Replace(sTable, "‹", "<", , , CompareMethod.Text)
        sTable = Replace(sTable, "&lsaquo;", "<", , , CompareMethod.Text)


        'exit if no table specified
        If sTable = "" Then
            sHTML = "Error: Dataset Summary 'SQLQuery' property not set."
            Return sHTML
        End If

        sSQL = sTable

        'If return record parent is specified, insert a where clause in the sql query
        If sDatasetRecordID <> "" And InStr(sSQL, " where ", CompareMethod.Text) = 0 Then
            ' The parent filter is added only when the query has no " where " with spaces on both
            ' sides, in any case. The parameter below is added under the same test on the same
            ' text, so the placeholder and the parameter stay paired.
            sSQL = sSQL & " where [_parentid] = @parentid"
        End If

        'get openpage property
        sOpenPage = _Page.GetTagAttribute(sSummaryHTML, 1, "table", "", "openpage")
        sOpenPage = Replace(sOpenPage, "&amp;", "&", , , CompareMethod.Text)

        'get add and delete properties
        If UCase(_Page.GetTagAttribute(sSummaryHTML, 1, "table", "", "allowadd")) = "FALSE" Or _Page.GetTagAttribute(sSummaryHTML, 1, "table", "", "allowadd") = "" Then
            ' A missing allowadd or allowdelete attribute, or FALSE in any case, turns the feature
            ' off; any other text, such as yes, turns it on.
            bAllowAdd = False
        Else
            bAllowAdd = True
        End If

        If UCase(_Page.GetTagAttribute(sSummaryHTML, 1, "table", "", "allowdelete")) = "FALSE" Or _Page.GetTagAttribute(sSummaryHTML, 1, "table", "", "allowdelete") = "" Then
            bAllowDelete = False
        Else
            bAllowDelete = True
        End If

        ' Begin processing html
        cmdCommand = New SqlCeCommand(sSQL, cn)
        If sDatasetRecordID <> "" And InStr(sTable, " where ", CompareMethod.Text) = 0 Then
            cmdCommand.Parameters.AddWithValue("@parentid", sDatasetRecordID)
        End If
        MyReader = cmdCommand.ExecuteReader()


        'Return error if command cannot be executed
        If bHasError = True Then
            ' bHasError can only be set by this point if the query or its setup failed, so the
            ' table is replaced by the error text showing the SQL.
            sSummaryHTML = "Error: SQL statement not valid: '" & sSQL & "'"
        Else

            ' The row template is the tr that GetOuterHTML returns for an empty id; it is later
            ' replaced by all rendered rows.
            sSummaryTD = _Page.GetOuterHTML(sSummaryHTML, "tr", "")

            ' Loop through records
            Dim bOddRecord As Boolean = True
            Do While MyReader.Read = True

                'get the first row
                sHTML = sSummaryTD
                ' Each summary row is expected to have an id column, which goes into the open,
                ' image and delete links.
                sID = "" & MyReader("id")
                For i = 0 To MyReader.FieldCount - 1
                    sDataType = UCase(MyReader.GetDataTypeName(i))
                    sFieldName = MyReader.GetName(i)
                    sFieldValue = "" & MyReader.Item(sFieldName)
                    sHTML = Replace(sHTML, "[link:" & sFieldName & "]", "<a href=""" & sFieldValue & """ target=""_blank"">" & sFieldValue & "</a>", , , CompareMethod.Text)
                    sHTML = Replace(sHTML, "[email:" & sFieldName & "]", "<a href=""mailto:" & sFieldValue & """ target=""_blank"">" & sFieldValue & "</a>", , , CompareMethod.Text)
                    ' Open and image links go to the openpage with parentdatasource,
                    ' returnrecordid and returnpageid. SaveRecord uses the first two to fill
                    ' _ParentID and _ParentTable, and ProcessDataSet uses returnpageid to come
                    ' back to this page.
                    sHTML = Replace(sHTML, "[image:" & sFieldName & "]", "<a href=""default.aspx?pageid=" & sOpenPage & "&parentdatasource=" & sDetailDataSource & "&returnrecordid=" & sDatasetRecordID & "&returnpageid=" & sPageID & "&datasetaction=edit&datasetid=" & sID & """><img src=""" & sFieldValue & """ border=""0""></a>", , , CompareMethod.Text)
                    If (sOpenPage & "") = "" Then
                        sHTML = Replace(sHTML, "[open:" & sFieldName & "]", sFieldValue, , , CompareMethod.Text)
                    Else
                        sHTML = Replace(sHTML, "[open:" & sFieldName & "]", "<a href=""default.aspx?pageid=" & sOpenPage & "&parentdatasource=" & sDetailDataSource & "&returnrecordid=" & sDatasetRecordID & "&returnpageid=" & sPageID & "&datasetaction=edit&datasetid=" & sID & """>" & sFieldValue & "</a>", , , CompareMethod.Text)
                    End If

                    sHTML = Replace(sHTML, "[" & sFieldName & "]", sFieldValue, , , CompareMethod.Text)
                Next

                'Add the delete image
                If bAllowDelete = True Then
                    ' The delete image goes just after the > of the first <td in the row. For
                    ' <tr><td>x, <td is at 5 and > at 8, so Insert at 8 places it before x.
                    pos = InStr(sHTML, "<td", CompareMethod.Text)
                    pos = InStr(pos, sHTML, ">", CompareMethod.Text)
                    If sOpenPage = "" Then
                        sDeleteRecord = "<img src=""../_engine/images/dataset_delete.gif"" style=""cursor:pointer"" align=""left"" alt=""Delete Record"" border=""0"" onclick=""alert('Please set the property OpenPage');""></a>"
                    Else
                        ' The delete link opens the openpage with datasetaction=delete after a
                        ' confirm dialog, and returns here through returnpageid.
                        sDeleteRecord = "<a href=""default.aspx?pageid=" & sOpenPage & "&returnrecordid=" & sDatasetRecordID & "&returnpageid=" & sPageID & "&datasetaction=delete&datasetid=" & sID & """ onclick=""return confirm('Are you sure you want to delete?')""><img src=""../_engine/images/dataset_delete.gif"" style=""cursor:pointer"" align=""left"" alt=""Delete Record"" border=""0""></a>"
                    End If
                    sHTML = sHTML.Insert(pos, sDeleteRecord)
                End If


                'Set the row class
                If sRowClass = "DatasetSummary_Live_OddRow" Then
                    sRowClass = "DatasetSummary_Live_EvenRow"
                Else
                    sRowClass = "DatasetSummary_Live_OddRow"
                End If

                ' Only exact <tr> tags without attributes in the row receive the class.
                sHTML = Replace(sHTML, "<tr>", "<tr class=""" & sRowClass & """>", , , CompareMethod.Text)


                'Add html to summary
                sSummary = sSummary & sHTML
            Loop

            'add the footer
            If bAllowAdd = True Then
                ' A parent id of new means the parent is not saved yet, so the add icon only shows
                ' an alert.
                If sDatasetRecordID = "new" Then
                    sDeleteRecord = "<img src=""../_engine/images/datasetsummary_add.png"" border=""0"" style=""cursor:pointer"" onclick=""alert('The record must be saved before items can be added to this list.');"">"
                Else
                    sDeleteRecord = "<a href=""default.aspx?pageid=" & sOpenPage & "&returnrecordid=" & sDatasetRecordID & "&parentdatasource=" & sDetailDataSource & "&returnpageid=" & sPageID & "&datasetaction=add""><img src=""../_engine/images/datasetsummary_add.png"" border=""0""></a>"
                End If
                sSummary = sSummary & "<tr><td class=""DatasetSummary_Live_Footer"" align=""right"">" & sDeleteRecord & "</td></tr>"
            End If

            ' Add the summary html
            sSummaryHTML = Replace(sSummaryHTML, sSummaryTD, sSummary, , , CompareMethod.Text)

            ' Change style settings for live dataset summary
            sSummaryHTML = Replace(sSummaryHTML, "DatasetSummary_Edit", "DatasetSummary_Live", , , CompareMethod.Text)
        End If

        MyReader.Close()
        cmdCommand.Dispose()
        cmdCommand = Nothing


        Return sSummaryHTML

errHandler:

        ' Every error in the function, not only the query, sets the flag and resumes at the next
        ' statement. The flag is tested only right after ExecuteReader.
        bHasError = True
        Resume Next

    End Function

    ''' <summary>
    ''' Overwrites the four ByRef flags from the Add, edit, delete and find columns of the first
    ''' _DatasetSecurity row that matches both group and dataset. With no row, the caller's values
    ''' stay as they are.
    ''' </summary>
    Public Sub GetDatasetPermissions(ByRef cn As SqlCeConnection, ByVal sDatasetTable As String, ByVal sSecurityGroup As String, ByRef bCanAdd As Boolean, ByRef bCanEdit As Boolean, ByRef bCanDelete As Boolean, ByRef bCanFind As Boolean)

        Dim cmdPageProperties As SqlCeCommand
        Dim MyReader As SqlCeDataReader
        Dim sSQL As String

        sSQL = "Select * from [_DatasetSecurity] where [security group]=@securitygroup and dataset=@dataset"
        cmdPageProperties = New SqlCeCommand(sSQL, cn)
        cmdPageProperties.Parameters.AddWithValue("@securitygroup", "" & sSecurityGroup)
        cmdPageProperties.Parameters.AddWithValue("@dataset", "" & sDatasetTable)
        MyReader = cmdPageProperties.ExecuteReader()

        If MyReader.Read = True Then
            bCanAdd = MyReader("Add")
            bCanEdit = MyReader("edit")
            bCanDelete = MyReader("delete")
            bCanFind = MyReader("find")
        End If

        MyReader.Close()
        cmdPageProperties.Dispose()

    End Sub

    ''' <summary>
    ''' Fills the find_&lt;column&gt; controls for each column of the find query. Values come from
    ''' the posted find form or from query string values named after the column. On a post, text
    ''' find inputs are blanked first. It returns an error text when the query fails with error 5.
    ''' </summary>
    Public Function GetFindValues(ByVal sPageHTML As String, ByVal sFindQuery As String, request As HttpRequest, ByRef cn As SqlCeConnection) As String

        Dim sHTML As String
        Dim i As Integer
        Dim cmdCommand As SqlCeCommand
        Dim MyReader As SqlCeDataReader
        Dim sFieldName As String
        Dim sDataType As String
        Dim sFindValue As String

        'Add default (returned) find values
        sHTML = sPageHTML

        'Get a result from the database
        On Error GoTo errHandler
        Dim sql As String = sFindQuery
        cmdCommand = New SqlCeCommand(sql, cn)
        MyReader = cmdCommand.ExecuteReader()

        For i = 0 To MyReader.FieldCount - 1

            sDataType = UCase(MyReader.GetDataTypeName(i))
            sFieldName = MyReader.GetName(i)

            ' On any post, find inputs for columns other than _created by, DATETIME and BIGINT are
            ' blanked before the posted value is applied. An empty posted value therefore leaves
            ' them empty, while those three kinds keep their template default.
            If request.Form.Count > 0 And UCase(sFieldName) <> "_CREATED BY" And UCase(sDataType) <> "DATETIME" And UCase(sDataType) <> "BIGINT" Then
                sHTML = _Page.SetTagAttribute(sHTML, "input", "find_" & sFieldName, "value", "")
            End If

            ' Set the FORM value
            sFindValue = request.Form("find_" & sFieldName)
            ' < and > are entity-encoded before going into the value attribute, and
            ' BuildDatasetSQL decodes them again; >5 is stored as &gt;5.
            sFindValue = Replace(sFindValue, "<", "&lt;")
            sFindValue = Replace(sFindValue, ">", "&gt;")

            ' Set the Query value
            If sFindValue = "" Then sFindValue = request.QueryString(sFieldName)
            If sFindValue = "" Then
                If Left(sFieldName, 1) = "_" Then
                    sFindValue = request.QueryString(Mid(sFieldName, 2))
                End If
            End If

            If sFindValue <> "" Then
                ' A find select gets the matching option selected, and an input gets its value
                ' attribute set.
                If _Page.GetTagAttribute(sHTML, 1, "select", "find_" & sFieldName, "id") <> "" Then
                    sHTML = SelectListItem(sHTML, "find_" & sFieldName, sFindValue)
                Else
                    sHTML = _Page.SetTagAttribute(sHTML, "input", "find_" & sFieldName, "value", sFindValue)
                End If
            End If

        Next

        MyReader.Close()
        cmdCommand.Dispose()

        Return sHTML

errHandler:

        ' Only error 5 produces the error text, which shows the query and the description. Other
        ' errors leave the handler with the function's default Nothing.
        If Err.Number = 5 Then
            Return "Error: The following SQL Query produced an error """ & sFindQuery & """<br><br>" & Err.Description & " (" & Err.Number & "). "
        End If

    End Function

    ''' <summary>
    ''' Finds the previous and next record ids by running the same filtered query as the find view,
    ''' plus a _parentid filter for child records, and scanning for the current id. It fills
    ''' [previous record] and [next record] with links calling the client-side EditRecord, or plain
    ''' text at either end. For rows A, B and C with B current, previous is A and next is C.
    ''' </summary>
    Public Function GetPrevNextLinks(ByVal sPageHTML As String, ByVal sRecordID As String, ByVal sParentRecordID As String, ByVal sFindQuery As String, request As HttpRequest, ByRef cn As SqlCeConnection) As String

        Dim sHTML As String
        Dim cmdCommand As SqlCeCommand
        Dim MyReader As SqlCeDataReader
        Dim sNextID, sLastID As String
        Dim sSQL As String

        ' populate the new record html
        sHTML = sPageHTML

        'create sql script
        sSQL = BuildDatasetSQL(sHTML, sFindQuery, cn)
        If sParentRecordID <> "" And sSQL <> "" Then
            ' The parent filter is joined with and or where depending on whether the SQL already
            ' contains " where ".
            If InStr(sSQL, " where ", CompareMethod.Text) > 0 Then
                sSQL = sSQL & " and [_parentid] = @parentid"
            Else
                sSQL = sSQL & " where [_parentid] = @parentid"
            End If
        End If

        ' check for results
        If sSQL <> "" Then

            cmdCommand = New SqlCeCommand(sSQL, cn)
            If sParentRecordID <> "" Then
                cmdCommand.Parameters.AddWithValue("@parentid", sParentRecordID)
            End If
            MyReader = cmdCommand.ExecuteReader()

            Do While MyReader.Read = True

                ' Ids are compared as text, case-insensitively.
                If UCase(sRecordID) = UCase(MyReader("id")) Then

                    'get the  next record
                    If MyReader.Read = True Then
                        sNextID = MyReader("id")
                    End If

                    ' GoTo leaves the loop once the current row and the row after it are read. If
                    ' the current id is not in the result, the loop ends with sLastID on the final
                    ' row and no next id.
                    GoTo CheckExit

                End If

                sLastID = MyReader("id")

            Loop

        End If

CheckExit:

        ' When no SQL was built, no reader was created, so the reader is closed only if it exists.
        If MyReader IsNot Nothing Then
            MyReader.Close()
            cmdCommand.Dispose()
        End If

        'Add prev and next links
        If sLastID = "" Then
            ' With no neighbour, the placeholder shows plain text instead of a link.
            sHTML = Replace(sHTML, "[previous record]", "Previous", , , CompareMethod.Text)
        Else
            sHTML = Replace(sHTML, "[previous record]", "<a href=""#"" onclick=""EditRecord('" & sLastID & "');return false;"">Previous</a>", , , CompareMethod.Text)
        End If
        If sNextID = "" Then
            sHTML = Replace(sHTML, "[next record]", "Next", , , CompareMethod.Text)
        Else
            sHTML = Replace(sHTML, "[next record]", "<a href=""#"" onclick=""EditRecord('" & sNextID & "');return false;"">Next</a>", , , CompareMethod.Text)
        End If

        Return sHTML

    End Function

    ''' <summary>
    ''' For each column of the dataset table, it writes the posted value, or failing that the query
    ''' string value, into the matching select, textarea or input. A redisplayed form thus shows
    ''' what the user entered.
    ''' </summary>
    Public Function GetDetailValues(ByVal sPageHTML As String, ByVal sDatasetTable As String, request As HttpRequest, ByRef cn As SqlCeConnection) As String

        Dim sHTML As String
        Dim sFieldName As String
        Dim sDataType As String
        Dim cmdCommand As SqlCeCommand
        Dim MyReader As SqlCeDataReader
        Dim k As Integer
        Dim sEditFieldValue As String
        Dim sSQL As String

        sHTML = sPageHTML

        'Get a record from database and add values to form
        sSQL = "Select * from [" & sDatasetTable & "]"
        cmdCommand = New SqlCeCommand(sSQL, cn)
        MyReader = cmdCommand.ExecuteReader()

        'insert values into form
        For k = 0 To MyReader.FieldCount - 1

            sDataType = UCase(MyReader.GetDataTypeName(k))
            sFieldName = MyReader.GetName(k)

            'Set field value if passed in the form 
            sEditFieldValue = request.Form(sFieldName)
            ' The query string fallback lets a link prefill a form; for example, ?Status=Open sets
            ' the Status control.
            If sEditFieldValue = "" Then sEditFieldValue = request.QueryString(sFieldName)

            ' Set the value in the HTML
            If _Page.GetTagAttribute(sHTML, 1, "select", sFieldName, "id") <> "" Then
                sHTML = SelectListItem(sHTML, sFieldName, sEditFieldValue)
            ElseIf _Page.GetTagAttribute(sHTML, 1, "textarea", sFieldName, "id") <> "" Then
                sHTML = _Page.SetInnerHTML(sHTML, "textarea", sFieldName, sEditFieldValue)
            ElseIf _Page.GetTagAttribute(sHTML, 1, "input", sFieldName, "id") <> "" Then
                sHTML = _Page.SetTagAttribute(sHTML, "input", sFieldName, "value", sEditFieldValue)
                ' A checked checkbox without a value attribute posts on, so that value also marks
                ' the input as checked.
                If UCase(sEditFieldValue) = "ON" Then
                    sHTML = _Page.SetTagAttribute(sHTML, "input", sFieldName, "checked", "true")
                End If
            End If

        Next

        'close the reader
        MyReader.Close()
        cmdCommand.Dispose()

        Return sHTML

    End Function

    ''' <summary>
    ''' Clears every &lt;option selected marker in the select with this id and marks the option
    ''' whose exact markup is &lt;option&gt;value&lt;/option&gt;, matched case-insensitively. A
    ''' value with no such option leaves nothing selected.
    ''' </summary>
    Public Function SelectListItem(ByVal sPageHTML As String, ByVal sFieldName As String, ByVal sFieldValue As String) As String
        Dim sHTML As String = sPageHTML
        Dim sSelect As String = _Page.GetOuterHTML(sHTML, "select", sFieldName)
        sSelect = Replace(sSelect, "<option selected", "<option", , , CompareMethod.Text)
        sSelect = Replace(sSelect, "<option>" & sFieldValue & "</option>", "<option selected>" & sFieldValue & "</option>", , , CompareMethod.Text)
        sHTML = _Page.ReplaceTag(sHTML, "select", sFieldName, sSelect, False)
        Return sHTML
    End Function

    ''' <summary>
    ''' Turns the find form into a WHERE clause appended to the find query. It runs the query to
    ''' learn columns and types and reads each find_&lt;column&gt; control's current value from the
    ''' HTML. Dates accept an exact date, a &gt; or &lt; comparison, or a two-sided range joined by
    ''' and. Numbers accept exact or compared values, bits accept TRUE or FALSE, and text accepts *,
    ''' ~exact, NULL, NOT NULL or a substring. It returns empty text when no criteria apply and
    ''' showall is not TRUE.
    ''' </summary>
    Public Function BuildDatasetSQL(sHTML As String, sFindQuery As String, ByRef cn As SqlCeConnection) As String

        Dim sFindSQL As String = Nothing
        Dim sSQL As String
        Dim cmdCommand As SqlCeCommand
        Dim MyReader As SqlCeDataReader
        Dim fColumn_Name As String
        Dim sFieldValueReader As String
        Dim sDataType As String
        Dim i As Integer
        Dim iSplitPos As Integer
        Dim sSortColumn As String
        Dim sDateSortColumn As String = Nothing
        Dim sDateEndLimit As String


        'Check to see if a default sort has been applied
        sSortColumn = _Page.GetTagAttribute(sHTML, 1, "table", "tbldataset_find", "sortfield")

        'Build the SQL query
        sSQL = sFindQuery

        cmdCommand = New SqlCeCommand(sSQL, cn)
        MyReader = cmdCommand.ExecuteReader()

        'Loop through values passed in form
        For i = 0 To MyReader.FieldCount - 1

            sDataType = UCase(MyReader.GetDataTypeName(i))
            fColumn_Name = MyReader.GetName(i)

            ' Set the default sort column
            If UCase(sSortColumn) = UCase(fColumn_Name) Then sDateSortColumn = fColumn_Name

            ' Get incoming values
            If _Page.GetTagAttribute(sHTML, 1, "select", "find_" & fColumn_Name, "id") <> "" Then
                ' Values come from the HTML after GetFindValues has filled it, not from the
                ' request directly.
                sFieldValueReader = GetSelectedListItem(sHTML, "find_" & fColumn_Name)
            Else
                sFieldValueReader = _Page.GetTagAttribute(sHTML, 1, "input", "find_" & fColumn_Name, "value")
            End If

            'Replace the less than and greater than values
            sFieldValueReader = Replace(sFieldValueReader, "&lt;", "<", , , CompareMethod.Text)
            ' These undo the entity encoding that GetFindValues applied to < and >.
            sFieldValueReader = Replace(sFieldValueReader, "&gt;", ">", , , CompareMethod.Text)

            If UCase(sDataType) = "DATETIME" Then

                ' * becomes like '%', which matches every row whose value is not null.
                If sFieldValueReader = "*" Then

                    'all values
                    sFindSQL = sFindSQL & " [" & fColumn_Name & "] like '%' and"

                ElseIf Left(sFieldValueReader, 1) = ">" Or Left(sFieldValueReader, 1) = "<" Then

                    ' check to see if there are two symbols
                    iSplitPos = InStr(sFieldValueReader, "and", CompareMethod.Text)
                    ' A value containing and is split into two limits. For >D1 and <D2, each side
                    ' keeps its symbol, and a parseable date is rewritten as yyyy-MM-dd before the
                    ' conditions are added.
                    If iSplitPos > 0 Then

                        'Get start and end limits
                        sDateEndLimit = Trim(Mid(sFieldValueReader, iSplitPos + 3))
                        If IsDate(Mid(sDateEndLimit, 2)) Then sDateEndLimit = Left(sDateEndLimit, 1) & CDate(Mid(sDateEndLimit, 2)).ToString("yyyy-MM-dd")
                        sFieldValueReader = Trim(Mid(sFieldValueReader, 1, iSplitPos - 1))
                        If IsDate(Mid(sFieldValueReader, 2)) Then sFieldValueReader = Left(sFieldValueReader, 1) & CDate(Mid(sFieldValueReader, 2)).ToString("yyyy-MM-dd")

                        ' A limit containing dateadd goes into the SQL after the column name as
                        ' written.
                        If InStr(sDateEndLimit, "dateadd", CompareMethod.Text) > 0 Then
                            sFindSQL = sFindSQL & " [" & fColumn_Name & "]" & sDateEndLimit & " and"
                        ElseIf IsDate(Right(sDateEndLimit, Len(sDateEndLimit) - 1)) = True Then
                            sFindSQL = sFindSQL & " [" & fColumn_Name & "]" & Left(sDateEndLimit, 1) & "'" & CDate(Right(sDateEndLimit, Len(sDateEndLimit) - 1)) & "' and"
                        End If
                    End If

                    If InStr(sFieldValueReader, "dateadd", CompareMethod.Text) > 0 Then
                        sFieldValueReader = CDate(sFieldValueReader).ToString("yyyyMMdd")
                        sFindSQL = sFindSQL & " [" & fColumn_Name & "]" & sFieldValueReader & " and"
                    ElseIf IsDate(Right(sFieldValueReader, Len(sFieldValueReader) - 1)) = True Then
                        sFindSQL = sFindSQL & " [" & fColumn_Name & "]" & Left(sFieldValueReader, 1) & "'" & CDate(Right(sFieldValueReader, Len(sFieldValueReader) - 1)).ToString("yyyyMMdd") & "' and"
                    End If

                Else
                    ' A plain value that is not a date skips this column; a date becomes an
                    ' equality on yyyyMMdd text.
                    If IsDate(sFieldValueReader) = False Then
                        GoTo NextFieldValue
                    Else
                        sFieldValueReader = CDate(sFieldValueReader).ToString("yyyyMMdd")
                        sFindSQL = sFindSQL & " [" & fColumn_Name & "]='" & sFieldValueReader & "' and"
                    End If
                End If

            ElseIf UCase(sDataType) = "BIGINT" Then

                If sFieldValueReader = "*" Then

                    'all values
                    sFindSQL = sFindSQL & " [" & fColumn_Name & "] like '%' and"

                ElseIf Left(sFieldValueReader, 1) = ">" Or Left(sFieldValueReader, 1) = "<" Then
                    ' A comparison whose number does not parse becomes >999999999; for example,
                    ' >abc gives [col]>999999999.
                    If Not IsNumeric(Right(sFieldValueReader, Len(sFieldValueReader) - 1)) Then sFieldValueReader = ">999999999"
                    sFindSQL = sFindSQL & " [" & fColumn_Name & "]" & Left(sFieldValueReader, 1) & Right(sFieldValueReader, Len(sFieldValueReader) - 1) & " and"
                Else
                    If Not IsNumeric(sFieldValueReader) Then GoTo NextFieldValue
                    ' A bare number becomes an equality, and a non-number skips the column.
                    sFindSQL = sFindSQL & " [" & fColumn_Name & "]=" & sFieldValueReader & " and"
                End If

            ElseIf UCase(sDataType) = "BIT" Then

                ' TRUE matches any non-zero bit and FALSE matches zero; other text adds no
                ' condition.
                If UCase(sFieldValueReader) = "TRUE" Then
                    sFindSQL = sFindSQL & " [" & fColumn_Name & "]<>0 and"
                ElseIf UCase(sFieldValueReader) = "FALSE" Then
                    sFindSQL = sFindSQL & " [" & fColumn_Name & "]=0 and"
                End If

            ElseIf sFieldValueReader <> "" Then

                ' Text columns only get a condition when a value was entered.
                If sFieldValueReader = "*" Then

                    'all values
                    sFindSQL = sFindSQL & " [" & fColumn_Name & "] like '%' and"

                ElseIf Left(sFieldValueReader, 1) = "~" Then 'flag to identify an exact match

                    ' A leading ~ asks for an exact match with single quotes doubled; for example,
                    ' ~it's gives = 'it''s'.
                    sFindSQL = sFindSQL & " [" & fColumn_Name & "] = '" & Replace(Mid(sFieldValueReader, 2), "'", "''") & "' and"

                ElseIf UCase(sFieldValueReader) = "NULL" Then

                    ' NULL and NOT NULL, in any case, test for missing values instead of matching
                    ' text.
                    sFindSQL = sFindSQL & " [" & fColumn_Name & "] is null and"

                ElseIf UCase(sFieldValueReader) = "NOT NULL" Then

                    sFindSQL = sFindSQL & " [" & fColumn_Name & "] is not null and"

                Else
                    'double the double quotes
                    sFieldValueReader = Replace(sFieldValueReader, """", """""")
                    'escape single quotes
                    sFieldValueReader = Replace(sFieldValueReader, "'", "''")
                    ' Any other text is a substring match, with double and single quotes doubled;
                    ' for example, smith gives like '%smith%'.
                    sFindSQL = sFindSQL & " [" & fColumn_Name & "] like '%" & sFieldValueReader & "%' and"
                End If
            End If
NextFieldValue:

        Next

        'create sql from values
        sSQL = ""
        If sFindSQL <> "" Then

            ' Each condition ends with " and", and the last one is cut by four characters; for
            ' example, [a]=1 and [b]=0 and becomes [a]=1 and [b]=0.
            If UCase(Right(sFindSQL, 3)) = "AND" Then sFindSQL = Left(sFindSQL, Len(sFindSQL) - 4)
            ' The collected conditions are appended after the find query with a WHERE keyword.
            sSQL = sFindQuery & " where " & sFindSQL

        ElseIf UCase(_Page.GetTagAttribute(sHTML, 1, "table", "tbldataset_find", "showall")) = "TRUE" Then

            'Display all records
            sSQL = sFindQuery

        End If

        'Add the sort column
        If sDateSortColumn <> "" And sSQL <> "" And InStr(sSQL, "order by", CompareMethod.Text) = 0 Then
            ' The sortfield column is appended only when it names a column of the query and the
            ' SQL has no order by of its own.
            sSQL = sSQL & " ORDER BY [" & sDateSortColumn & "]"
        End If

        MyReader.Close()
        cmdCommand.Dispose()

        'Return the sql
        Return sSQL

    End Function

    ''' <summary>
    ''' Returns the text of the first option marked selected inside the select with this id, or
    ''' Nothing when none is marked. Options with attributes also work; for example, &lt;option
    ''' selected value=1&gt;Open&lt;/option&gt; gives Open.
    ''' </summary>
    Public Function GetSelectedListItem(ByVal sHTML As String, ByVal sFieldName As String) As String

        'Gets the selected list item from a select list
        Dim doc As HtmlAgilityPack.HtmlDocument = New HtmlAgilityPack.HtmlDocument()
        Dim end_value_pos As Integer
        Dim select_value_pos As Integer
        Dim end_option_pos As Integer
        Dim sSelected As String = Nothing

        doc.LoadHtml(sHTML)
        Dim sOuterSelect As String = _Page.GetInnerHTML(sHTML, "select", sFieldName)

        ' Set position values
        select_value_pos = InStr(sOuterSelect, "<option selected", CompareMethod.Text)

        If select_value_pos > 0 Then

            end_value_pos = InStr(select_value_pos + 1, sOuterSelect, ">", CompareMethod.Text)
            end_option_pos = InStr(select_value_pos + 1, sOuterSelect, "</option>", CompareMethod.Text)
            ' For the inner HTML <option>A</option><option selected>B</option>, the marker is at
            ' 19, its > at 35 and </option> at 37, so Mid takes 37-35-1=1 character from 36,
            ' giving B.
            sSelected = Mid(sOuterSelect, end_value_pos + 1, end_option_pos - end_value_pos - 1)

        End If

        Return sSelected

    End Function

    ''' <summary>
    ''' Builds and runs a CREATE TABLE from the form controls. Inputs other than find_, hidden,
    ''' submit and button are typed by their type attribute, textareas become memo and selects
    ''' become list. Fixed ID and parent columns and four created/modified columns are added. For a
    ''' table named manage_users that has username, full name, password and security group columns,
    ''' it also records the table as the users dataset in _Properties and in session.
    ''' </summary>
    Public Sub CreateDatasetTable(ByRef cn As SqlCeConnection, ByVal sHTML As String, ByVal sDatasetTable As String, sProjectName As String, session As HttpSessionState)

        'Creates a data table based on the field and their associated type
        Dim i As Integer
        Dim k As Integer
        Dim sSQL As String
        Dim cmdSQL As SqlCeCommand
        ' Both arrays start with one unused slot 0; the column loop below starts at 1.
        Dim sFields(0) As String
        Dim sTypes(0) As String
        Dim sID As String
        Dim sType As String
        Dim sFieldType As String

        'Build the SQL
        i = InStr(sHTML, "<input", CompareMethod.Text)
        Do While i <> 0
            sID = _Page.GetTagAttribute(sHTML, i, "input", "", "ID")
            If sID <> "" And UCase(Left(sID, 5)) <> "FIND_" Then

                'get the type
                sType = _Page.GetTagAttribute(sHTML, i, "input", sID, "Type")
                ' A control without a type attribute is treated as text and becomes nVARCHAR(255).
                If sType = "" Then sType = "text"
                If UCase(sType) <> "HIDDEN" And UCase(sType) <> "SUBMIT" And UCase(sType) <> "BUTTON" Then

                    'resize field names and types
                    k = UBound(sFields) + 1
                    ReDim Preserve sFields(k)
                    ReDim Preserve sTypes(k)

                    'Add field name and value
                    sFields(k) = sID
                    sTypes(k) = sType

                End If
            End If
            i = InStr(i + 1, sHTML, "<input", CompareMethod.Text)
        Loop

        'Build the SQL
        i = InStr(sHTML, "<textarea", CompareMethod.Text)
        Do While i <> 0
            sID = _Page.GetTagAttribute(sHTML, i, "textarea", "", "ID")
            If sID <> "" And UCase(Left(sID, 5)) <> "FIND_" Then

                'resize field names and types
                k = UBound(sFields) + 1
                ReDim Preserve sFields(k)
                ReDim Preserve sTypes(k)

                'Add field name and value
                sFields(k) = sID
                sTypes(k) = "memo"

            End If
            i = InStr(i + 1, sHTML, "<textarea", CompareMethod.Text)
        Loop

        'Build the SQL
        i = InStr(sHTML, "<select", CompareMethod.Text)
        Do While i <> 0
            sID = _Page.GetTagAttribute(sHTML, i, "select", "", "ID")
            If sID <> "" And UCase(Left(sID, 5)) <> "FIND_" Then

                'resize field names and types
                k = UBound(sFields) + 1
                ReDim Preserve sFields(k)
                ReDim Preserve sTypes(k)

                'Add field name and value
                sFields(k) = sID
                sTypes(k) = "list"

            End If
            i = InStr(i + 1, sHTML, "<select", CompareMethod.Text)
        Loop

        'add the created by and date etc
        k = UBound(sFields) + 1
        ' The four audit columns follow the form fields; for example, fields in slots 1 to 3 give
        ' k=4 and slots 4 to 7.
        ReDim Preserve sFields(k + 3)
        ReDim Preserve sTypes(k + 3)
        sFields(k) = "_Created By"
        sTypes(k) = "text"
        sFields(k + 1) = "_Created Date"
        sTypes(k + 1) = "date"
        sFields(k + 2) = "_Modified By"
        sTypes(k + 2) = "text"
        sFields(k + 3) = "_Modified Date"
        sTypes(k + 3) = "date"

        'create the new SQL table
        sSQL = "CREATE TABLE [" & sDatasetTable & "] ("
        ' ID, _ParentID and _ParentTable are fixed nvarchar(50) columns written ahead of the form
        ' fields.
        sSQL = sSQL & "ID nvarchar(50), _ParentID nvarchar(50), _ParentTable nvarchar(50), "

        For i = 1 To UBound(sFields)

            sID = sFields(i)
            sType = sTypes(i)
            ' A field whose bracketed name already appears in the SQL, compared
            ' case-insensitively, is skipped, so repeated ids create one column. Blank ids are
            ' skipped too.
            If InStr(sSQL, "[" & sID & "]", CompareMethod.Text) = 0 And Trim(sID) <> "" Then
                ' Type mapping: memo to nTEXT, list to nVARCHAR(255), checkbox to BIT, number to
                ' FLOAT, date and datex to DATETIME, and anything else to nVARCHAR(255).
                ' EditRecord and SaveRecord give NTEXT, BIT and DATETIME their own handling.
                If sType = "memo" Then
                    sFieldType = "nTEXT"
                ElseIf sType = "list" Then
                    sFieldType = "nVARCHAR(255)"
                ElseIf sType = "checkbox" Then
                    sFieldType = "BIT"
                ElseIf sType = "number" Then
                    sFieldType = "FLOAT"
                ElseIf sType = "date" Or sType = "datex" Then
                    sFieldType = "DATETIME"
                Else
                    sFieldType = "nVARCHAR(255)"
                End If
                sSQL = sSQL & "[" & sID & "] " & sFieldType & ", "
            End If
        Next

        ' Removes the trailing ", " left by the last column before the closing parenthesis.
        sSQL = Left(sSQL, Len(sSQL) - 2)
        sSQL = sSQL & ")"

        'Execute the command
        cmdSQL = New SqlCeCommand(sSQL, cn)
        cmdSQL.ExecuteNonQuery()

        ' Check to see if the dataset is the users table
        If UCase(sDatasetTable) = "MANAGE_USERS" Then
            ' Registration needs all four account columns in the generated SQL.
            If InStr(sSQL, "[username]", CompareMethod.Text) > 0 And InStr(sSQL, "[Full Name]", CompareMethod.Text) > 0 And InStr(sSQL, "[Password]", CompareMethod.Text) > 0 And InStr(sSQL, "[Security Group]", CompareMethod.Text) > 0 Then
                ' The old users dataset property row is deleted before the new one is inserted, so
                ' only the new row holds the property.
                sSQL = "Delete from [_Properties] where [property]='users dataset'"
                cmdSQL = New SqlCeCommand(sSQL, cn)
                cmdSQL.ExecuteNonQuery()
                sSQL = "INSERT INTO [_Properties] ([property],[value]) SELECT 'users dataset', 'manage_users'"
                cmdSQL = New SqlCeCommand(sSQL, cn)
                cmdSQL.ExecuteNonQuery()

                'update session property
                session(sProjectName & "_prop_UsersDataset") = "manage_users"

            End If
        End If

        'close connections
        cmdSQL.Dispose()
        cmdSQL = Nothing

    End Sub

    ''' <summary>
    ''' Blanks the value of each input with an id, except find_ boxes and btnsearch. It stops after
    ''' 500 inputs.
    ''' </summary>
    Public Sub ClearDefaultValues(ByRef sHTML As String)

        Dim i As Integer
        Dim sID As String
        Dim loopcount As Integer
        i = InStr(sHTML, "<input", CompareMethod.Text)
        Do While i <> 0

            ' Loop guard
            loopcount = loopcount + 1
            If loopcount > 500 Then Exit Sub

            sID = _Page.GetTagAttribute(sHTML, i, "input", "", "id")
            If sID <> "" And UCase(Left(sID, 5)) <> "FIND_" And UCase(sID) <> "BTNSEARCH" Then sHTML = _Page.SetTagAttribute(sHTML, "input", sID, "value", "")
            i = InStr(i + 1, sHTML, "<input", CompareMethod.Text)

        Loop

    End Sub

    ''' <summary>
    ''' Resolves [conditional username]. For the ADMIN group, the literal text is replaced first:
    ''' blank on the find form, the user name on the detail form. For other groups, inputs whose
    ''' value is that placeholder and selects whose defaultvalue is that placeholder become a hidden
    ''' input with the user name plus grey text. On the find form the value is prefixed with ~,
    ''' which BuildDatasetSQL treats as an exact match.
    ''' </summary>
    Public Sub InsertConditionalUsername(ByRef sHTML As String, ByVal sUserName As String, ByVal sSecurityGroup As String, bFindForm As Boolean)
        Dim i As Integer
        Dim sID As String
        Dim sFieldValue As String
        Dim sDefaultValue As String
        Dim sInnerHTML As String
        Dim sClass As String
        Dim sCSS As String

        ' Replace the conditional username tag for admin users
        If UCase(sSecurityGroup) = "ADMIN" Then
            If bFindForm = True Then
                ' Once the admin's placeholder text is replaced here, no input value or
                ' defaultvalue still equals it, so admins keep ordinary editable fields in the
                ' loops below.
                sHTML = Replace(sHTML, "[conditional username]", "", , , CompareMethod.Text)
            Else
                sHTML = Replace(sHTML, "[conditional username]", sUserName, , , CompareMethod.Text)
            End If
        End If

        'insert conditional username
        i = InStr(sHTML, "<input", CompareMethod.Text)
        Do While i <> 0
            sID = _Page.GetTagAttribute(sHTML, i, "input", "", "id")
            If sID <> "" Then sFieldValue = _Page.GetTagAttribute(sHTML, i, "input", sID, "value")
            If UCase(sFieldValue) = "[CONDITIONAL USERNAME]" Then
                If bFindForm = True Then
                    sHTML = _Page.ReplaceTag(sHTML, "input", sID, "<input id=""" & sID & """ name=""" & sID & """ type=""hidden"" value=""~" & sUserName & """><span style=""DISPLAY:inline-block;height:22px;padding-top:7px""><font color=""#7D7C7C"">" & sUserName & "</font></span>", True)
                Else
                    sHTML = _Page.ReplaceTag(sHTML, "input", sID, "<input id=""" & sID & """ name=""" & sID & """ type=""hidden"" value=""" & sUserName & """><span style=""DISPLAY:inline-block;height:22px;padding-top:7px""><font color=""#7D7C7C"">" & sUserName & "</font></span>", True)
                End If
            End If
            i = InStr(i + 1, sHTML, "<input", CompareMethod.Text)
        Loop

        'insert conditional select
        i = InStr(sHTML, "<select", CompareMethod.Text)
        Do While i <> 0
            sID = _Page.GetTagAttribute(sHTML, i, "select", "", "id")
            If sID <> "" Then
                sFieldValue = GetSelectedListItem(sHTML, sID)
                sDefaultValue = _Page.GetTagAttribute(sHTML, i, "select", sID, "defaultvalue")
            End If
            If UCase(sDefaultValue) = "[CONDITIONAL USERNAME]" Then
                sInnerHTML = _Page.GetOuterHTML(sHTML, "select", sID)
                sCSS = _Page.GetTagAttribute(sHTML, i, "select", sID, "style")
                sClass = _Page.GetTagAttribute(sHTML, i, "select", sID, "class")
                If bFindForm = True Then
                    ' The select is replaced by matching its full outer HTML as text, so every
                    ' identical copy in the page is replaced too.
                    sHTML = Replace(sHTML, sInnerHTML, "<input id=""" & sID & """ name=""" & sID & """ type=""hidden"" value=""~" & sUserName & """><span class=""" & sClass & """ style=""" & sCSS & """><font color=""#7D7C7C"">" & sUserName & "</font></span>", , , CompareMethod.Text)
                Else
                    sHTML = Replace(sHTML, sInnerHTML, "<input id=""" & sID & """ name=""" & sID & """ type=""hidden"" value=""" & sUserName & """><span class=""" & sClass & """ style=""" & sCSS & """><font color=""#7D7C7C"">" & sUserName & "</font></span>", , , CompareMethod.Text)
                End If
            End If
            i = InStr(i + 1, sHTML, "<select", CompareMethod.Text)
        Loop


    End Sub

    ''' <summary>
    ''' For fields whose fieldlocked attribute is TRUE, it replaces the input, textarea or select
    ''' with a hidden input carrying the current value plus grey text. One counter is shared by all
    ''' three loops and caps the total at 200 tags; when the cap is hit in the select loop, the
    ''' routine ends.
    ''' </summary>
    Public Sub DisableDetailFields(ByRef sHTML As String, ByVal sUserName As String)

        Dim i As Integer
        Dim sID As String
        Dim sInnerHTML As String
        Dim sFieldValue As String
        Dim sClass As String
        Dim sCSS As String
        Dim sIsLocked As String
        Dim loopcount As Integer
        Dim doc As HtmlAgilityPack.HtmlDocument

        'Disable locked input fields
        i = InStr(sHTML, "<input", CompareMethod.Text)
        Do While i <> 0

            ' Loop guard
            loopcount = loopcount + 1
            If loopcount > 200 Then Exit Do

            sIsLocked = ""
            sID = _Page.GetTagAttribute(sHTML, i, "input", "", "id")
            If sID <> "" Then
                sFieldValue = _Page.GetTagAttribute(sHTML, i, "input", sID, "value")
                sIsLocked = _Page.GetTagAttribute(sHTML, i, "input", sID, "fieldlocked")
            End If
            If UCase(sIsLocked) = "TRUE" Then
                sHTML = _Page.ReplaceTag(sHTML, "input", sID, "<input id=""" & sID & """ name=""" & sID & """ type=""hidden"" value=""" & sFieldValue & """><span style=""DISPLAY:inline-block;height:22px;padding-top:7px""><font color=""#7D7C7C"">" & sFieldValue & "</font></span>", True)
            End If
            i = InStr(i + 1, sHTML, "<input", CompareMethod.Text)

        Loop

        'Disable locked textarea fields
        i = InStr(sHTML, "<textarea", CompareMethod.Text)
        Do While i <> 0

            ' Loop guard
            loopcount = loopcount + 1
            If loopcount > 200 Then Exit Do

            sIsLocked = ""
            sID = _Page.GetTagAttribute(sHTML, i, "textarea", "", "id")
            If sID <> "" Then
                doc = New HtmlAgilityPack.HtmlDocument()
                doc.LoadHtml(sHTML)
                ' A textarea's value is its inner content, so the page is parsed with
                ' HtmlAgilityPack to read it. The parse is repeated for each textarea because
                ' sHTML changes as fields are replaced. New lines become <br/> for display, and
                ' the same converted text goes into the hidden input.
                sFieldValue = doc.GetElementbyId(sID).InnerHtml
                sFieldValue = Replace(sFieldValue, Environment.NewLine, "<br/>")
                sIsLocked = _Page.GetTagAttribute(sHTML, i, "textarea", sID, "fieldlocked")
            End If
            If UCase(sIsLocked) = "TRUE" Then
                sHTML = _Page.ReplaceTag(sHTML, "textarea", sID, "<input id=""" & sID & """ name=""" & sID & """ type=""hidden"" value=""" & sFieldValue & """><span style=""DISPLAY:inline-block;vertical-align:top;padding-top:7px""><font color=""#7D7C7C"">" & sFieldValue & "</font></span>", False)
            End If
            i = InStr(i + 1, sHTML, "<textarea", CompareMethod.Text)

        Loop

        'Disable locked select fields
        i = InStr(sHTML, "<select", CompareMethod.Text)
        Do While i <> 0

            ' Loop guard
            loopcount = loopcount + 1
            If loopcount > 200 Then Exit Sub

            sID = _Page.GetTagAttribute(sHTML, i, "select", "", "id")
            If sID <> "" Then
                sFieldValue = GetSelectedListItem(sHTML, sID)
                sIsLocked = _Page.GetTagAttribute(sHTML, i, "select", sID, "fieldlocked")
            End If
            If UCase(sIsLocked) = "TRUE" Then
                sInnerHTML = _Page.GetOuterHTML(sHTML, "select", sID)
                sCSS = _Page.GetTagAttribute(sHTML, i, "select", sID, "style")
                sClass = _Page.GetTagAttribute(sHTML, i, "select", sID, "class")
                ' The original select markup is located by its exact text and swapped for the
                ' hidden input and label carrying the selected option's text.
                sHTML = Replace(sHTML, sInnerHTML, "<input id=""" & sID & """ name=""" & sID & """ type=""hidden"" value=""" & sFieldValue & """><span class=""" & sClass & """ style=""" & sCSS & """><font color=""#7D7C7C"">" & sFieldValue & "</font></span>", , , CompareMethod.Text)
            End If
            i = InStr(i + 1, sHTML, "<select", CompareMethod.Text)

        Loop


    End Sub

    ''' <summary>
    ''' Creates the _ListItems table with an identity ID and dataset, field and value columns.
    ''' InsertListItems reads it ordered by field and then ID, so the ID order sets each list's
    ''' option order.
    ''' </summary>
    Public Sub CreateListItemsTable(ByRef cn As SqlCeConnection)
        Dim cmdCommand As SqlCeCommand
        Dim sSQL As String

        'Create the table
        sSQL = "CREATE TABLE [_ListItems] ("
        sSQL = sSQL & "[ID] IDENTITY(1,1) PRIMARY KEY NOT NULL, "
        sSQL = sSQL & "[dataset] varchar(255), "
        sSQL = sSQL & "[field] varchar(255), "
        sSQL = sSQL & "[value] TEXT)"

        'Execute the command
        cmdCommand = New SqlCeCommand(sSQL, cn)
        cmdCommand.ExecuteNonQuery()
        cmdCommand.Dispose()
        cmdCommand = Nothing

    End Sub

End Module
