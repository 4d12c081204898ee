Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Web
Imports System.Web.SessionState
Imports HtmlAgilityPack


Module _Page


    Public Function GetPage_Live(ByVal sProjectName As String, ByVal sProjectpath As String, ByVal sPageid_RAW As String, ByRef sBrowserTitle As String, ByVal sPageFormat As String, _
    ByVal request As HttpRequest, ByVal response As System.Web.HttpResponse, ByVal session As HttpSessionState, _
    ByVal Application As HttpApplicationState, ByRef cn As SqlCeConnection, ByVal server As System.Web.HttpServerUtility) As String

        Dim cnMerge As SqlCeConnection = Nothing
        Dim rs As SqlCeCommand
        Dim dr As SqlCeDataReader
        Dim iCursor As Integer
        Dim sRawHTML As String = Nothing
        Dim sHTML As String = Nothing
        Dim sDraftHTML As String = Nothing
        Dim sPageName As String = Nothing
        Dim sPageType As String = Nothing

        Dim contentsXML As String
        Dim restrictedContentsXML As String
        Dim adminXML As String
        Dim lockedXML As String
        Dim sSecurityGroup As String

        Dim sCurrentPageHTML As String
        Dim sCurrentPageTitle As String
        Dim sMergeProjectName As String = Nothing
        Dim sMergeProjectPath As String
        Dim sRootPath As String
        Dim sPageID As String
        Dim bIsMerge As Boolean
        Dim sSQL_PAGE As String
        Dim sStaticExportPaths As String()
        Dim sTemp As String
        Dim rsFile As StreamReader
        Dim sSkin As String
        Dim sAttribute As String
        Dim sAttributeValue As String
        Dim sJSSafeAttributeValue As String
        Dim sSearchHighlight As String
        Dim sDatasetId As String = Nothing
        Dim sCurrentUsername As String
        Dim templateParsingVariable As String(,) = New String(2, 1) {}
        sMergeProjectName = Nothing
        sStaticExportPaths = New String(0) {}
        sProjectpath = ProjPath(request)
        sProjectName = ProjName(sProjectpath)
        sRootPath = Left(sProjectpath, Len(sProjectpath) - Len(sProjectName) - 1)
        sCurrentUsername = session(sProjectName & "_username")
        sSecurityGroup = session(sProjectName & "_securitygroup")

        'Check if this is a search result page
        If UCase(sPageid_RAW) = "_SEARCH_" Then
            sHTML = GetSearchResults(sProjectName, request, session, server, Application, sPageFormat)
            sBrowserTitle = "Search"
            GoTo fini
        End If

        '----------------------------
        'Check for merged page id (e.g. projectname:pageid)
        '----------------------------

        iCursor = InStr(sPageid_RAW, ":")
        If iCursor > 0 Then
            sMergeProjectName = Mid(sPageid_RAW, 1, iCursor - 1)
            sPageID = Mid(sPageid_RAW, iCursor + 1)
            sMergeProjectPath = Replace(sProjectpath, "\" & sProjectName, "\" & sMergeProjectName)
            bIsMerge = True
        Else
            sMergeProjectPath = sProjectpath
            sPageID = sPageid_RAW
            bIsMerge = False
        End If


        sSkin = session(sProjectName & "_skin")

        sSQL_PAGE = "Select * from [_HelpPages] where id=@id"
        If bIsMerge = True Then
            If Directory.Exists(sMergeProjectPath) = False Then
                sHTML = "Error: Project folder not found: " & sMergeProjectPath
                GoTo fini
            End If
            cnMerge = New SqlCeConnection("Data Source = " & sMergeProjectPath & "data\project.sdf")
            cnMerge.Open()
            rs = New SqlCeCommand(sSQL_PAGE, cnMerge)
        Else
            rs = New SqlCeCommand(sSQL_PAGE, cn)
        End If
        rs.Parameters.AddWithValue("@id", sPageID)
        dr = rs.ExecuteReader

        If dr.Read Then
            sRawHTML = "" & dr("html")
            If UCase(session(sProjectName & "_prop_DraftMode")) = "ON" Then
                sDraftHTML = "" & dr("draftHTML")
            End If
            sPageName = "" & dr("PageName")
            sPageType = "" & dr("type")
        End If

        If sDraftHTML <> "" And UCase(session(sProjectName & "_perm_editpages")) = "TRUE" Then
            sRawHTML = sDraftHTML
        End If

        '----------------------------
        'Add links to REPORTS system pages
        '----------------------------

        If UCase(sPageID) = "REPORTS" Then
            If request.QueryString("sys") <> "" Then
                If IO.File.Exists(sRootPath & "_engine\reports\" & request.QueryString("sys") & ".htm") = True And _
                IsInsideFolder(sRootPath & "_engine\reports\", sRootPath & "_engine\reports\" & request.QueryString("sys") & ".htm") Then
                    rsFile = New StreamReader(sRootPath & "_engine\reports\" & request.QueryString("sys") & ".htm")
                    sRawHTML = rsFile.ReadToEnd
                    rsFile.Close()
                End If
            End If
        End If

        '--------------------------------------
        'Implement [if current page] variables
        '--------------------------------------
        If bIsMerge = True Then
            templateParsingVariable = GetVariableValues(sRawHTML, sProjectpath, sSkin, session, Application, False, True, "dynamic", False, cnMerge, request, "")
            For iCursor = 1 To UBound(templateParsingVariable, 2)
                If templateParsingVariable(1, iCursor) <> "" Then
                    sAttribute = templateParsingVariable(1, iCursor)
                    sAttributeValue = templateParsingVariable(2, iCursor)
                    sRawHTML = Replace(sRawHTML, "[" & sAttribute & "]", sAttributeValue, 1, -1, 1)
                End If
            Next
        End If


        dr.Close()
        rs.Dispose()
        session(sProjectName & "_CurrentPageID") = sPageid_RAW


        sHTML = ProcessPopupLinks(sRawHTML, False, request)
        If InStr(sHTML, "<table", CompareMethod.Text) > 0 And InStr(sHTML, "~TABS", CompareMethod.Text) > 0 Then
            sHTML = ProcessTabs(sHTML)
        End If

        If sMergeProjectName <> "" Then
            sHTML = ConvertMergeURLs(sHTML, sMergeProjectName, sPageFormat)
        End If

        '--------------------------------------
        'Get the latest contents XML
        '--------------------------------------
        contentsXML = GetContentsXML(cn)
        contentsXML = getEmbeddedProjects(sProjectpath, sProjectName, contentsXML, sStaticExportPaths, session, False)

        restrictedContentsXML = GetXML_noHidden(contentsXML, sSkin)
        lockedXML = GetXML_noLocked(contentsXML, sSkin)
        adminXML = GetXML_noAdmin(lockedXML)


        '-------------------------------------------------------------------------------------
        'Add [page:xxxx] snippets in the page
        '------------------------------------

        If InStr(sHTML, "[page:", CompareMethod.Text) > 0 Then
            If bIsMerge = True Then
                sHTML = getEmbeddedPages(sHTML, sProjectName, sRootPath, restrictedContentsXML, cnMerge, request, session)
            Else
                sHTML = getEmbeddedPages(sHTML, sProjectName, sRootPath, restrictedContentsXML, cn, request, session)
            End If
        End If

        '--------------------------------------
        'Get the page name info for this page
        '--------------------------------------
        sPageName = GetXMLPageName(sPageid_RAW, contentsXML)
        sCurrentPageTitle = GetXMLPageName(sPageid_RAW, restrictedContentsXML)
        sCurrentPageHTML = GetXMLPageName(sPageid_RAW, adminXML)

        'If nothing was found in the Names XML, then the user may not have HTML page permission for this page
        If sPageName = "" And UCase(Left(sPageID, 9)) <> "TEMPLATE_" Then
            sHTML = "The page id specified is not valid."
            GoTo fini
        End If

        If sCurrentPageHTML = "" And UCase(session(sProjectName & "_perm_editpageproperties")) <> "TRUE" Then
            sHTML = GetTranslationValue(sProjectpath, "The page '[page]' is locked", "The page '[page]' is locked", cn)
            sHTML = Replace(sHTML, "[page]", sPageName, 1, -1, 1)
            GoTo fini
        End If

        'Check for request to download a file
        FileDownload(sProjectpath, request, response)

        'Add the page name to the header
        sHTML = AddPageHeader(sHTML, cn, sPageType, session(sProjectName & "_perm_editpages"))

        '--------------------------------------
        'Replace any variables in names XML with those in the project.sdf
        '--------------------------------------
        templateParsingVariable = GetVariableValues(sHTML, sProjectpath, sSkin, session, Application, True, True, "dynamic", False, cn, request, "")

        For iCursor = 1 To UBound(templateParsingVariable, 2)
            If templateParsingVariable(1, iCursor) <> "" Then
                sAttribute = templateParsingVariable(1, iCursor)
                sAttributeValue = templateParsingVariable(2, iCursor)

                sHTML = Replace(sHTML, "[" & sAttribute & "]", sAttributeValue, 1, -1, 1)
                sJSSafeAttributeValue = sAttributeValue
                sJSSafeAttributeValue = server.HtmlEncode(sJSSafeAttributeValue)
                restrictedContentsXML = Replace(restrictedContentsXML, "[" & sAttribute & "]", sJSSafeAttributeValue, 1, -1, 1)
                contentsXML = Replace(contentsXML, "[" & sAttribute & "]", sJSSafeAttributeValue, 1, -1, 1)
                sPageName = Replace(sPageName, "[" & sAttribute & "]", sJSSafeAttributeValue, 1, -1, 1)
                'Allow an initial variable to be searched for in the page title
                sBrowserTitle = Replace(sBrowserTitle, "[" & sAttribute & "]", sAttributeValue, 1, -1, 1)
            End If
        Next


        '--------------------------------------
        'Replace any variables in the current page with those in the project.sdf
        '--------------------------------------
        If InStr(restrictedContentsXML, "Value=""" & sPageid_RAW & """", CompareMethod.Text) > 0 Then
            templateParsingVariable = GetPageVariableValues(sHTML, sProjectName, sProjectpath, sPageid_RAW, sPageName, restrictedContentsXML, session, "dynamic", cn, request)
        Else
            templateParsingVariable = GetPageVariableValues(sHTML, sProjectName, sProjectpath, sPageid_RAW, sPageName, contentsXML, session, "dynamic", cn, request)
        End If

        For iCursor = 1 To UBound(templateParsingVariable, 2)
            If templateParsingVariable(1, iCursor) <> "" Then
                sAttribute = templateParsingVariable(1, iCursor)
                sAttributeValue = templateParsingVariable(2, iCursor)
                sHTML = Replace(sHTML, "[" & sAttribute & "]", sAttributeValue, 1, -1, 1)
                'Allow an initial variable to be searched for in the page title
                sBrowserTitle = Replace(sBrowserTitle, "[" & sAttribute & "]", sAttributeValue, 1, -1, 1)
            End If
        Next

        '--------------------------------------
        'Implement conditional content
        '--------------------------------------

        sHTML = InsertConditionalContent(sProjectpath, sHTML, sSkin, sCurrentUsername, cn)

        '--------------------------------------
        'Add dataset data entry fields, and/or query results
        '--------------------------------------------
        If InStr(sHTML, "id=""tbldataset_find""", CompareMethod.Text) > 0 Or _
        InStr(sHTML, "id=tbldataset_find", CompareMethod.Text) > 0 Or _
        InStr(sHTML, "id=""tbldataset_detail""", CompareMethod.Text) > 0 Or _
        InStr(sHTML, "id=tbldataset_detail", CompareMethod.Text) > 0 Then
            If bIsMerge = True Then
                sHTML = ProcessDataSet(sHTML, sMergeProjectName, sMergeProjectPath, sPageID, cnMerge, request, response, sCurrentUsername, sSecurityGroup, session, server)
            Else
                sHTML = ProcessDataSet(sHTML, sProjectName, sProjectpath, sPageID, cn, request, response, sCurrentUsername, sSecurityGroup, session, server)
            End If
        End If

        If InStr(sHTML, "[file folder]", CompareMethod.Text) > 0 Then
            If bIsMerge = True Then
                sHTML = ProcessFileFolder(sHTML, sPageID, sMergeProjectName, sMergeProjectPath, sPageID, cnMerge, request, response, sCurrentUsername, session, server)
            Else
                sHTML = ProcessFileFolder(sHTML, sPageID, sProjectName, sProjectpath, sPageID, cn, request, response, sCurrentUsername, session, server)
            End If
        End If

        '--------------------------------------
        'If page is showing multiple rows of data with related detail, then add a link to detailed view of the summary record
        '--------------------------------------
        If InStr(sHTML, "id=""tbldataset_summary", CompareMethod.Text) > 0 Or _
        InStr(sHTML, "id=tbldataset_summary", CompareMethod.Text) > 0 Then
            If InStr(sHTML, "id=""tbldataset_detail""", CompareMethod.Text) > 0 Then
                sDatasetId = GetTagAttribute(sHTML, 1, "input", "txtdatasetid", "value")
                If sDatasetId = "" Then sDatasetId = "new"
            End If

            If bIsMerge = True Then
                sHTML = InsertDatasetSummaries(sHTML, cnMerge, request, sPageID, sDatasetId)
            Else
                sHTML = InsertDatasetSummaries(sHTML, cn, request, sPageID, sDatasetId)
            End If
        End If

        '--------------------------------------
        'If the current logged in user is not admin user, then remove any EDIT permissions on fields in the detail datasets that have the [fieldlocked] tag in the value
        '--------------------------------------
        If UCase(sCurrentUsername) <> "ADMIN" Then
            If InStr(sHTML, "fieldlocked", CompareMethod.Text) > 0 Then DisableDetailFields(sHTML, sCurrentUsername)
        End If


        '--------------------------------------
        'Add toggle panels
        '--------------------------------------
        sHTML = ProcessTogglePanels(sHTML)
        If UCase(sPageFormat) = "FRAMES" Then
            sHTML = Replace(sHTML, "href=""default.aspx?pageid=", "href=""page.aspx?pageid=", 1, -1, 1)
            sHTML = Replace(sHTML, "href='default.aspx?pageid=", "href='page.aspx?pageid=", 1, -1, 1)
        End If

        RecordPageView(sProjectpath, sPageid_RAW, cn)


        '----------------------------
        'Highlight search phrase (by calling a javascript function)
        '----------------------------

        If request.QueryString("NoHighlight") = "" Then
            sTemp = "<script type=""text/javascript"">" & vbCrLf

            'Highlight the page in contents if this page is in frames in search results
            If UCase(sPageFormat) = "FRAMES" Then
                sTemp = sTemp & "if (self != top) {" & vbCrLf
                sTemp = sTemp & "if (parent.HighlightPage != null) {parent.HighlightPage(""" & LCase(sPageid_RAW) & """)}" & vbCrLf

                If UCase(session(sProjectName & "_perm_publishpages")) = "TRUE" And sDraftHTML <> "" Then
                    sTemp = sTemp & "parent.document.getElementById('divPublishPageButton').style.display = '';" & vbCrLf
                Else
                    sTemp = sTemp & "parent.document.getElementById('divPublishPageButton').style.display = 'none';" & vbCrLf
                End If

                sTemp = sTemp & "}" & vbCrLf
            End If

            If request.QueryString("SearchHighlight") <> "" And UCase(sPageFormat) = "FRAMES" Then
                sSearchHighlight = request.QueryString("SearchHighlight")
                sSearchHighlight = Replace(sSearchHighlight, " and ", " ", 1, -1, 1)
                sSearchHighlight = Replace(sSearchHighlight, " or ", " ", 1, -1, 1)
                sSearchHighlight = Trim(sSearchHighlight)
                sSearchHighlight = HttpUtility.JavaScriptStringEncode(sSearchHighlight)
                If UCase(request.QueryString("condition")) = "EXACTPHRASE" Then
                    sTemp = sTemp & "highlightSearchTerms(""" & sSearchHighlight & """,true);"
                Else
                    sTemp = sTemp & "highlightSearchTerms(""" & sSearchHighlight & """,false);"
                End If
            End If

            sTemp = sTemp & "</script>" & vbCrLf
            sHTML = sHTML & sTemp
        End If


        '----------------------------
        'Add an entry to the Action log
        '----------------------------

        RecordAction(sProjectName, cn, sPageid_RAW, "View Page", "Viewed page '" & sPageid_RAW & "'", session, request)


        If request.QueryString("anchor") <> "" Then
            sHTML = sHTML & "<script>window.location.href = ""#" & HttpUtility.JavaScriptStringEncode(request.QueryString("anchor")) & """;</script>"
        End If

fini:
        If cnMerge IsNot Nothing Then cnMerge.Dispose()
        GetPage_Live = sHTML

    End Function

    Public Function AddPageHeader(ByVal sHTML As String, ByRef cn As SqlCeConnection, ByVal sType As String, ByVal sCanEditPages As String) As String
        Dim rs As SqlCeCommand
        Dim dr As SqlCeDataReader
        Dim sTemp As String
        Dim sSQL As String
        AddPageHeader = sHTML

        '--------------------------------------
        'Get the template to be used for this page
        '--------------------------------------

        If sType = "" Then sType = "Help Page"
        sSQL = "Select * from [_Variables] where [variable name] = @name"
        rs = New SqlCeCommand(sSQL, cn)
        rs.Parameters.AddWithValue("@name", "_" & sType & " Header")
        dr = rs.ExecuteReader
        If dr.Read Then
            sTemp = dr("variable value")
            If InStr(sTemp, "[page]", CompareMethod.Text) > 0 Then
                AddPageHeader = Replace(sTemp, "[page]", "<div class=""PageHeader_Content"">" & sHTML & "</div>", 1, -1, 1)
            Else
                AddPageHeader = sTemp & "<div id=""divPageinHeader"">" & sHTML & "</div>"
            End If
        End If
        dr.Close()
        rs.Dispose()

    End Function

    Public Sub FileDownload(ByVal sProjectPath As String, ByVal request As HttpRequest, ByVal response As System.Web.HttpResponse)
        Dim oFile As FileInfo
        Dim sFilePath As String

        'Send the requested file to the browser as an attachment
        If request.QueryString("file") <> "" Then
            sFilePath = sProjectPath & request.QueryString("file")
            oFile = New FileInfo(sFilePath)
            If oFile.Exists And IsInsideFolder(sProjectPath, oFile.FullName) Then
                response.Clear()
                response.AddHeader("Content-Disposition", "attachment; filename=" & oFile.Name)
                response.AddHeader("Content-Length", oFile.Length.ToString)
                response.ContentType = "application/octet-stream"
                response.WriteFile(oFile.FullName)
                response.End()
            End If
        End If
    End Sub

    Public Function IsInsideFolder(ByVal sBase As String, ByVal sPath As String) As Boolean
        Dim sFullBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(sBase), ".", sBase))
        If Not sFullBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then sFullBase = sFullBase & Path.DirectorySeparatorChar
        Return Path.GetFullPath(sPath).StartsWith(sFullBase, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function GetStyleItem(ByVal sStyle As String, ByVal sItem As String) As Object
        Dim iStart As Integer = InStr(sStyle, sItem & ":", CompareMethod.Text)
        Dim iEnd As Integer
        Dim sValue As String = Nothing

        'Get the value of an item in a style string (e.g. "color:red;")
        If iStart > 0 Then
            iEnd = InStr(iStart, sStyle, ";", CompareMethod.Text)
            If iEnd = 0 Then iEnd = Len(sStyle) + 1
            sValue = Mid(sStyle, iStart + Len(sItem) + 1, iEnd - iStart - Len(sItem) - 1)
        End If
        GetStyleItem = sValue
    End Function

    'This page gets the contents of the published page and inserts the reference values into the draft page
    Public Function GetPage_Edit(ByVal sProjectPath As String, ByVal sProjectName As String, ByVal sPageID As String, _
    ByVal request As HttpRequest, ByVal session As HttpSessionState, ByVal Application As HttpApplicationState, ByRef cn As SqlCeConnection) As String

        Dim rs As SqlCeCommand
        Dim dr As SqlCeDataReader
        Dim sSQL As String
        Dim sPageHTML As String
        Dim sDraftHTML As String = Nothing
        Dim sUsername As String

        sUsername = session(sProjectName & "_username")

        'Get the current page from the database. Also get any draft HTML, if there is any
        sSQL = "Select * from [_HelpPages] where id=@id"
        rs = New SqlCeCommand(sSQL, cn)
        rs.Parameters.AddWithValue("@id", sPageID)
        dr = rs.ExecuteReader
        If dr.Read Then
            sPageHTML = dr("html")
            If UCase(session(sProjectName & "_prop_DraftMode")) = "ON" Then
                sDraftHTML = "" & dr("draftHTML")
            End If
        Else
            sPageHTML = msg_error("page with ID '" & sPageID & "' was not found")
        End If
        If sDraftHTML <> "" Then sPageHTML = sDraftHTML
        dr.Close()
        rs.Dispose()
        session(sProjectName & "_CurrentPageID") = sPageID
        session(sProjectName & "_pagemode") = "edit"

        ReportActivePage(sProjectName, sPageID, Application, session)

        GetPage_Edit = sPageHTML

    End Function

    Public Function msg_error(ByVal sText) As String
        msg_error = "<font face=arial size=2>" & sText & "</font>"
    End Function

    Public Function ConvertMergeURLs(ByVal sHTML As String, ByVal sMergeProjectName As String, ByVal sPageFormat As String) As String
        ConvertMergeURLs = sHTML
        'Add merge project name to the beginning of the src tag so that relative URLs resolve correctly
        ConvertMergeURLs = Replace(ConvertMergeURLs, " src=""images/", " src=""../" & sMergeProjectName & "/images/", 1, -1, 1)
        ConvertMergeURLs = Replace(ConvertMergeURLs, " src='images/", " src='../" & sMergeProjectName & "/images/", 1, -1, 1)

        ConvertMergeURLs = Replace(ConvertMergeURLs, "background-image:url(images/", " background-image:url(../" & sMergeProjectName & "/images/", 1, -1, 1)
        ConvertMergeURLs = Replace(ConvertMergeURLs, "background-image: url(images/", " background-image: url(../" & sMergeProjectName & "/images/", 1, -1, 1)
        ConvertMergeURLs = Replace(ConvertMergeURLs, " background=""images/", " background=""../" & sMergeProjectName & "/images/", 1, -1, 1)
        ConvertMergeURLs = Replace(ConvertMergeURLs, " background=images/", " background=../" & sMergeProjectName & "/images/", 1, -1, 1)
        ConvertMergeURLs = Replace(ConvertMergeURLs, " background='images/", " background='../" & sMergeProjectName & "/images/", 1, -1, 1)

        ConvertMergeURLs = Replace(ConvertMergeURLs, "href=""docs/", "href=""../" & sMergeProjectName & "/docs/", 1, -1, 1)
        If UCase(sPageFormat) = "FRAMES" Then
            ConvertMergeURLs = Replace(ConvertMergeURLs, "href=""default.aspx?pageid=", "href=""page.aspx?pageid=" & sMergeProjectName & ":", 1, -1, 1)
            ConvertMergeURLs = Replace(ConvertMergeURLs, "href='default.aspx?pageid=", "href='page.aspx?pageid=" & sMergeProjectName & ":", 1, -1, 1)
        Else
            'If the html page is not loading in frames then each help submodule will have the full path name in the URL
            ConvertMergeURLs = Replace(ConvertMergeURLs, "href=""default.aspx?pageid=", "href=""default.aspx?pageid=" & sMergeProjectName & ":", 1, -1, 1)
            ConvertMergeURLs = Replace(ConvertMergeURLs, "href='default.aspx?pageid=", "href='default.aspx?pageid=" & sMergeProjectName & ":", 1, -1, 1)
        End If
    End Function

    Public Function UniquePageID(ByVal sPageLabel As String, ByVal sContentsXML As String) As String

        Dim iIncrement As Integer
        Dim iCursor As Integer
        Dim sQuery As String

        UniquePageID = sPageLabel

        UniquePageID = Replace(UniquePageID, "&", "_")
        UniquePageID = Replace(UniquePageID, ",", "_")
        UniquePageID = Replace(UniquePageID, " ", "_")
        UniquePageID = Replace(UniquePageID, "[", "_")
        UniquePageID = Replace(UniquePageID, "]", "_")
        UniquePageID = Replace(UniquePageID, ":", "_")
        UniquePageID = Replace(UniquePageID, "<", "_")
        UniquePageID = Replace(UniquePageID, ">", "_")
        UniquePageID = Replace(UniquePageID, "/", "_")
        UniquePageID = Replace(UniquePageID, "?", "_")
        UniquePageID = Replace(UniquePageID, ".", "_")
        UniquePageID = Replace(UniquePageID, """", "_")
        UniquePageID = Replace(UniquePageID, "'", "_")
        UniquePageID = Replace(UniquePageID, "(", "_")
        UniquePageID = Replace(UniquePageID, ")", "_")
        UniquePageID = Replace(UniquePageID, "#", "_")
        UniquePageID = Replace(UniquePageID, "+", "_")
        UniquePageID = Replace(UniquePageID, "-", "_")
        UniquePageID = Replace(UniquePageID, "=", "_")
        UniquePageID = Replace(UniquePageID, "%", "_")
        UniquePageID = Replace(UniquePageID, ";", "_")
        UniquePageID = Replace(UniquePageID, "~", "_")
        For iCursor = 127 To 1000
            UniquePageID = Replace(UniquePageID, ChrW(iCursor), "_")
        Next

        UniquePageID = LCase(UniquePageID)
        If Len(UniquePageID) > 200 Then UniquePageID = Left(UniquePageID, 200)

        sQuery = UniquePageID
TryAgain:
        If InStr(sContentsXML, "Value=""" & sQuery & """", CompareMethod.Text) = 0 Then GoTo Done
        iIncrement = iIncrement + 1
        sQuery = UniquePageID & iIncrement
        GoTo TryAgain
Done:
        UniquePageID = sQuery

    End Function

    Public Function GetInnerHTML(ByVal sHTML As String, ByVal sTagName As String, ByVal sTagID As String) As String
        Dim iCursor, iStart, iEnd As Integer

        GetInnerHTML = ""
        iCursor = InStr(sHTML, "<" & sTagName, CompareMethod.Text)

        Do While iCursor <> 0
            'Find start of tag with this name
            iStart = InStr(iCursor, sHTML, ">", CompareMethod.Text) + 1
            Dim sTempIn As String = Mid(sHTML, iCursor, iStart - iCursor)

            'Check if this is the correct tag (has the correct ID).
            sTempIn = Replace(sTempIn, "id=" & sTagID, "id=""" & sTagID & """", 1, -1, 1)
            sTempIn = Replace(sTempIn, "id='" & sTagID & "'", "id=""" & sTagID & """", 1, -1, 1)

            If InStr(sTempIn, "id=""" & sTagID & """", CompareMethod.Text) > 0 Or sTagID = "" Then
                'Find end of tag that was targeted
                iEnd = InStr(iStart, sHTML, "</" & sTagName & ">", CompareMethod.Text)
                If iEnd > 0 Then
                    GetInnerHTML = Mid(sHTML, iStart, iEnd - iStart)
                    Exit Function
                End If
            End If
            'Find next occurance of this tag name (because the current tag is not the correct one)
            iCursor = InStr(iCursor + 1, sHTML, "<" & sTagName, 1)
        Loop

    End Function

    Public Function ConvertPDFLinksToAnchors(ByVal sHTML As String, ByVal sPageID As String) As String
        'This sub replaces the HREF to a link to an anchor that will be added on the printable export page
        'PDF links look like this:
        '   <A href="default.aspx?pageid=@SOME_BOOK_TITLE:speech" target=_blank title="Some book title">click here to download the entire book in PDF</A>

        'The simple part is replacing the "default.aspx?pageid=... part with an anchor link

        Dim iStart, iEnd, iLT As Integer
        Dim sTempIn, sTag, sPageIDExtract As String
        Dim iCursor As Integer

        ConvertPDFLinksToAnchors = sHTML


        iStart = InStr(1, ConvertPDFLinksToAnchors, "<a", CompareMethod.Text)
        Do While iStart <> 0
            iCursor = iCursor + 1
            If iCursor > 200 Then GoTo alldone
            iEnd = InStr(iStart, ConvertPDFLinksToAnchors, ">", CompareMethod.Text) + 1
            sTag = Mid(ConvertPDFLinksToAnchors, iStart, iEnd - iStart)
            sTempIn = GetTagAttribute(sTag, 1, "a", "", "href")

            If InStr(sTempIn, "default.aspx?pageid=", CompareMethod.Text) > 0 Then
                sPageIDExtract = Replace(sTempIn, "default.aspx?pageid=", "", 1, -1, 1)

                'If there's a "#" after the pageID and before the end of the string, then strip that off
                iLT = InStr(sPageIDExtract, "#")

                If iLT > 0 Then sPageIDExtract = Mid(sPageIDExtract, 1, iLT - 1)

                sPageIDExtract = LCase(sPageIDExtract)

                sTag = Replace(sTag, "href=""" & sTempIn & """", "href=""#_Anchor_" & sPageIDExtract & """", 1, -1, 1)

                'The : must be replaced so that it does not interfere with HTML editor functions
                sTag = Replace(sTag, ":", "_xx_")

                ConvertPDFLinksToAnchors = Mid(ConvertPDFLinksToAnchors, 1, iStart - 1) & sTag & Mid(ConvertPDFLinksToAnchors, iEnd)

            End If
            iStart = InStr(iStart + 1, ConvertPDFLinksToAnchors, "<a", CompareMethod.Text)
        Loop

alldone:

    End Function

    Public Function InsertConditionalContent(ByVal sProjectPath As String, ByVal sPageHTML As String, ByVal sSkin As String, ByVal sUserName As String, ByRef cn As SqlCeConnection) As String
        'Below we implement conditional HTML,  The page editor writes the HTML for conditional HTML this way:
        '   <span class=conditional_start   if user select Admin </span> <span class=conditional_start    if user select operator  only</span> Time to open valve<span class=conditional_end    end if</span>

        'Some characters are converted when saved to the sdf file, e.g. spaces may become &nbsp;
        Dim sConditionalCode, sContent As String
        Dim iTagName_Start, iTagName_EndStart, iTagName_EndEnd, iStart, iEnd As Integer
        Dim bDisplay As Boolean = False
        Dim sSkinList, sUserList As String
        Dim x As Integer

        InsertConditionalContent = sPageHTML

        InsertConditionalContent = Replace(InsertConditionalContent, "class=""conditional_start""", "class=conditional_start", 1, -1, 1)
        InsertConditionalContent = Replace(InsertConditionalContent, "class=""conditional_end""", "class=conditional_end", 1, -1, 1)

        Do While InStr(InsertConditionalContent, "<span class=conditional_start", CompareMethod.Text) <> 0
            bDisplay = False
            'Find the start of the conditional_start tag
            iTagName_Start = InStr(InsertConditionalContent, "<span class=conditional_start", CompareMethod.Text) - 1
            'find end of this tag
            iTagName_EndEnd = InStr(iTagName_Start + 1, InsertConditionalContent, "</span>", CompareMethod.Text) + 7
            'find the beginning of the conditional_end tag
            iTagName_EndStart = InStr(iTagName_EndEnd, InsertConditionalContent, "<span class=conditional_end", CompareMethod.Text)

            If iTagName_EndStart > 0 Then
                'find end of the conditional_end tag
                iEnd = InStr(iTagName_EndStart, InsertConditionalContent, "</span>", CompareMethod.Text) + 7
                sContent = Mid(InsertConditionalContent, iTagName_EndEnd, iTagName_EndStart - iTagName_EndEnd)

                'Get the condition that must be met for content to display
                iStart = InStr(iTagName_Start + 2, InsertConditionalContent, ">", CompareMethod.Text) + 1
                sConditionalCode = Mid(InsertConditionalContent, iStart, iTagName_EndEnd - 7 - iStart)
                sConditionalCode = Replace(sConditionalCode, "&nbsp;", " ", 1, -1, 1)


                If UCase(Left(sConditionalCode, 15)) = "IF USER SELECT " Then
                    '----------------------------------------------------
                    'This is a complicated if statement
                    '----------------------------------------------------
                    Dim sOutcome As String = MatchConditionalUser(sUserName, sConditionalCode, cn)
                    Select Case sOutcome
                        Case "TRUE"
                            'The SQL to be executed returned a record, so we display the content
                            bDisplay = True
                        Case "FALSE"
                            bDisplay = False
                        Case Else
                            'If there is an error in the SQL or variables, then we display the computed condition to help the user figure out why there was an error
                            bDisplay = True
                            sContent = sOutcome
                    End Select
                ElseIf UCase(Left(sConditionalCode, 8)) = "IF USER " Then
                    '----------------------------------------------------
                    'This is a simple if statement
                    '----------------------------------------------------
                    'Determine if the current user name is in the list specified in the IF statement
                    'Format of the conditional code is "IF USER username, username, ..."
                    sUserList = Mid(sConditionalCode, 9)
                    For Each sName As String In Split(sUserList, ",")
                        If sUserName <> "" And StrComp(Trim(sName), sUserName, CompareMethod.Text) = 0 Then
                            bDisplay = True
                        End If
                    Next
                ElseIf UCase(Left(sConditionalCode, 8)) = "IF SKIN " Or UCase(Left(sConditionalCode, 3)) = "IF " Then
                    '----------------------------------------------------
                    'This is a simple if statement
                    '----------------------------------------------------
                    'Determine if the current skin is in the list specified in the IF statement
                    'format is IF SKIN skinname, skinname, skinname or IF skinname, skinname, skinname
                    sSkinList = Mid(InsertConditionalContent, iStart, iTagName_EndEnd - 7 - iStart) + ","
                    If InStr(sSkinList, sSkin & ",", CompareMethod.Text) > 0 Then
                        bDisplay = True
                    End If
                End If

                'Add the content if the condition is true
                If bDisplay Then
                    InsertConditionalContent = Mid(InsertConditionalContent, 1, iTagName_Start) & sContent & Mid(InsertConditionalContent, iEnd)
                Else
                    InsertConditionalContent = Mid(InsertConditionalContent, 1, iTagName_Start) & Mid(InsertConditionalContent, iEnd)
                End If
            End If

            'Prevent a runaway loop
            x = x + 1
            If x = 300 Then GoTo alldone

        Loop
alldone:

    End Function

    Public Function SetTagAttribute(ByVal sHTML As String, ByVal sTagName As String, ByVal sTagID As String, ByVal sAttribute As String, ByVal sNewValue As String)
        Dim sAttributeOldValue, sTempIn As String
        Dim iCursor, iEnd As Integer
        Dim iCount As Integer

        'Find all tags with the name sTagName
        SetTagAttribute = sHTML
        iCursor = InStr(1, SetTagAttribute, "<" & sTagName, CompareMethod.Text)
        Do While iCursor <> 0
            iCount = iCount + 1
            If iCount > 100 Then GoTo alldone
            'Find the end of this tag
            iEnd = InStr(iCursor, SetTagAttribute, ">", CompareMethod.Text) + 1
            'Extract this tag
            sTempIn = Mid(SetTagAttribute, iCursor, iEnd - iCursor)

            'Does this tag have the correct ID?
            sTempIn = Replace(sTempIn, "id=" & sTagID, "id=""" & sTagID & """", 1, -1, 1)
            sTempIn = Replace(sTempIn, "id='" & sTagID & "'", "id=""" & sTagID & """", 1, -1, 1)
            If InStr(sTempIn, "id=""" & sTagID & """", CompareMethod.Text) > 0 Or sTagID = "" Then
                'Get existing value for this tag
                sAttributeOldValue = GetTagAttribute(sTempIn, 1, sTagName, sTagID, sAttribute)
                'Remove old attribute
                sTempIn = Replace(sTempIn, sAttribute & "=" & sAttributeOldValue, "", 1, -1, 1)
                sTempIn = Replace(sTempIn, sAttribute & "=""" & sAttributeOldValue & """", "", 1, -1, 1)
                sTempIn = Replace(sTempIn, sAttribute & "='" & sAttributeOldValue & "'", "", 1, -1, 1)

                'Put the new value in the new tag
                If InStr(sTempIn, "/>") > 0 Then
                    sTempIn = Replace(sTempIn, "/>", " " & sAttribute & "=""" & sNewValue & """/>")
                Else
                    sTempIn = Replace(sTempIn, ">", " " & sAttribute & "=""" & sNewValue & """>")

                End If

                SetTagAttribute = Mid(SetTagAttribute, 1, iCursor - 1) & sTempIn & Mid(SetTagAttribute, iEnd)
                GoTo alldone

            End If
            'find start of next tag with same name
            iCursor = InStr(iCursor + 1, SetTagAttribute, "<" & sTagName, CompareMethod.Text)
        Loop

alldone:

    End Function


    '-----------------------------------------------------------------
    'Function GetTagAttribute
    '   PURPOSE: Find given tag, get the ID for the tag, if the supplied TAG ID matches, then get the value of the tag attribute
    '-----------------------------------------------------------------
    Public Function GetTagAttribute(ByVal sHTML As String, ByVal iStart As Integer, ByVal sTagName As String, ByVal sTagID As String, ByVal sAttribute As String) As String
        Dim iCursor, iEnd, iStart_Attribute, iEnd_Attribute As Integer
        Dim sTempIn, sQuote As String

        GetTagAttribute = Nothing
        'Find all tags with the name sTagName
        Dim sTemp As String = sHTML

        If iStart = 0 Then iStart = 1

        iCursor = InStr(iStart, sTemp, "<" & sTagName, CompareMethod.Text)
        Do While iCursor <> 0
            'Find the end of this tag
            iEnd = InStr(iCursor, sTemp, ">", CompareMethod.Text) + 1
            'Extract this tag
            sTempIn = Mid(sTemp, iCursor, iEnd - iCursor)

            'Does this tag have the correct ID? If tagid is given then check for that otherwise don't check as we may not know the tag ID (e.g. radio button values)
            If sTagID <> "" Then
                sTempIn = Replace(sTempIn, " id=" & sTagID, " id=""" & sTagID & """", 1, -1, 1)
                sTempIn = Replace(sTempIn, " id='" & sTagID & "'", " id=""" & sTagID & """", 1, -1, 1)
            End If

            'Notes:
            '  For some reason in asp.net when the page is rendered the browser send the html page back with line breaks in the end of long lines of HTML
            '  A space is necessary between the tag name and the attribute name, but the space is not included in input from older project builder pages, so I can't look for that
            sTempIn = Replace(sTempIn, vbLf, " ")           'look for the line break between the id and the attribute name

            If InStr(sTempIn, " id=""" & sTagID & """", CompareMethod.Text) > 0 Or sTagID = "" Then
                'Get the value of the required attribute
                '' Handle INPUT checkbox in particular way because the value may not be given, return "True" if checked and return "False" if not checked
                If UCase(sTagName) = "INPUT" And InStr(sTempIn, "checkbox", CompareMethod.Text) > 0 And UCase(sAttribute) = "VALUE" Then
                    If InStr(sTempIn, "checked", CompareMethod.Text) > 0 Then
                        GetTagAttribute = "True"
                    Else
                        GetTagAttribute = "False"
                    End If
                    Exit Function
                End If

                'Find the location of the attribute name
                iStart_Attribute = InStr(sTempIn, " " & sAttribute & "=", CompareMethod.Text) + 1
                If iStart_Attribute > 1 Then
                    'Find if the supplied attribute value is surrounded by quotes, or single quotes
                    'Handle attributes with no quotes
                    If Mid(sTempIn, iStart_Attribute + Len(sAttribute) + 1, 1) = """" Then
                        sQuote = "DOUBLE"
                        iStart_Attribute = iStart_Attribute + Len(sAttribute) + 2
                    ElseIf Mid(sTempIn, iStart_Attribute + Len(sAttribute) + 1, 1) = "'" Then
                        sQuote = "SINGLE"
                        iStart_Attribute = iStart_Attribute + Len(sAttribute) + 2
                    Else
                        'if there are no quotes, then check for a space after the value
                        sQuote = "NONE"
                        iStart_Attribute = iStart_Attribute + Len(sAttribute) + 1
                    End If

                    If sQuote = "DOUBLE" Then
                        iEnd_Attribute = InStr(iStart_Attribute, sTempIn, """", CompareMethod.Text)
                    ElseIf sQuote = "SINGLE" Then
                        iEnd_Attribute = InStr(iStart_Attribute, sTempIn, "'", CompareMethod.Text)
                    Else
                        iEnd_Attribute = InStr(iStart_Attribute, sTempIn, " ", CompareMethod.Text)
                        If iEnd_Attribute = 0 Then
                            iEnd_Attribute = InStr(iStart_Attribute, sTempIn, ">", CompareMethod.Text)
                        End If
                    End If


                    If iEnd_Attribute > 0 Then
                        GetTagAttribute = Mid(sTempIn, iStart_Attribute, iEnd_Attribute - iStart_Attribute)
                        Exit Function
                    End If
                Else
                    'If this is attribute not given, then it's value is an empty string
                    GetTagAttribute = ""
                    Exit Function
                End If
            End If
            'find start of next tag with same name
            iCursor = InStr(iCursor + 1, sTemp, "<" & sTagName, CompareMethod.Text)
        Loop

    End Function

    Public Function MatchConditionalUser(ByVal sUserName As String, ByVal sCondition As String, ByRef cn As SqlCeConnection) As String
        On Error GoTo errexit
        MatchConditionalUser = "FALSE"
        Dim sSQL As String
        Dim rs As SqlCeCommand = Nothing
        Dim dr As SqlCeDataReader = Nothing

        sSQL = Mid(sCondition, 9)
        rs = New SqlCeCommand(sSQL, cn)
        dr = rs.ExecuteReader
        While dr.Read
            If UCase(sUserName) = UCase(dr("username")) Then
                MatchConditionalUser = "TRUE"
                Exit While
            End If
        End While
        dr.Close()
        rs.Dispose()
        Exit Function
errexit:
        MatchConditionalUser = "<br><br>Error in SQL Statement '" & sSQL & "'<br>Error: " & Err.Description & " (" & Err.Number & ")"
        If dr IsNot Nothing Then dr.Close()
        If rs IsNot Nothing Then rs.Dispose()

    End Function

    Public Function ConvertStaticMergeURLs(ByVal sHTML As String, ByVal sMergeProjectName As String) As String
        ConvertStaticMergeURLs = sHTML
        'Add merge project name to the beginning of the src tag so that relative URLs resolve correctly
        ConvertStaticMergeURLs = Replace(ConvertStaticMergeURLs, " src=""images/", " src=""" & sMergeProjectName & "_images/", 1, -1, 1)
        ConvertStaticMergeURLs = Replace(ConvertStaticMergeURLs, " src='images/", " src='" & sMergeProjectName & "_images/", 1, -1, 1)

        ConvertStaticMergeURLs = Replace(ConvertStaticMergeURLs, "background-image:url(images/", " background-image:url(" & sMergeProjectName & "_images/", 1, -1, 1)
        ConvertStaticMergeURLs = Replace(ConvertStaticMergeURLs, "background-image: url(images/", " background-image: url(" & sMergeProjectName & "_images/", 1, -1, 1)
        ConvertStaticMergeURLs = Replace(ConvertStaticMergeURLs, " background=""images/", " background=""" & sMergeProjectName & "_images/", 1, -1, 1)
        ConvertStaticMergeURLs = Replace(ConvertStaticMergeURLs, " background=images/", " background=" & sMergeProjectName & "_images/", 1, -1, 1)
        ConvertStaticMergeURLs = Replace(ConvertStaticMergeURLs, " background='images/", " background='" & sMergeProjectName & "_images/", 1, -1, 1)
    End Function

    Public Function RemoveStickyNotes(ByVal sHTML As String) As String
        Dim iCursor, iEnd, iStartSticky As Integer
        Dim sTemp As String

        'Find all sticky notes.  since sticky notes contain HTML, then they may themselves contain divs. It is necessary to find the last div
        'that is inside the sticky note
        sTemp = sHTML
        iCursor = InStr(sTemp, "<div", CompareMethod.Text)
        Do While iCursor <> 0
            iEnd = InStr(iCursor, sTemp, "</div>", CompareMethod.Text)
            If iEnd = 0 Then GoTo alldone
            'Make sure that there is no <div> tag after the start of this <div> tag, but before the </div> that was found
            If sTemp.ToLower.IndexOf("<div", iCursor, iEnd - iCursor) = -1 Then
                'if no aditional div found, then check that there is a stickynote class inside the div
                iStartSticky = InStr(iCursor, sTemp, "class=""stickynote""", CompareMethod.Text)
                If iStartSticky > 0 And iStartSticky < iEnd Then
                    'Remove this div
                    sTemp = Mid(sTemp, 1, iCursor - 1) & Mid(sTemp, iEnd + 6)
                    iEnd = iCursor
                End If
            Else
                iEnd = iCursor + 1
            End If
            iCursor = InStr(iEnd, sTemp, "<div", CompareMethod.Text)
        Loop

alldone:
        RemoveStickyNotes = sTemp

    End Function

    Public Function ProcessTogglePanels(ByVal sPageHTML As String) As String
        ProcessTogglePanels = sPageHTML

        ProcessTogglePanels = Replace(ProcessTogglePanels, "class=TogglePanel_Heading", "class=""TogglePanel_Heading""", 1, -1, 1)
        Dim sJavascript As String = "onclick=""if(this.parentNode.parentNode.rows.item(1).style.display==''){this.parentNode.parentNode.rows.item(1).style.display='none';this.style.backgroundImage='url(images/col.gif)'}else{this.parentNode.parentNode.rows.item(1).style.display='';this.style.backgroundImage='url(images/exp.gif)'}"""
        ProcessTogglePanels = Replace(ProcessTogglePanels, "class=""TogglePanel_Heading""", "class=""TogglePanel_Heading"" " & sJavascript, 1, -1, 1)
        ProcessTogglePanels = Replace(ProcessTogglePanels, "id=trTogglePanel_Body", "id=""trTogglePanel_Body""", 1, -1, 1)
        ProcessTogglePanels = Replace(ProcessTogglePanels, "id=""trTogglePanel_Body""", "id=""trTogglePanel_Body"" style=""display:none""", 1, -1, 1)
    End Function

    Public Function RemoveObjectTags(ByVal sPageHTML As String) As String
        'Removes any objecttags

        Dim iStart, iEnd As Integer
        Dim sTemp As String
        RemoveObjectTags = sPageHTML

        'find any tags with the tag name "OBJECT"
        sTemp = RemoveObjectTags
        iStart = InStr(sTemp, "<object", CompareMethod.Text)
        Do While iStart <> 0
            iEnd = InStr(iStart, sTemp, "</object>", CompareMethod.Text)
            If iEnd > 0 Then sTemp = Mid(sTemp, 1, iStart - 1) & Mid(sTemp, iEnd + 9)
            iStart = InStr(iStart + 1, sTemp, "<object", CompareMethod.Text)
        Loop
        RemoveObjectTags = sTemp
    End Function

    Public Function ProcessTabs(ByVal sHTML As String) As String
        'This processes tabs on the server. It has the same effect as the tab script on the client
        Dim htmlHead As New HtmlAgilityPack.HtmlDocument
        Dim htmlTabs As New HtmlAgilityPack.HtmlDocument
        Dim tabContents As New HtmlAgilityPack.HtmlDocument
        Dim sTemp, sTabNames, sTabContents As String
        Dim iCount, iLoop As Integer
        Dim sHTML_New, sTabSeparator As String
        ProcessTabs = sHTML
        sHTML_New = sHTML
        For iLoop = 1 To 10
            htmlHead.LoadHtml(sHTML_New)
            If Not IsNothing(htmlHead.GetElementbyId("~tabs")) Then
                htmlTabs.LoadHtml(htmlHead.GetElementbyId("~tabs").OuterHtml)
                sTabNames = ""
                sTabContents = ""
                tabContents.LoadHtml(htmlTabs.DocumentNode.ChildNodes.FindFirst("tbody").OuterHtml)
                For iCount = 0 To tabContents.DocumentNode.ChildNodes(0).ChildNodes.Count - 1
                    If UCase(tabContents.DocumentNode.ChildNodes(0).ChildNodes(iCount).Name) = "TR" Then
                        'This is a row in the table
                        sTemp = tabContents.DocumentNode.ChildNodes(0).ChildNodes(iCount).ChildNodes.FindFirst("td").InnerHtml

                        If InStr(sTemp, "~") > 0 Then
                            sTabSeparator = "~"
                        Else
                            sTabSeparator = ":"
                        End If

                        If sTabNames = "" Then
                            sTabNames = sTabNames & "<div class=""TabSelected"" onclick=""ClickTab(this)"">" & Mid(sTemp, 1, InStr(sTemp, sTabSeparator) - 1) & "</div>"
                            sTabContents = sTabContents & "<div class='TabBodySelected'>" & Mid(sTemp, InStr(sTemp, sTabSeparator) + 1) & "</div>"
                        Else
                            sTabNames = sTabNames & "<div class='TabNotSelected' onclick=""ClickTab(this)"">" & Mid(sTemp, 1, InStr(sTemp, sTabSeparator) - 1) & "</div>"
                            sTabContents = sTabContents & "<div class='TabBodyNotSelected'>" & Mid(sTemp, InStr(sTemp, sTabSeparator) + 1) & "</div>"
                        End If

                    End If
                Next iCount
                sHTML_New = Replace(sHTML_New, "<table id=""~tabs"">", "<div class='TabWrapper'><span>" & sTabNames & "</span><span>" & sTabContents & "</span></div><table id=""~tabs"">", 1, -1, 1)
                htmlHead.LoadHtml(sHTML_New)
                htmlHead.GetElementbyId("~tabs").Remove()
            End If
            sHTML_New = htmlHead.DocumentNode.InnerHtml
        Next iLoop

        ProcessTabs = sHTML_New

    End Function

    Public Function ProcessPopupLinks(ByVal sPageHTML As String, ByVal bStatic As Boolean, ByVal request As HttpRequest) As String
        'Note - Mouse over popups are written to the sdf file in this form:
        ' <A href="somepage.htm" target=_MouseoverPopup>link to page [page:somepage.htm]</A>
        ' This converts them to this form which is compatible with _showpopup.js :
        ' <div id="somepage" class="_MouseoverPopup" style="display:none;position:absolute;">somepage[page:somepage]</div>

        'Click popups use this form:
        ' <A href="somepage.htm" target=_ClickPopup>link to page [page:somepage.htm]</A>
        ' This converts them to this form which is compatible with _showpopup.js :
        ' <div id="somepage" class="_ClickPopup" style="display:none;position:absolute;">somepage[page:somepage]</div>

        Dim iCursor, iLinkCount As Integer
        Dim sMouseoverScript, sClickScript, sPopupClass, sPopupImage As String
        iCursor = InStr(sPageHTML, "<A", CompareMethod.Text)
        Do While iCursor > 0
            Dim sTarget As String = GetTagAttribute(sPageHTML, iCursor, "a", "", "target")
            If UCase(Left(sTarget, 15)) = "_MOUSEOVERPOPUP" Or UCase(Left(sTarget, 11)) = "_CLICKPOPUP" Or UCase(Left(sTarget, 7)) = "_SEARCH" Or UCase(Left(sTarget, 6)) = "_MEDIA" Then
                Dim sIDExisting As String = GetTagAttribute(sPageHTML, iCursor, "a", "", "id")
                'If there is no ID, then create one
                If sIDExisting = "" Then
                    iLinkCount = iLinkCount + 1
                    sIDExisting = "popuplink" & iLinkCount
                    If UCase(Mid(sPageHTML, iCursor, 5)) = "<AREA" Then
                        sPageHTML = sPageHTML.Insert(iCursor + 5, " id=""" & sIDExisting & """ ")
                    Else
                        sPageHTML = sPageHTML.Insert(iCursor + 2, " id=""" & sIDExisting & """ ")
                    End If
                End If


                Dim sLink As String = GetTagAttribute(sPageHTML, 1, "a", sIDExisting, "href")
                sPageHTML = SetTagAttribute(sPageHTML, "a", sIDExisting, "href", "#")
                Dim sL As String = Replace(sLink, "default.aspx?pageid=", "", 1, -1, 1)

                If bStatic Then
                    sLink = Replace(sLink, "default.aspx?pageid=", "", 1, -1, 1) & ".htm"
                Else
                    sLink = Replace(sLink, "default.aspx?pageid=", "page.aspx?pageid=", 1, -1, 1)
                End If

                If UCase(Left(sTarget, 11)) = "_CLICKPOPUP" Or UCase(sTarget) = "_SEARCH" Then
                    If bStatic = False Then
                        sPopupImage = "../_engine/images/publish_delete.gif"
                    Else
                        sPopupImage = "images/publish_delete.gif"
                    End If
                    sClickScript = "onclick=""ShowPopup(event,'div" & sIDExisting & "','click');return false;"""
                    sPageHTML = Replace(sPageHTML, "target=" & sTarget, sClickScript, 1, 1, CompareMethod.Text)
                    sPageHTML = Replace(sPageHTML, "target=""" & sTarget & """", sClickScript, 1, 1, CompareMethod.Text)
                    If UCase(sTarget) = "_SEARCH" Then
                        sPopupClass = "_ClickPopup"
                    Else
                        sPopupClass = sTarget
                    End If
                    'Insert a div at the end of the file  Use class="_ClickPopup"
                    sPageHTML = sPageHTML & "<div id=""div" & sIDExisting & """ class=""" & sPopupClass & """ style=""display:none;position:absolute;"" tabindex=1 " & " onblur=""hidepopup(this.id)""><img src=""" & sPopupImage & """ align=""right"" style=""cursor:pointer"" onclick=""hidepopup2('div" & sIDExisting & "')""/>[page:" & sL & "]</div>"

                End If
                If UCase(Left(sTarget, 15)) = "_MOUSEOVERPOPUP" Or UCase(sTarget) = "_MEDIA" Then
                    sMouseoverScript = "onmouseover=""ShowMouseoverPopup(event,'div" & sIDExisting & "');return false;"" onmouseout=""HideMouseoverPopup(event,'div" & sIDExisting & "')"""
                    sPageHTML = Replace(sPageHTML, "target=" & sTarget, sMouseoverScript, 1, 1, CompareMethod.Text)
                    sPageHTML = Replace(sPageHTML, "target=""" & sTarget & """", sMouseoverScript, 1, 1, CompareMethod.Text)

                    If UCase(sTarget) = "_MEDIA" Then
                        sPopupClass = "_MouseoverPopup"
                    Else
                        sPopupClass = sTarget
                    End If
                    'Insert a div at the end of the file  Use class="_MouseoverPopup"
                    sPageHTML = sPageHTML & "<div id=""div" & sIDExisting & """ class=""" & sPopupClass & """ style=""display:none;position:absolute;"" tabindex=3>" & _
                    "[page:" & sL & "]" & _
                    "</div>"
                End If
            End If

            iCursor = InStr(iCursor + 1, sPageHTML, "<A", CompareMethod.Text)
        Loop

        Return sPageHTML

    End Function

    Public Function GetOuterHTML(ByVal sHTML As String, ByVal sTagName As String, ByVal sTagID As String) As String
        Dim iStart, iEnd As Integer
        Dim bIsInput As Boolean

        GetOuterHTML = ""

        'The tags in the OLE DB files don't have a closing </tag> for the <input> tag
        If UCase(sTagName) = "INPUT" Then bIsInput = True

        iStart = InStr(sHTML, "<" & sTagName, CompareMethod.Text)
        Do While iStart <> 0
            iEnd = InStr(iStart, sHTML, ">", CompareMethod.Text) + 1

            'Extract the target OPEN tag
            Dim sTemp As String = Mid(sHTML, iStart, iEnd - iStart)

            'Make sure the tag has the correct ID
            sTemp = Replace(sTemp, "id=" & sTagID, "id=""" & sTagID & """", 1, -1, 1)
            sTemp = Replace(sTemp, "id='" & sTagID & "'", "id=""" & sTagID & """", 1, -1, 1)
            If InStr(sTemp, "id=""" & sTagID & """", CompareMethod.Text) > 0 Or sTagID = "" Then
                'The ID is correct, so extract the target tag and return it
                If Not bIsInput Then
                    iEnd = InStr(iEnd, sHTML, "</" & sTagName & ">", CompareMethod.Text) + Len(sTagName) + 3
                    GetOuterHTML = Mid(sHTML, iStart, iEnd - iStart)
                Else
                    GetOuterHTML = sTemp
                End If
                GoTo alldone
            End If
            'Loop back and find next occurance of the same tag
            iStart = InStr(iStart + 1, sHTML, "<" & sTagName, CompareMethod.Text)
        Loop
alldone:

    End Function
    Public Function ReplaceTag(ByVal sHTML As String, ByVal sTagName As String, ByVal sTagID As String, ByVal sReplacement As String, ByVal bJustStartTag As Boolean) As String
        Dim iCursor, iEnd, iTagCount As Integer

        ReplaceTag = sHTML
        iCursor = InStr(ReplaceTag, "<" & sTagName, CompareMethod.Text)
        Do While iCursor <> 0
            iTagCount = iTagCount + 1
            If iTagCount > 100 Then GoTo alldone

            If bJustStartTag Then
                iEnd = InStr(iCursor, ReplaceTag, ">", CompareMethod.Text) + 1
            Else
                iEnd = InStr(iCursor, ReplaceTag, "</" & sTagName & ">", CompareMethod.Text) + Len(sTagName) + 3
            End If

            Dim sTempIn As String = Mid(ReplaceTag, iCursor, iEnd - iCursor)
            If GetTagAttribute(sTempIn, 1, sTagName, sTagID, "id") <> "" Or sTagID = "" Then
                ReplaceTag = Mid(ReplaceTag, 1, iCursor - 1) & sReplacement & Mid(ReplaceTag, iEnd)
                GoTo alldone
            End If
            iCursor = InStr(iCursor + 1, ReplaceTag, "<" & sTagName, CompareMethod.Text)
        Loop
alldone:

    End Function

    Public Function SetInnerHTML(ByVal sHTML As String, ByVal sTagName As String, ByVal sTagID As String, ByVal sValue As String) As String
        Dim iStart, iEnd As Integer

        SetInnerHTML = sHTML
        iStart = InStr(SetInnerHTML, "<" & sTagName, CompareMethod.Text)
        Do While iStart <> 0
            iEnd = InStr(iStart, SetInnerHTML, "</" & sTagName & ">", CompareMethod.Text) + Len(sTagName) + 3
            Dim sTempIn As String = Mid(SetInnerHTML, iStart, iEnd - iStart)
            If GetTagAttribute(sTempIn, 1, sTagName, sTagID, "id") <> "" Then
                sTempIn = Mid(sTempIn, 1, InStr(sTempIn, ">", CompareMethod.Text)) & (sValue) & Mid(sTempIn, InStr(sTempIn, "</", CompareMethod.Text))
                SetInnerHTML = Mid(SetInnerHTML, 1, iStart - 1) & sTempIn & Mid(SetInnerHTML, iEnd)
                GoTo alldone
            End If
            'Loop back and get the next occurance of the tag
            iStart = InStr(iStart + 1, SetInnerHTML, "<" & sTagName, CompareMethod.Text)
        Loop
alldone:

    End Function


    Public Function GetRelativePageURLs(ByVal sHTML As String, ByVal sProjectName As String, ByVal request As HttpRequest) As String
        GetRelativePageURLs = sHTML

        'All links will contain the full URL with project name.  This makes relative links start at url/projectname .

        'Get the URL of the current page including the project name
        Dim sBaseHREF As String = request.Url.AbsoluteUri.Substring(0, request.Url.AbsoluteUri.LastIndexOf("/"))
        sBaseHREF = sBaseHREF.Substring(0, sBaseHREF.LastIndexOf("/") + 1)
        sBaseHREF = sBaseHREF & sProjectName & "/"

        GetRelativePageURLs = Replace(GetRelativePageURLs, sBaseHREF, "", 1, -1, 1)
        GetRelativePageURLs = Replace(GetRelativePageURLs, sBaseHREF.Replace(" ", "%20"), "", 1, -1, 1)

        'Check if URL contains code with project name
        Dim sBaseHREF2 As String = request.Url.AbsolutePath
        sBaseHREF2 = Replace(sBaseHREF2, "_engine/ajaxaction.aspx", sProjectName & "/", 1, -1, 1)

        GetRelativePageURLs = Replace(GetRelativePageURLs, "src=""" & sBaseHREF2, "src=""", 1, -1, 1)
        GetRelativePageURLs = Replace(GetRelativePageURLs, "src=""" & sBaseHREF2.Replace(" ", "%20"), "src=""", 1, -1, 1)

        GetRelativePageURLs = Replace(GetRelativePageURLs, "value=""" & sBaseHREF2, "value=""", 1, -1, 1)
        GetRelativePageURLs = Replace(GetRelativePageURLs, "value=""" & sBaseHREF2.Replace(" ", "%20"), "value=""", 1, -1, 1)

        GetRelativePageURLs = Replace(GetRelativePageURLs, "href=""" & sBaseHREF2, "href=""", 1, -1, 1)
        GetRelativePageURLs = Replace(GetRelativePageURLs, "href=""" & sBaseHREF2.Replace(" ", "%20"), "href=""", 1, -1, 1)

        GetRelativePageURLs = Replace(GetRelativePageURLs, "url(" & sBaseHREF2, "url(", 1, -1, 1)
        GetRelativePageURLs = Replace(GetRelativePageURLs, "url(" & sBaseHREF2.Replace(" ", "%20"), "url(", 1, -1, 1)

    End Function

    Public Function GetRelativeURLs(ByVal sHTML As String, ByVal sProjectName As String, ByVal request As HttpRequest, ByVal sSkin As String) As String
        'All links will contain the full URL with project name. But to allow static exports to work correctly all URL links must be relative.
        'Convert all URLs to be relative to the current page
        'Make the anchor tag work by removing the page filename as this link is useless

        GetRelativeURLs = sHTML

        'In ProjectBuilder files, all links will contain the full URL with project name This makes relative links start at url/projectname .
        Dim sBaseHREF As String = request.Url.AbsoluteUri.Substring(0, request.Url.AbsoluteUri.LastIndexOf("/_engine") + 1)
        sBaseHREF = sBaseHREF & sProjectName & "/"

        'Get URL of current page - we need this to remove relative links to the current link
        Dim sBaseHREF_2 As String = request.Url.AbsoluteUri.Substring(0, request.Url.AbsoluteUri.LastIndexOf("/"))
        sBaseHREF_2 = sBaseHREF_2.Substring(0, sBaseHREF_2.LastIndexOf("/") + 1)
        sBaseHREF_2 = sBaseHREF_2 & sProjectName & "/"

        'This generates the path to the current page
        Dim sBaseHREF_LC2 As String = request.Url.AbsolutePath
        sBaseHREF_LC2 = Left(sBaseHREF_LC2, sBaseHREF_LC2.LastIndexOf("/")) & "/"
        sBaseHREF_LC2 = Replace(sBaseHREF_LC2, "%20", " ")

        GetRelativeURLs = Replace(GetRelativeURLs, sBaseHREF_2, "", 1, -1, 1)
        GetRelativeURLs = Replace(GetRelativeURLs, sBaseHREF_2.Replace(" ", "%20"), "", 1, -1, 1)
        GetRelativeURLs = Replace(GetRelativeURLs, sBaseHREF_LC2, "", 1, -1, 1)
        GetRelativeURLs = Replace(GetRelativeURLs, sBaseHREF_LC2.Replace(" ", "%20"), "", 1, -1, 1)

        'Replace links with full project name anchors (e.g. pagename.aspx#anchor) to just links to the anchor (e.g make it work like the Publish Page function does)
        GetRelativeURLs = Replace(GetRelativeURLs, "href=""default.aspx#", "href=""#", 1, -1, 1)

        'Remove project name from src URL
        GetRelativeURLs = Replace(GetRelativeURLs, "src=""/" & Replace(sProjectName, " ", "%20") & "/", "src=""", 1, -1, 1)

        'Make skin image URLs relative
        If sSkin <> "" Then
            GetRelativeURLs = Replace(GetRelativeURLs, "src=""/" & "images_" & sSkin & "/", "src=""" & "images_" & sSkin & "/", 1, -1, 1)
        End If
    End Function

    Public Function AddHeaderContent(ByVal sHTML As String, ByVal Header As System.Web.UI.HtmlControls.HtmlHead) As String
        'Get any additional HEADER content between the tags
        '<!-- Header:  some HTML -->
        'and add this to the HEADER html
        Dim iStart, iEnd As Integer
        Dim sHEADERContent As String
        iStart = InStr(sHTML, "<!-- Header:", CompareMethod.Text)
        If iStart > 0 Then
            iEnd = InStr(iStart, sHTML, "-->", CompareMethod.Binary)
            If iEnd > 0 Then
                sHEADERContent = Mid(sHTML, iStart + 12, iEnd - iStart - 12)
                Dim oLiteral As New System.Web.UI.LiteralControl(sHEADERContent)
                Header.Controls.AddAt(Header.Controls.Count, oLiteral)
            End If
        End If

    End Function
    Public Function IsPageLocked(ByVal sPageID As String, ByVal sProjectName As String, ByVal request As HttpRequest, ByVal Application As HttpApplicationState, ByVal session As HttpSessionState) As String
        'The primary function is to determine if any page is locked
        Dim iCursor As Integer
        Dim dLockedDate As Date
        Dim iDiff As Long
        Dim sLockedBy As String
        Dim sBuild As String
        Dim sLocked() As String
        ReDim sLocked(3)
        IsPageLocked = ""

        sLockedBy = session(sProjectName & "_username")

        For iCursor = 0 To Application.Count - 1
            'Check if there is a lock on this page by someone else
            If IsArray(Application(iCursor)) Then
                If UCase(Application.AllKeys(iCursor)) = "LOCKED_" & UCase(sProjectName) & "_" & UCase(sPageID) Then
                    sLocked = Application(iCursor)
                    'Make sure the lock was not done by this session
                    If UCase(sLocked(1)) <> UCase(session.SessionID) Then
                        If UCase(sLocked(0)) = UCase(sPageID) Then
                            'Determine if time has expired (1 minute)
                            dLockedDate = CDate(sLocked(3))
                            iDiff = DateDiff("S", dLockedDate, Now)
                            If iDiff < 60 Then
                                sBuild = "<lock_message>"
                                sBuild = sBuild & "This page is being edited by another user. Please try again in a few minutes." & vbCrLf & vbCrLf
                                sBuild = sBuild & "Locked by: " & sLocked(2) & vbCrLf
                                sBuild = sBuild & "Lock expires in " & (60 - iDiff) & " seconds." & vbCrLf
                                sBuild = sBuild & "</lock_message>"
                                IsPageLocked = sBuild
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Function

End Module
