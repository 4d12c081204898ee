''' <summary>
''' Searches a help project's pages and returns an HTML fragment holding a search panel, a result
''' count and linked results with text snippets. GetSearchResults opens the project's SQL Server
''' Compact database and prepares the contents XML that decides which pages may appear. It then
''' calls the Search routines, which append "NNN name~!~id" entries to one shared ByRef array. The
''' three-digit rank prefix lets a string sort put lower ranks first, and most routines skip pages
''' that are already listed. Call order matters: raw page text is searched first, embedded-page
''' lookups read earlier matches, and page names come last.
''' </summary>
Module _Search
    ''' <summary>
    ''' Reads searchtext, filter and condition from the query string and builds the panel and the
    ''' scripts that reset the surrounding page. When there is search text, it also collects, sorts
    ''' and renders the matches. The shared connection cn is opened here and closed on both return
    ''' paths. The helper searches open their own connections to each project database they visit.
    ''' </summary>
    Public Function GetSearchResults(ByVal sProjectName As String, _
                                     ByVal request As System.Web.HttpRequest, _
                                     ByVal session As System.Web.SessionState.HttpSessionState, _
                                     ByVal server As System.Web.HttpServerUtility, _
                                     ByVal Application As System.Web.HttpApplicationState, _
                                     ByVal sPageFormat As String) As String


        Dim cn As SqlServerCe.SqlCeConnection
        Dim iPos, iMatchPos, i1, i2, IBaseFolder, i3 As Integer
        Dim sPageList As String
        Dim sResponse, sProjFile As String
        Dim sProjectPath As String
        Dim sProjectsPath, sProjectFile, sHTML, sContentsXML As String
        Dim sMatchName, sMatchID, sMessage, sPageDesc As String
        Dim sScriptSection As String = Nothing
        Dim iEPProjectPos As Integer
        Dim sEXProjectsFile, sEXProjectsPath As String

        Dim sMatches(0) As String
        Dim sMatchesFinal(0) As String
        Dim sEmbeddedProjects(0) As String
        Dim sBaseFolder, sSearchText, sSearchFilter, sSearchCondition, sSkinName, sUserName As String
        Dim sVariables(2, 1) As String

        ' Missing query values come back as Nothing, which VB compares equal to "", so an absent
        ' condition falls into the default branch below.
        sSearchText = request.QueryString("searchtext")
        sSearchFilter = request.QueryString("filter")
        sSearchCondition = request.QueryString("condition")

        ' The session default is a display label such as "All Words", and it is mapped to the
        ' token the Search routines test. A default that matches none of the four leaves the
        ' condition empty. The routines then use their single substring LIKE branch, the same one
        ' they use for EXACTPHRASE.
        If sSearchCondition = "" Then
            If UCase(session(sProjectName & "_prop_DefaultSearchCondition")) = "EXACT PHRASE" Then sSearchCondition = "EXACTPHRASE"
            If UCase(session(sProjectName & "_prop_DefaultSearchCondition")) = "ALL WORDS" Then sSearchCondition = "ALLWORDS"
            If UCase(session(sProjectName & "_prop_DefaultSearchCondition")) = "ANY WORDS" Then sSearchCondition = "ANYWORDS"
            If UCase(session(sProjectName & "_prop_DefaultSearchCondition")) = "PAGE NAMES ONLY" Then sSearchCondition = "PAGENAMESONLY"
        End If

        sProjectPath = ProjPath(request)
        ' sProjectPath must end with a separator, because data\project.sdf is appended to it
        ' directly. Removing the project name and one separator gives the parent folder. For
        ' "C:\Projects\Demo\" and "Demo", Left takes 17-4-1 = 12 characters, giving
        ' "C:\Projects\". Other project databases are then reached as sProjectsPath & folder &
        ' "\data\project.sdf".
        sProjectsPath = Left(sProjectPath, Len(sProjectPath) - Len(sProjectName) - 1)

        ' This connection serves the host project for the whole request and is handed to the
        ' helpers below.
        cn = New SqlServerCe.SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        cn.Open()

        ' Preload the sContentsXML with the project contents
        ' We will merge embedded projects into this variable if required
        sContentsXML = GetContentsXML(cn)
        sSkinName = session(sProjectName & "_skin")
        ' Double quotes are dropped, so text typed inside quotes is searched without them.
        sSearchText = Replace(sSearchText, """", "")

        ' Embedded projects are merged into the contents XML and listed in sEmbeddedProjects. The
        ' Search routines treat element 0 as the host project, whose page IDs carry no prefix.
        ' They treat later elements as sibling folders whose page IDs become "folder:id".
        sContentsXML = getEmbeddedProjects(sProjectPath, sProjectName, sContentsXML, sEmbeddedProjects, session, False)


        ' Hidden and admin nodes are removed only for users who hold none of the three
        ' page-management permissions. Every routine drops a match whose page name is not found in
        ' this XML, so removing a node keeps that page out of the results.
        If UCase(session(sProjectName & "_perm_addpages")) <> "TRUE" And UCase(session(sProjectName & "_perm_deletepages")) <> "TRUE" And UCase(session(sProjectName & "_perm_editpageproperties")) <> "TRUE" Then
            sContentsXML = GetXML_noHidden(sContentsXML, sSkinName)
            sContentsXML = GetXML_noAdmin(sContentsXML)
        End If

        ' The panel is built before the section filter is applied, so its filter list still offers
        ' every top-level section.
        sMessage = DisplayAdvancedOptions(sProjectPath, session(sProjectName & "_format"), sSearchText, sSearchFilter, sSearchCondition, sContentsXML, cn)

        ' An empty filter or "searchall" keeps the whole tree. A filter that fails yields an empty
        ' tree, so no page name resolves and every match is dropped.
        If UCase(sSearchFilter) <> "SEARCHALL" And sSearchFilter <> "" Then
            sContentsXML = GetXML_applyFilter(sContentsXML, sSearchFilter)
            If sContentsXML = "error" Then sContentsXML = "<Tree></Tree>"
        End If

        If UCase(session(sProjectName & "_perm_editpages")) = "TRUE" Then
            sResponse = "<script type=""text/javascript"">" & vbCrLf
            sResponse &= "parent.document.getElementById('divPublishPageButton').style.display = 'none';" & vbCrLf
            sResponse &= "parent.document.getElementById('divEditPageButton').style.display = 'none';" & vbCrLf
            sResponse &= "parent.document.getElementById('divEditPageHeaderButton').style.display = 'none';" & vbCrLf
            sResponse &= "</script>" & vbCrLf
        End If


        sResponse &= "<script type=""text/javascript"">" & vbCrLf
        ' In frames format the results run inside a frame, so the scripts reach the parent
        ' document; otherwise they address the current document.
        If UCase(session(sProjectName & "_format")) = "FRAMES" Then
            sResponse = sResponse & "parent.document.getElementById('tbltransparency').style.display = 'none';"
            sResponse = sResponse & "parent.document.getElementById('tdtransparency').innerHTML = '';"
            sResponse = sResponse & "parent.document.getElementById('divSuggest').innerHTML = '';"
            sResponse = sResponse & "parent.document.getElementById('divSuggest').style.display = 'none';"
        Else
            sResponse = sResponse & "document.getElementById('tbltransparency').style.display = 'none';"
            sResponse = sResponse & "document.getElementById('tdtransparency').innerHTML = '';"
            sResponse = sResponse & "document.getElementById('divSuggest').innerHTML = '';"
            sResponse = sResponse & "document.getElementById('divSuggest').style.display = 'none';"
        End If
        sResponse = sResponse & "</script>" & vbCrLf


        ' The literal text "undefined", in any case, is handled like an empty search. Only the
        ' panel and scripts are returned and no search runs.
        If UCase(sSearchText) = "UNDEFINED" Or sSearchText = "" Then
            cn.Close()
            Return sMessage & sResponse

        Else
            ' PAGENAMESONLY skips every content search. SearchRawPages adds entries without
            ' checking for duplicates, so it runs first. The later routines skip pages already
            ' listed, so a page keeps the rank of the first routine that found it.
            ' SearchEmbeddedPages reads the matches gathered so far, so it must follow the other
            ' content searches.
            If UCase(sSearchCondition) <> "PAGENAMESONLY" Then
                '*************************
                '** ADVANCED SEARCH PROPERTIES
                'PAGENAMESONLY
                '*************************
                SearchRawPages(sProjectsPath, sSearchText, sContentsXML, sEmbeddedProjects, sMatches, sSearchCondition, request, session)
                SearchKeywords(sProjectsPath, sSearchText, sContentsXML, sEmbeddedProjects, sMatches, sSearchCondition)
                SearchVariables(sProjectsPath, sSearchText, sContentsXML, sEmbeddedProjects, sMatches, cn, sSearchCondition)
                SearchFileNames(sSearchText, sProjectPath, sProjectsPath, sContentsXML, sEmbeddedProjects, sMatches)
                SearchComments(sSearchText, sContentsXML, sEmbeddedProjects, sMatches, cn, sSearchCondition)
                SearchEmbeddedPages(sSearchText, sContentsXML, sEmbeddedProjects, sMatches, cn, sSearchCondition)
            End If
            ' Page names are searched for every condition and last, so a page already found by
            ' content keeps its content rank instead of 989.
            SearchPageNames(sProjectsPath, sSearchText, sEmbeddedProjects, sMatches, sSearchCondition, sContentsXML)

            ' Sort the list
            Array.Sort(sMatches)

            ' Ranks are zero-padded to three digits, so string order is rank order. Keyword hits
            ' and embedding pages (001) sort before name hits (989), which sort before file,
            ' comment and variable hits (997). Slot 0 is never filled and stays Nothing, which the
            ' default comparer sorts before any string, so the loop starts at 1.
            For iMatchPos = 1 To UBound(sMatches)
                ' An entry such as "989 Install Guide~!~12" splits into "989 Install Guide" and
                ' the ID "12". Mid from 5 then removes the rank and its space, leaving "Install
                ' Guide".
                iPos = InStr(sMatches(iMatchPos), "~!~")
                If Not iPos = 0 Then
                    sMatchName = Mid(sMatches(iMatchPos), 1, iPos - 1)
                    sMatchID = Mid(sMatches(iMatchPos), iPos + 3)

                    sMatchName = Mid(sMatchName, 5)

                    sPageDesc = GetSearchPageDesc(sProjectName, sProjectPath, sMatchID, sMatchName, sContentsXML, sSearchText, request, session, cn)
                    ' IDs set by SearchPageNames start with "{external}", so the marker sits at
                    ' position 1. The URL is everything after its 10 characters, and sMatchID
                    ' becomes empty, giving loadpage('', url). Such links are shown without a
                    ' description.
                    iEPProjectPos = InStr(sMatchID, "{external}", CompareMethod.Text)
                    If iEPProjectPos > 0 Then
                        sEXProjectsFile = Mid$(sMatchID, iEPProjectPos + 10)
                        sMatchID = Mid$(sMatchID, 1, iEPProjectPos - 1)
                        sHTML = sHTML & "<a href=""#"" onclick=""parent.loadpage('" & sMatchID & "','" & sEXProjectsFile & "');return false;"">" & sMatchName & "</a><br/>"
                    Else
                        sHTML = sHTML & "<a href=""#"" onclick=""parent.loadpage('" & sMatchID & "');return false;"">" & sMatchName & "</a><div class=""SearchResultsDesc"">" & sPageDesc & "</div>"
                    End If
                End If
            Next iMatchPos

            ' Because slot 0 holds no match, UBound equals the number of entries added.
            sMessage = sMessage & "<div class=""SearchResultsMessage"">Found " & UBound(sMatches) & " results matching your search</div>"

            ' Bracketed variable placeholders left in names or snippets are replaced, ignoring
            ' case, with the current dynamic values, HTML-encoded. This runs only when the session
            ' permission is exactly "FALSE". A missing value gives an empty string and leaves the
            ' placeholders in place.
            If InStr(sHTML, "[") > 0 And UCase(session(sProjectName & "_perm_editpageproperties")) = "FALSE" Then
                Dim sVariableName As String
                Dim sVariableValue As String
                sVariables = GetVariableValues("", sProjectPath, sSkinName, session, Application, True, True, "dynamic", False, cn, request, "")
                ' Row 1 holds variable names and row 2 their values; columns start at 1 and empty
                ' names are skipped.
                For i3 = 1 To UBound(sVariables, 2)
                    If sVariables(1, i3) <> "" Then
                        sVariableName = sVariables(1, i3)
                        sVariableValue = sVariables(2, i3)
                        sVariableValue = server.HtmlEncode(sVariableValue)
                        sHTML = Replace(sHTML, "[" & sVariableName & "]", sVariableValue, , , CompareMethod.Text)
                    End If
                Next
            End If

            ' The panel and count come first. The search is then logged with its text and filter
            ' before the connection closes.
            sHTML = sMessage & "<div class=""searchresults"">" & sHTML & "</div>"

            ' Add to the project log file
            RecordAction(sProjectName, cn, "", "Search", "Searched for '" & sSearchText & "' (" & sSearchFilter & ")", session, request)
            cn.Close()
            ' The reset script block is written both before and after the result HTML.
            Return sResponse & sHTML & sResponse
        End If
    End Function
    ''' <summary>
    ''' Builds a plain-text snippet of about 250 characters around the first occurrence of the
    ''' search text in a page. The stored HTML is fetched by ID, and its variable placeholders and
    ''' conditional content are resolved for the current skin and user. Tags are then stripped
    ''' through HtmlAgilityPack before the window is cut and the search text is wrapped in a
    ''' highlight span.
    ''' </summary>
    Public Function GetSearchPageDesc(ByVal sProjectName As String, ByVal sProjectPath As String, ByVal sMatchID As String, ByVal sMatchName As String, ByVal sContentsXML As String, ByVal sSearchText As String, ByVal request As System.Web.HttpRequest, ByVal session As System.Web.SessionState.HttpSessionState, ByVal cn As SqlServerCe.SqlCeConnection) As String
        Dim doc As New HtmlAgilityPack.HtmlDocument
        Dim iPos, i1, i2 As Integer
        Dim oCmd As SqlServerCe.SqlCeCommand
        Dim oRs As SqlServerCe.SqlCeDataReader
        Dim sResponse, sProjFile, sHTML, sSQL As String
        Dim sVariables(2, 1) As String

        sSQL = "Select * from [_HelpPages] where [id] = @id"
        oCmd = New SqlServerCe.SqlCeCommand(sSQL, cn)
        oCmd.Parameters.AddWithValue("@id", sMatchID)
        oRs = oCmd.ExecuteReader
        ' Only the host project's database is read. When no row matches, sHTML stays Nothing and
        ' the later steps see an empty page.
        If oRs.Read Then
            sHTML = "" & oRs("html")
        End If
        oRs.Close()
        oCmd.Dispose()

        ' Placeholders are resolved before tags are stripped, so the snippet shows the values a
        ' reader would see.
        sVariables = GetPageVariableValues(sHTML, sProjectName, sProjectPath, sMatchID, sMatchName, sContentsXML, session, "dynamic", cn, request)

        Dim sVariableName As String
        Dim sVariableValue As String


        For i1 = 1 To UBound(sVariables, 2)
            If sVariables(1, i1) <> "" Then
                sVariableName = sVariables(1, i1)
                sVariableValue = sVariables(2, i1)
                sHTML = Replace(sHTML, "[" & sVariableName & "]", sVariableValue, , , CompareMethod.Text)
            End If
        Next

        'Re-wire conditional content
        sHTML = InsertConditionalContent(sProjectPath, sHTML, session(sProjectName & "_skin"), session(sProjectName & "_username"), cn)

        ' Wrapping the HTML in a div with a known id lets InnerText return all the visible text of
        ' the page as one string.
        doc.LoadHtml("<div id='_div_search_'>" & sHTML & "</div>")
        sResponse = doc.GetElementbyId("_div_search_").InnerText
        iPos = InStr(sResponse, sSearchText, CompareMethod.Text)
        ' The window starts 20 characters before the match, so a match at 50 gives a window from
        ' 30. A match before position 21, or no match (0), is raised to 21, so the window starts
        ' at 1.
        If iPos < 21 Then iPos = 21
        sResponse = Mid(sResponse, iPos - 20, 250)
        ' Text up to the first space is dropped so the snippet does not open mid-word. When the
        ' window starts at 1, this also removes the page's first word.
        iPos = InStr(sResponse, " ")
        If iPos > 0 Then
            sResponse = Mid(sResponse, iPos + 1)
        End If
        ' The tail after the last space is cut so the snippet does not end mid-word; a window with
        ' no space is kept whole.
        If sResponse.LastIndexOf(" ") > -1 Then
            sResponse = Mid(sResponse, 1, sResponse.LastIndexOf(" "))
        End If

        ' Replace ignores case but inserts the encoded search text as typed, so a highlighted word
        ' shows the query's casing rather than the page's.
        sResponse = Replace(sResponse, sSearchText, "<span class=""SearchResultsHighlight"">" & System.Web.HttpUtility.HtmlEncode(sSearchText) & "</span>", , , CompareMethod.Text)

        Return sResponse
    End Function
    ''' <summary>
    ''' Builds the advanced-search panel: a text box pre-filled with the current search text, a
    ''' condition list and a section filter list. Every label comes from GetTranslationValue, with
    ''' the English text as its fallback. The option values are the lowercase tokens that
    ''' GetSearchResults compares after UCase.
    ''' </summary>
    Public Function DisplayAdvancedOptions(ByVal sProjectPath As String, _
                                           ByVal sFormat As String, _
                                           ByVal sSearchText As String, _
                                           ByVal sSearchFilter As String, _
                                           ByVal sSearchCondition As String, _
                                           ByVal sContentsXML As String, _
                                           ByRef cn As SqlServerCe.SqlCeConnection) As String
        Dim sResponse As String
        Dim sFilterList As String = ""
        Dim sExact As String = ""
        Dim sAll As String = ""
        Dim sAny As String = ""
        Dim sJavaFunction As String
        Dim sJavaInputSearch As String

        Dim sSearchTitle As String
        Dim sForSearchFor As String
        Dim sCondition As String
        Dim sFilter As String
        Dim sExactPhrase As String
        Dim sAllWords As String
        Dim sAnyWords As String
        Dim sPageNamesOnly As String
        Dim sPageNamesOnlySelected As String = ""

        sSearchTitle = GetTranslationValue(sProjectPath, "Search", "Search", cn)
        sForSearchFor = GetTranslationValue(sProjectPath, "Search For", "Search For", cn)
        sCondition = GetTranslationValue(sProjectPath, "Condition", "Condition", cn)
        sFilter = GetTranslationValue(sProjectPath, "Filter", "Filter", cn)
        sExactPhrase = GetTranslationValue(sProjectPath, "Exact Phrase", "Exact Phrase", cn)
        sAllWords = GetTranslationValue(sProjectPath, "All Words", "All Words", cn)
        sAnyWords = GetTranslationValue(sProjectPath, "Any Words", "Any Words", cn)
        sPageNamesOnly = GetTranslationValue(sProjectPath, "Page Names Only", "Page Names Only", cn)

        ' At most one condition option is marked. An empty or unknown condition marks none, so the
        ' browser shows the first option, exact phrase.
        If UCase(sSearchCondition) = "EXACTPHRASE" Then sExact = "selected"
        If UCase(sSearchCondition) = "ALLWORDS" Then sAll = "selected"
        If UCase(sSearchCondition) = "ANYWORDS" Then sAny = "selected"
        If UCase(sSearchCondition) = "PAGENAMESONLY" Then sPageNamesOnlySelected = "selected"

        ' The button and key handlers call the page's search functions, through parent in frames
        ' format. They pass the current text, condition and filter values.
        If UCase(sFormat) = "FRAMES" Then
            sJavaFunction = "onclick=""parent.DisplaySearch(document.getElementById('txtAdvancedSearch').value, document.getElementById('lstSearchCondition').value, document.getElementById('lstSearchFilter').value)"""
            sJavaInputSearch = "onkeypress=""return parent.SearchKeyPress(this.value, event);"""
        Else
            sJavaFunction = "onclick=""DisplaySearch(document.getElementById('txtAdvancedSearch').value, document.getElementById('lstSearchCondition').value, document.getElementById('lstSearchFilter').value)"""
            sJavaInputSearch = "onkeypress=""return SearchKeyPress(this.value, event);"""
        End If


        sResponse = ""
        sResponse = sResponse & "<div class=""AdvancedOptionsPanel"">"
        ' The search text is HTML-encoded because it is written into the value attribute.
        sResponse = sResponse & "<div class=""SearchTextLabel"">" & sForSearchFor & ":<input id=""txtAdvancedSearch"" value=""" & System.Web.HttpUtility.HtmlEncode(sSearchText) & """ " & sJavaInputSearch & "/>" & _
                                "<input type=""button"" value=""" & sSearchTitle & """ class=""AdvancedSearchButton"" " & sJavaFunction & "/>" & _
                                "</div>"

        sResponse = sResponse & "<div class=""SearchFilterLabel"">" & sCondition & ":"
        sResponse = sResponse & "<select id=""lstSearchCondition"">"
        sResponse = sResponse & "<option " & sExact & " value=""exactphrase"">" & sExactPhrase & "</option>"
        sResponse = sResponse & "<option " & sAll & " value=""allwords"">" & sAllWords & "</option>"
        sResponse = sResponse & "<option " & sAny & " value=""anywords"">" & sAnyWords & "</option>"
        sResponse = sResponse & "<option " & sPageNamesOnlySelected & " value=""pagenamesonly"">" & sPageNamesOnly & "</option>"


        sResponse = sResponse & "</select>"
        sResponse = sResponse & "</div>"

        sResponse = sResponse & "<div class=""SearchConditionLabel"">" & sFilter & ":" & BuildFilterList(sProjectPath, sContentsXML, sSearchFilter, cn) & "</div>"

        sResponse = sResponse & "</div>"

        Return sResponse
    End Function

    ''' <summary>
    ''' Builds the section filter drop-down from the contents XML. The first option, "searchall", is
    ''' always written and marked selected. Each Node element at depth 1 that has children then
    ''' becomes an option, with its Value attribute as the value and its Text attribute as the
    ''' label. A section equal to the current filter, ignoring case, is also marked selected.
    ''' </summary>
    Public Function BuildFilterList(ByVal sProjectPath As String, ByVal sContentsXML As String, ByVal sSearchFilter As String, ByRef cn As SqlServerCe.SqlCeConnection) As String

        Dim objReader As System.Xml.XmlTextReader
        Dim sFilterList As String = ""
        Dim sText, sValue, sChecked As String
        Dim sAllSections As String

        sAllSections = GetTranslationValue(sProjectPath, "all sections", "all sections", cn)


        ' XmlTextReader walks the string once. Depth counts from the root element at 0, so depth 1
        ' means a top-level node.
        Dim strReader As New System.IO.StringReader(sContentsXML)
        objReader = New System.Xml.XmlTextReader(strReader)


        sFilterList = "<select id=""lstSearchFilter"" >"
        sFilterList = sFilterList & "<option selected value=""searchall"">(" & sAllSections & ")</option>"
        With objReader
            While .Read

                ' End tags also report the name Node, so IsStartElement keeps only opening tags.
                ' Self-closing nodes have no children and are not offered as sections.
                If UCase(.Name) = "NODE" Then
                    If .IsStartElement Then

                        sValue = .GetAttribute("Value")
                        sText = .GetAttribute("Text")

                        If .Depth = 1 And Not .IsEmptyElement Then
                            If UCase(sSearchFilter) = UCase(sValue) Then
                                sFilterList = sFilterList & "<option selected value=""" & sValue & """>" & sText & "</option>"
                            Else
                                sFilterList = sFilterList & "<option value=""" & sValue & """>" & sText & "</option>"
                            End If

                        End If

                    End If

                End If
            End While
        End With
        objReader.Close()

        sFilterList = sFilterList & "</select>"

        Return sFilterList

    End Function

    ''' <summary>
    ''' Finds pages whose attached files have names containing the search text. For each project
    ''' database it reads the pages whose HTML holds the literal [file folder] placeholder and lists
    ''' the files in that project's data\&lt;page id&gt;\ folder. It adds one 997-ranked entry per
    ''' page, not per file. The search condition is not consulted: the whole text must appear in a
    ''' file name, ignoring case.
    ''' </summary>
    Public Sub SearchFileNames(ByVal sSearchText As String, ByVal sProjectPath As String, ByVal sProjectsPath As String, ByVal sContentsXML As String, ByVal sMergeArray() As String, ByRef sMatches() As String)
        Dim bFound As Boolean
        Dim dInfo As System.IO.DirectoryInfo
        Dim FileFound As System.IO.FileInfo
        Dim iPos, iMatchPos, iMatchFound, iSize As Integer
        Dim cn As SqlServerCe.SqlCeConnection
        Dim cm As SqlServerCe.SqlCeCommand
        Dim rs As SqlServerCe.SqlCeDataReader

        Dim sFileName, sNodeID, sPageName As String
        Dim sPageID, sLastField As String

        For iPos = 0 To UBound(sMergeArray)
            ' Each project in sMergeArray has its own database, which is opened and closed within
            ' one pass of this loop.
            cn = New SqlServerCe.SqlCeConnection("Data Source = " & sProjectsPath & sMergeArray(iPos) & "\data\project.sdf")
            cn.Open()

            ' In a LIKE pattern "[[]" matches a literal bracket, so this selects pages containing
            ' the text "[file folder]".
            sLastField = "SELECT * from [_HelpPages] where [html] Like '%[[]file folder]%'"
            cm = New SqlServerCe.SqlCeCommand(sLastField, cn)
            rs = cm.ExecuteReader

            While rs.Read
                ' Pages that have no data\<id>\ folder are passed over.
                sPageID = rs("id")

                ' * Create a new DirectoryInfo object for the current directory
                If System.IO.Directory.Exists(sProjectsPath & sMergeArray(iPos) & "\data\" & sPageID & "\") Then
                    dInfo = New System.IO.DirectoryInfo(sProjectsPath & sMergeArray(iPos) & "\data\" & sPageID & "\")
                    Dim FileArray() As System.IO.FileInfo = dInfo.GetFiles()

                    ' * Search each array for the search text
                    ' * Start with the files
                    For Each FileFound In FileArray
                        sFileName = FileFound.Name
                        If InStr(sFileName, sSearchText, CompareMethod.Text) > 0 Then
                            ' We found the search text, need to check if page ID exists

                            If iPos > 0 Then
                                ' Pages from embedded projects get "folder:" before their ID, the
                                ' same form the other routines look up in the merged contents XML.
                                ' Host pages keep the bare ID.
                                sNodeID = sMergeArray(iPos) & ":" & rs("id")
                            Else
                                sNodeID = "" & rs("id")
                            End If
                            sPageName = GetXMLPageName(sNodeID, sContentsXML)
                            bFound = False
                            ' Mid from 5 strips the four-character "NNN " rank prefix, so a page
                            ' already listed under any rank counts as found.
                            For iMatchPos = 1 To UBound(sMatches)
                                If sPageName & "~!~" & sNodeID = Mid(sMatches(iMatchPos), 5) Then
                                    bFound = True
                                End If
                            Next iMatchPos
                            ' An empty name means the page is not in the contents XML, for example
                            ' because it was hidden or filtered out, so it is not listed.
                            If bFound = False And Not sPageName = "" Then
                                iMatchFound = UBound(sMatches) + 1
                                ReDim Preserve sMatches(iMatchFound)
                                sMatches(iMatchFound) = "997 " & sPageName & "~!~" & sNodeID
                            End If
                        End If
                    Next

                    dInfo = Nothing
                End If

            End While
            rs.Close()
            cm.Dispose()
            cm = Nothing
            cn.Close()
        Next


    End Sub
    ''' <summary>
    ''' Adds pages whose comments match the search, ranked 997. Only the host project's comments are
    ''' read, through the shared connection, so page IDs are used without a project prefix.
    ''' </summary>
    Public Sub SearchComments(ByVal sSearchText As String, ByVal sContentsXML As String, ByVal sMergeArray() As String, ByRef sMatches() As String, ByRef cn As SqlServerCe.SqlCeConnection, ByVal sSearchCondition As String)
        ' Single quotes are doubled because the text is placed inside SQL string literals below.
        sSearchText = Replace(sSearchText, "'", "''")
        Dim iPos, iMatchPos, iMatchFound As Integer
        Dim rs As SqlServerCe.SqlCeDataReader
        Dim cmd As SqlServerCe.SqlCeCommand
        Dim sMessage, sLastField, sPageID, sPageName, sProjPath, sWHERECLAUSE, sSEPERATOR As String
        Dim bFound As Boolean

        ' Get the correct WHERE clause
        If UCase(sSearchCondition) = "ANYWORDS" Then
            sSEPERATOR = "OR"
            sWHERECLAUSE = BuildWhereClause(sSearchText, "or", "comment")
        Else
            If UCase(sSearchCondition) = "ALLWORDS" Then
                sSEPERATOR = "AND"
                sWHERECLAUSE = BuildWhereClause(sSearchText, "and", "comment")
            Else
                sSEPERATOR = "NORMAL"
                sWHERECLAUSE = "WHERE [comment] Like '%" & sSearchText & "%'"
            End If
        End If


        ' ANYWORDS and ALLWORDS test each space-separated word through BuildWhereClause. Any other
        ' condition, including EXACTPHRASE and empty, searches the whole text as one substring.
        sLastField = "SELECT * from [_Comments] " & sWHERECLAUSE
        cmd = New SqlServerCe.SqlCeCommand(sLastField, cn)
        rs = cmd.ExecuteReader

        While rs.Read
            sPageID = "" & rs("pageid")

            sPageName = GetXMLPageName(sPageID, sContentsXML)

            bFound = False
            For iMatchPos = 1 To UBound(sMatches)
                If sPageName & "~!~" & sPageID = Mid(sMatches(iMatchPos), 5) Then
                    bFound = True
                End If
            Next iMatchPos
            If bFound = False And Not sPageName = "" Then
                iMatchFound = UBound(sMatches) + 1
                ReDim Preserve sMatches(iMatchFound)
                sMatches(iMatchFound) = "997 " & sPageName & "~!~" & sPageID
            End If
        End While
        rs.Close()
        cmd.Dispose()

    End Sub
    ''' <summary>
    ''' Adds host pages that embed an already matched page through a [page:ID] placeholder, ranked
    ''' 001 so they sort before other results. It reads sMatches, so it must run after the content
    ''' searches. Entries it adds are visible to rows read later, so a page that embeds such a page
    ''' is also picked up if it comes later in the read.
    ''' </summary>
    Public Sub SearchEmbeddedPages(ByVal sSearchText As String, ByVal sContentsXML As String, ByVal sMergeArray() As String, ByRef sMatches() As String, ByRef cn As SqlServerCe.SqlCeConnection, ByVal sSearchCondition As String)
        Dim bFound, bFoundMatch As Boolean
        Dim iPos, iMatchPos As Integer
        Dim iMatchFound As Integer
        Dim rs As SqlServerCe.SqlCeDataReader
        Dim cmd As SqlServerCe.SqlCeCommand
        Dim sMessage, sLastField, sPageID, sPageName, sProjPath As String

        ' The LIKE only narrows the rows; the exact placeholder is checked for each match below.
        sLastField = "SELECT * from [_HelpPages] WHERE [HTML] Like '%[page:%'"
        cmd = New SqlServerCe.SqlCeCommand(sLastField, cn)
        rs = cmd.ExecuteReader

        While rs.Read
            sPageID = "" & rs("id")
            bFound = False
            For iMatchPos = 1 To UBound(sMatches)
                ' The ID is the text after "~!~", including any project prefix. A match "997
                ' Setup~!~docs:12" is therefore looked for as "[page:docs:12]".
                Dim sID As String = Mid(sMatches(iMatchPos), InStr(sMatches(iMatchPos), "~!~") + 3)
                If InStr(rs("html"), "[page:" & sID & "]", CompareMethod.Text) > 0 Then
                    bFound = True
                    ' One embedded match is enough to list the page.
                    Exit For
                End If
            Next iMatchPos
            If bFound Then
                bFoundMatch = False
                ' If we found one, then see if it is already in the file list
                For iMatchPos = 1 To UBound(sMatches)
                    ' This duplicate check compares IDs only, unlike the name-and-ID comparison
                    ' used by the other routines.
                    Dim sID As String = Mid(sMatches(iMatchPos), InStr(sMatches(iMatchPos), "~!~") + 3)

                    If sPageID = sID Then
                        bFoundMatch = True
                    End If
                Next iMatchPos
                If bFoundMatch = False Then
                    sPageName = GetXMLPageName(sPageID, sContentsXML)
                    If Not sPageName = "" Then
                        iMatchFound = UBound(sMatches) + 1
                        ReDim Preserve sMatches(iMatchFound)
                        sMatches(iMatchFound) = "001 " & sPageName & "~!~" & sPageID
                    End If
                End If
            End If
        End While
        rs.Close()
        cmd.Dispose()
        cmd = Nothing
    End Sub
    ''' <summary>
    ''' Finds pages that show a matching variable. Variables whose value matches the search are read
    ''' from the host project. For each one, every project database is opened and scanned for pages
    ''' containing "[variable name]", and each such page is added with rank 997. The work grows with
    ''' matching variables times projects, since a connection is opened for each pair.
    ''' </summary>
    Public Sub SearchVariables(ByVal sProjectsPath As String, ByVal sSearchText As String, ByVal sContentsXML As String, ByVal sMergeArray() As String, ByRef sMatches() As String, ByRef cn As SqlServerCe.SqlCeConnection, ByVal sSearchCondition As String)
        Dim bFound, bFoundVar As Boolean
        Dim iPos, iMatchPos As Integer
        Dim iMatchFound As Integer
        Dim rs As SqlServerCe.SqlCeDataReader
        Dim rs2 As SqlServerCe.SqlCeDataReader
        Dim cmd, cmd2 As SqlServerCe.SqlCeCommand
        Dim cn2 As SqlServerCe.SqlCeConnection
        Dim sMessage, sCount, sLastField, sPageID, sPageName, sProjPath As String
        Dim sSystemPageName As String = ""

        sSearchText = Replace(sSearchText, "'", "''")

        Dim sSEPERATOR, sCriteria As String

        If UCase(sSearchCondition) = "ANYWORDS" Then
            sSEPERATOR = "OR"
            sCriteria = BuildWhereClause(sSearchText, "or", "Variable Value")
        Else
            If UCase(sSearchCondition) = "ALLWORDS" Then
                sSEPERATOR = "AND"
                sCriteria = BuildWhereClause(sSearchText, "and", "Variable Value")
            Else
                sSEPERATOR = "NORMAL"
                sCriteria = "WHERE [Variable Value] Like '%" & sSearchText & "%'"
            End If
        End If

        sLastField = "SELECT * from [_variables] " & sCriteria

        cmd = New SqlServerCe.SqlCeCommand(sLastField, cn)
        rs = cmd.ExecuteReader

        While rs.Read

            For iPos = 0 To UBound(sMergeArray)
                cn2 = New SqlServerCe.SqlCeConnection("Data Source = " & sProjectsPath & sMergeArray(iPos) & "\data\project.sdf")
                cn2.Open()
                sLastField = "Select * from [_HelpPages] WHERE [HTML] Like @pattern"
                cmd2 = New SqlServerCe.SqlCeCommand(sLastField, cn2)
                ' The parameterised LIKE finds pages containing the variable name anywhere. The
                ' bracketed form is confirmed below, ignoring case, so a name that appears only as
                ' plain text is not counted.
                cmd2.Parameters.AddWithValue("@pattern", "%" & rs("variable name") & "%")
                rs2 = cmd2.ExecuteReader
                While rs2.Read
                    ' Check that our variable is actually in the html ([variable name])
                    If InStr(rs2("HTML"), "[" & rs("variable name") & "]", CompareMethod.Text) > 0 Then
                        If iPos > 0 Then
                            sPageID = sMergeArray(iPos) & ":" & rs2("id")
                        Else
                            sPageID = "" & rs2("id")
                        End If
                        sSystemPageName = GetXMLPageName(sPageID, sContentsXML)
                        bFound = False
                        For iMatchPos = 1 To UBound(sMatches)
                            If sSystemPageName & "~!~" & sPageID = Mid(sMatches(iMatchPos), 5) Then
                                bFound = True
                            End If

                        Next iMatchPos
                        If bFound = False And Not sSystemPageName = "" Then
                            ' sCount holds the new upper bound as text; VB converts it back to an
                            ' integer for ReDim and indexing.
                            sCount = UBound(sMatches) + 1
                            ReDim Preserve sMatches(sCount)
                            sMatches(sCount) = "997 " & sSystemPageName & "~!~" & sPageID
                        End If
                    End If

                End While
                rs2.Close()
                cmd2.Dispose()
                cn2.Close()
            Next iPos

        End While
        rs.Close()
        cmd.Dispose()
        cmd = Nothing

    End Sub
    ''' <summary>
    ''' Searches the stored HTML of every page in each project and ranks hits with GetPageRank; more
    ''' occurrences and a name hit give a lower rank. Every row found is appended without a
    ''' duplicate check, which is why this routine runs first. A page is dropped when its name is
    ''' not in the contents XML. It is also dropped when the first search term exists only in
    ''' conditional content hidden for the current user.
    ''' </summary>
    Public Sub SearchRawPages(ByVal sProjectsPath As String, _
                            ByVal sSearchText As String, _
                            ByVal sContentsXML As String, _
                            ByVal sMergeArray() As String, _
                            ByRef sMatches() As String, ByVal sSearchCondition As String, _
                               ByVal request As System.Web.HttpRequest, _
                               ByVal session As System.Web.SessionState.HttpSessionState)
        Dim iPos As Integer
        Dim iMatchFound As Integer
        Dim cn As SqlServerCe.SqlCeConnection
        Dim cmd As SqlServerCe.SqlCeCommand
        Dim rs As SqlServerCe.SqlCeDataReader
        Dim sMessage, sProjPath, sLastField, sPageID, sPageName As String
        Dim iRank As Integer
        Dim sSEPERATOR, sCriteria As String
        Dim sSystemPageName As String = ""

        sSearchText = Replace(sSearchText, "'", "''")

        If UCase(sSearchCondition) = "ANYWORDS" Then
            sSEPERATOR = "OR"
            sCriteria = BuildWhereClause(sSearchText, "or", "HTML")
        Else
            If UCase(sSearchCondition) = "ALLWORDS" Then
                sSEPERATOR = "AND"
                sCriteria = BuildWhereClause(sSearchText, "and", "HTML")
            Else
                sSEPERATOR = "NORMAL"
                sCriteria = "WHERE [HTML] Like '%" & sSearchText & "%'"
            End If
        End If

        ' The hidden-content test needs the raw text, so the doubled quotes are undone. For
        ' ANYWORDS and ALLWORDS only the first word is tested, so "install guide" becomes
        ' "install".
        Dim sHiddenText As String = Replace(sSearchText, "''", "'")
        If UCase(sSearchCondition) = "ANYWORDS" Or UCase(sSearchCondition) = "ALLWORDS" Then
            sHiddenText = Trim(sHiddenText)
            If InStr(sHiddenText, " ") > 0 Then sHiddenText = Mid(sHiddenText, 1, InStr(sHiddenText, " ") - 1)
        End If

        ' Loop for every embedded project found
        For iPos = 0 To UBound(sMergeArray)
            cn = New SqlServerCe.SqlCeConnection("Data Source = " & sProjectsPath & sMergeArray(iPos) & "\data\project.sdf")
            cn.Open()
            sLastField = "Select * from [_HelpPages] " & sCriteria
            cmd = New SqlServerCe.SqlCeCommand(sLastField, cn)
            rs = cmd.ExecuteReader
            While rs.Read
                If iPos > 0 Then
                    sPageID = sMergeArray(iPos) & ":" & rs("id")
                Else
                    sPageID = "" & rs("id")
                End If
                sSystemPageName = GetXMLPageName(sPageID, sContentsXML)

                ' The name is looked up before ranking because GetPageRank lowers the rank by 10
                ' for each term found in it.
                iRank = GetPageRank(sSystemPageName, rs("html"), sSearchText, sSearchCondition)

                ' Check if the first search term is hidden
                If SearchTextisHidden(sPageID, sHiddenText, rs("html"), sProjectsPath & sMergeArray(iPos), cn, request, session) = True Then sSystemPageName = ""

                ' An empty or blank name, whether from a missing node or from the hidden-content
                ' test, drops the row.
                If Not Trim(sSystemPageName) = "" Then
                    iMatchFound = UBound(sMatches) + 1
                    ReDim Preserve sMatches(iMatchFound)
                    ' The rank is padded to three digits. For example, 999 minus 3 occurrences
                    ' minus 10 for a name hit gives "986".
                    sMatches(iMatchFound) = iRank.ToString("000") & " " & sSystemPageName & "~!~" & sPageID
                End If
            End While
            rs.Close()
            cmd.Dispose()
            cn.Close()
        Next iPos
    End Sub
    ''' <summary>
    ''' Adds pages whose keywords field matches, with rank 1 written as "001" so keyword hits sort
    ''' first. A page already found in its HTML by SearchRawPages is skipped and keeps that rank.
    ''' </summary>
    Public Sub SearchKeywords(ByVal sProjectsPath As String, ByVal sSearchText As String, ByVal sContentsXML As String, ByVal sMergeArray() As String, ByRef sMatches() As String, ByVal sSearchCondition As String)

        Dim bFound As Boolean
        Dim cn As SqlServerCe.SqlCeConnection
        Dim iPos, iMatchPos, iRank As Integer
        Dim iMatchFound As Integer
        Dim rs As SqlServerCe.SqlCeDataReader
        Dim cmd As SqlServerCe.SqlCeCommand
        Dim sMessage, sProjPath, sLastField, sPageID, sPageName As String
        Dim sSEPERATOR, sCriteria As String
        Dim sNONE As String = ""

        sSearchText = Replace(sSearchText, "'", "''")

        If UCase(sSearchCondition) = "ANYWORDS" Then
            sSEPERATOR = "OR"
            sCriteria = BuildWhereClause(sSearchText, "or", "keywords")
        Else
            If UCase(sSearchCondition) = "ALLWORDS" Then
                sSEPERATOR = "AND"
                sCriteria = BuildWhereClause(sSearchText, "and", "keywords")
            Else
                sSEPERATOR = "NORMAL"
                sCriteria = "WHERE [keywords] Like '%" & sSearchText & "%'"
            End If
        End If

        For iPos = 0 To UBound(sMergeArray)
            cn = New SqlServerCe.SqlCeConnection("Data Source = " & sProjectsPath & sMergeArray(iPos) & "\data\project.sdf")
            cn.Open()

            sLastField = "Select * from [_HelpPages] " & sCriteria

            cmd = New SqlServerCe.SqlCeCommand(sLastField, cn)
            rs = cmd.ExecuteReader
            While rs.Read
                If iPos > 0 Then
                    sPageID = sMergeArray(iPos) & ":" & rs("id")
                Else
                    sPageID = "" & rs("id")
                End If
                sPageName = GetXMLPageName(sPageID, sContentsXML)

                iRank = 1

                bFound = False
                For iMatchPos = 1 To UBound(sMatches)
                    If sPageName & "~!~" & sPageID = Mid(sMatches(iMatchPos), 5) Then
                        bFound = True
                    End If
                Next iMatchPos

                If bFound = False And Not sPageName = "" Then
                    iMatchFound = UBound(sMatches) + 1
                    ReDim Preserve sMatches(iMatchFound)
                    sMatches(iMatchFound) = iRank.ToString("000") & " " & sPageName & "~!~" & sPageID
                End If
            End While
            rs.Close()
            cmd.Dispose()
            cn.Close()
        Next iPos

    End Sub
    ''' <summary>
    ''' Adds pages whose stored name matches, with rank 989. When the contents XML gives the page a
    ''' URL, its ID is replaced by "{external}" plus the URL. GetSearchResults turns that ID into a
    ''' link that passes the URL to loadpage, and the duplicate check here compares the replaced ID.
    ''' </summary>
    Public Sub SearchPageNames(ByVal sProjectsPath As String, ByVal sSearchText As String, ByVal sMergeArray() As String, ByRef sMatches() As String, ByVal sSearchCondition As String, ByVal sContentsXML As String)

        Dim bFound As Boolean
        Dim cn As SqlServerCe.SqlCeConnection
        Dim iPos, iMatchPos, iRank As Integer
        Dim iMatchFound As Integer
        Dim rs As SqlServerCe.SqlCeDataReader
        Dim cmd As SqlServerCe.SqlCeCommand
        Dim sMessage, sProjPath, sLastField, sPageID, sPageName, sPageURL As String
        Dim sSEPERATOR, sCriteria As String
        Dim sSystemPageName As String = ""

        sSearchText = Replace(sSearchText, "'", "''")

        If UCase(sSearchCondition) = "ANYWORDS" Then
            sSEPERATOR = "OR"
            sCriteria = BuildWhereClause(sSearchText, "or", "pageName")
        Else
            If UCase(sSearchCondition) = "ALLWORDS" Then
                sSEPERATOR = "AND"
                sCriteria = BuildWhereClause(sSearchText, "and", "PageName")
            Else
                sSEPERATOR = "NORMAL"
                sCriteria = "WHERE [PageName] Like '%" & sSearchText & "%'"
            End If
        End If

        For iPos = 0 To UBound(sMergeArray)
            cn = New SqlServerCe.SqlCeConnection("Data Source = " & sProjectsPath & sMergeArray(iPos) & "\data\project.sdf")
            cn.Open()

            sLastField = "Select * from [_HelpPages] " & sCriteria

            cmd = New SqlServerCe.SqlCeCommand(sLastField, cn)
            rs = cmd.ExecuteReader
            While rs.Read
                If iPos > 0 Then
                    sPageID = sMergeArray(iPos) & ":" & rs("id")
                Else
                    sPageID = "" & rs("id")
                End If
                sPageName = GetXMLPageName(sPageID, sContentsXML)

                ' The URL is looked up only for pages present in the contents XML; others are
                ' dropped below anyway.
                If Not sPageName = "" Then
                    sPageURL = GetXMLPageURL(sPageID, sContentsXML)
                    If Not sPageURL = "" Then
                        sPageID = "{external}" & sPageURL
                    End If
                End If

                iRank = 989

                bFound = False
                For iMatchPos = 1 To UBound(sMatches)
                    If sPageName & "~!~" & sPageID = Mid(sMatches(iMatchPos), 5) Then
                        bFound = True
                    End If
                Next iMatchPos

                If bFound = False And Not sPageName = "" Then
                    iMatchFound = UBound(sMatches) + 1
                    ReDim Preserve sMatches(iMatchFound)
                    sMatches(iMatchFound) = iRank.ToString("000") & " " & sPageName & "~!~" & sPageID
                End If

            End While
            rs.Close()
            cmd.Dispose()
            cn.Close()
        Next iPos
    End Sub
    ''' <summary>
    ''' Returns True when the search text is absent once conditional content is applied for the
    ''' current skin and user. Pages without a conditional_start marker return False at once and
    ''' skip the rendering. The project name comes from the request path, so skin and user are read
    ''' from the host project's session keys, even for pages of embedded projects.
    ''' </summary>
    Public Function SearchTextisHidden(ByVal sNodeID As String, ByVal sSearchText As String, ByVal sHTML As String, ByVal sProjectPath As String, ByVal cn As SqlServerCe.SqlCeConnection, _
                                            ByVal request As System.Web.HttpRequest, _
                                           ByVal session As System.Web.SessionState.HttpSessionState) As Boolean
        Dim sProjectName As String
        Dim sSkin As String
        Dim sUsername As String
        Dim bReturn As Boolean

        If InStr(sHTML, "class=""conditional_start""", CompareMethod.Text) = 0 Then
            Return False
        Else
            ' This page contains conditional content
            ' USE THE CURRENT USER AND SKIN VARIABLES
            sProjectName = ProjName(ProjPath(request))
            sSkin = session(sProjectName & "_skin")
            sUsername = session(sProjectName & "_username")

            sHTML = InsertConditionalContent(sProjectPath, sHTML, sSkin, sUsername, cn)

            ' The check ignores case. Text present only in sections removed for this skin or user
            ' makes the function return True.
            If InStr(sHTML, sSearchText, CompareMethod.Text) = 0 Then
                bReturn = True
            Else
                bReturn = False
            End If
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Scores a page downward from 999. Each occurrence of a term in the HTML subtracts 1, and a
    ''' term found in the page name subtracts 10. For ANYWORDS and ALLWORDS each space-separated
    ''' word is scored separately. For example, "install guide" against HTML with 4 "install" and 2
    ''' "guide", in a page named "Install Guide", gives 999-4-10-2-10 = 973.
    ''' </summary>
    Public Function GetPageRank(ByVal sPageName As String, ByVal sHTML As String, ByVal sSearchText As String, ByVal sSearchCondition As String) As Integer
        Dim iRank As Integer = 999
        Dim iPos As Integer
        Dim sFirstWord As String

        ' Return Nothing from an Integer function yields 0.
        If sPageName = "" Or sHTML = "" Or sSearchText = "" Then
            Return Nothing
        End If

        If UCase(sSearchCondition) = "ANYWORDS" Or UCase(sSearchCondition) = "ALLWORDS" Then
            Do While Not Trim(sSearchText) = ""
                iPos = InStr(sSearchText, " ", CompareMethod.Text)
                If iPos > 0 Then
                    sFirstWord = Mid(sSearchText, 1, iPos - 1)
                    sSearchText = Mid(sSearchText, iPos + 1)
                Else
                    sFirstWord = sSearchText
                    sSearchText = ""
                End If

                iRank = iRank - GetOccurances(sHTML, sFirstWord)

                If InStr(sPageName, sFirstWord, CompareMethod.Text) > 0 Then
                    iRank = iRank - 10
                End If
            Loop
        Else
            iRank = iRank - GetOccurances(sHTML, sSearchText)
            If InStr(sPageName, sSearchText, CompareMethod.Text) > 0 Then
                iRank = iRank - 10
            End If
        End If

        Return iRank
    End Function
    ''' <summary>
    ''' Counts occurrences ignoring case, restarting one character after each hit, so overlaps
    ''' count: "aa" in "aaa" is found at 1 and 2, giving 2.
    ''' </summary>
    Public Function GetOccurances(ByVal sHTML As String, ByVal sSearchText As String) As Integer
        ' Get the occurances of the search string in the provided string
        Dim iPos, iStart, iCount As Integer
        iPos = 0
        Do
            iStart = InStr(iPos + 1, sHTML, sSearchText, CompareMethod.Text)
            iPos = iStart
            If iPos = 0 Then Return iCount
            iCount = iCount + 1
        Loop
    End Function
    ''' <summary>
    ''' Builds a WHERE clause with one LIKE test per space-separated word, joined by sSearchType.
    ''' Callers in this module double single quotes before calling, and the words are inserted as
    ''' they are. For example, "red car", "HTML" and "and" give "WHERE  [HTML] Like '%red%' and
    ''' [HTML] Like '%car%' ".
    ''' </summary>
    Public Function BuildWhereClause(ByVal sSearchText As String, ByVal sSearchType As String, ByVal sSearchField As String) As String
        Dim iPos As Integer
        Dim sWord, sWhereClause As String

        sWhereClause = "WHERE "
        Do While Not Trim(sSearchText) = ""
            iPos = InStr(sSearchText, " ", CompareMethod.Text)
            If iPos > 0 Then
                sWord = Mid(sSearchText, 1, iPos - 1)
                sSearchText = Mid(sSearchText, iPos + 1)
            Else
                sWord = sSearchText
                sSearchText = ""
            End If
            sWhereClause = sWhereClause & " [" & sSearchField & "] Like '%" & sWord & "%' " & sSearchType
        Loop

        ' Blank or all-space text never enters the loop, so a single LIKE on the unchanged text is
        ' returned instead.
        If sWhereClause = "WHERE " Then
            Return "WHERE [" & sSearchField & "] Like '%" & sSearchText & "%'"
        End If

        ' Cutting three characters removes the trailing joiner: " or" for "or" and "and" for
        ' "and", the latter leaving a trailing space that still forms a valid clause.
        sWhereClause = Mid(sWhereClause, 1, Len(sWhereClause) - 3)

        Return sWhereClause
    End Function
End Module
