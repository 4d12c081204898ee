''' <summary>
''' Stores the help contents tree as XML in the [_contents] table and page HTML in [_HelpPages] of a
''' SQL Server Compact database, and offers string and XML helpers around them. GetContentsXML is
''' the common entry point: it strips the XML declaration so that the callers using
''' XmlDocument.FirstChild land on the Tree element. Other helpers filter that tree by skin, admin
''' marker or page id, find page ids, names, URLs and positions, splice in other projects' trees and
''' pages, and build HTML option lists from files, CSS and tables. ReportActivePage and
''' ReportActiveContents write edit locks into application state as four-element string arrays.
''' DeleteExpiredLocks prunes locks older than 60 seconds, and IsContentsLocked reads the contents
''' lock.
''' </summary>
Module _Contents_Functions


    ''' <summary>
    ''' Reads the first [_contents] row named 'help contents' and returns its "contents xml" column.
    ''' When there is no such row it returns a literal error text, which the helpers that test for
    ''' "&lt;Tree" treat as an empty tree.
    ''' </summary>
    Public Function GetContentsXML(ByRef cn As System.Data.SqlServerCe.SqlCeConnection) As String


        Dim SQL As String
        Dim cmd As System.Data.SqlServerCe.SqlCeCommand
        Dim dr As System.Data.SqlServerCe.SqlCeDataReader
        Dim contentsXML As String

        SQL = "Select * from [_contents] where name='help contents'"

        cmd = New System.Data.SqlServerCe.SqlCeCommand(SQL, cn)

        dr = cmd.ExecuteReader()

        If dr.Read = True Then
            ' Concatenating with "" turns a DBNull column into an empty string instead of raising
            ' a cast error.
            contentsXML = "" & dr("contents xml")
        Else
            contentsXML = "Error: contents not found"
        End If

        dr.Close()
        cmd.Dispose()


        ' The declaration is removed case-insensitively, but only when it matches this exact
        ' spelling and spacing. Without this step FirstChild in the later helpers would return the
        ' declaration node rather than the Tree element.
        contentsXML = Replace(contentsXML, "<?xml version=""1.0"" encoding=""utf-16""?>", "", , , CompareMethod.Text)

        Return (contentsXML)

    End Function
    ''' <summary>
    ''' Copies the =ADMIN= section and its pages from a template database into a project. Both paths
    ''' are joined directly with "data\..." and "images\...", so each must end with a backslash. Any
    ''' failing statement is handled at L0 and execution resumes at the next statement, so the
    ''' function always runs to the end. It returns "" on success, or one HTML error line per
    ''' failure.
    ''' </summary>
    Public Function UpgradeContents(ByVal sTemplatePath As String, ByVal sProjectPath As String, ByVal cn As System.Data.SqlServerCe.SqlCeConnection) As String

        Dim cn2 As System.Data.SqlServerCe.SqlCeConnection
        Dim xmlDoc As New System.Xml.XmlDocument

        Dim SQL As String

        Dim cmd As System.Data.SqlServerCe.SqlCeCommand
        Dim dr As System.Data.SqlServerCe.SqlCeDataReader

        Dim xmlText As System.Xml.XmlTextReader
        Dim sPageID, sHTML_Converted, sHTML, sPageName As String
        Dim sHTML_sql As String
        Dim sError As String = ""

        On Error GoTo L0

        ' Extract contents from project template and save in project
        cn2 = New System.Data.SqlServerCe.SqlCeConnection("Data Source = " & sTemplatePath & "data\project.sdf")
        cn2.Open()

        Dim sAdmin As String
        ' GetXML_Admin returns the outer XML of the template's =ADMIN= top-level node, or Nothing
        ' if the template has none.
        sAdmin = GetContentsXML(cn2)
        sAdmin = GetXML_Admin(sAdmin)

        Dim sProjectContentsXML As String
        sProjectContentsXML = GetContentsXML(cn)

        'Insert the admin section in the user project
        If InStr(sProjectContentsXML, "Value=""=ADMIN=""", CompareMethod.Text) = 0 Then
            ' A tree with no closing tag is written as <Tree/>. Replace rewrites every "/>" in the
            ' string, and in an empty self-closing tree that tag is the only one.
            If InStr(sProjectContentsXML, "</Tree>", CompareMethod.Text) = 0 Then
                '<Tree/> changes to <Tree>inserted xml</Tree>
                sProjectContentsXML = Replace(sProjectContentsXML, "/>", ">" & sAdmin & "</Tree>", , , CompareMethod.Text)
            Else
                ' Inserting before the closing tag makes the admin section the last top-level
                ' child.
                sProjectContentsXML = Replace(sProjectContentsXML, "</Tree>", sAdmin & "</Tree>", , , CompareMethod.Text)
            End If

            ' The row is replaced by a delete followed by an insert, not updated in place.
            SQL = "Delete from [_contents] where name='help contents'"
            cmd = New System.Data.SqlServerCe.SqlCeCommand(SQL, cn)
            cmd.ExecuteNonQuery()

            Dim sContentsXML As String
            ' Single quotes are doubled because the XML is embedded in a SQL string literal, so
            ' O'Neil becomes O''Neil.
            sContentsXML = Replace(sProjectContentsXML, "'", "''")
            SQL = "INSERT INTO [_contents] ([name],[contents xml]) " &
                "SELECT 'help contents', '" & sContentsXML & "'"
            cmd = New System.Data.SqlServerCe.SqlCeCommand(SQL, cn)
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        End If

        Dim rdr As System.IO.StringReader
        rdr = New System.IO.StringReader(sAdmin)
        xmlText = New System.Xml.XmlTextReader(rdr)
        ' With no resolver, the reader does not fetch external DTDs or entities.
        xmlText.XmlResolver = Nothing

        Dim bRead As Boolean
        Do
            bRead = False
            bRead = xmlText.Read()
            If Not bRead Then Exit Do
            If UCase(xmlText.Name) = "NODE" Then
                If xmlText.IsStartElement Then
                    ' Value holds the page id that keys [_HelpPages], and Text holds the page name
                    ' stored with it.
                    sPageID = xmlText.GetAttribute("Value")
                    sPageName = xmlText.GetAttribute("Text")

                    ' Get page html from Authoring Template
                    SQL = "Select * from [_HelpPages] where id=@id"
                    ' The page is read from the template connection cn2 and written to the project
                    ' connection cn.
                    cmd = New System.Data.SqlServerCe.SqlCeCommand(SQL, cn2)
                    cmd.Parameters.AddWithValue("@id", sPageID)
                    dr = cmd.ExecuteReader()

                    If dr.Read = True Then
                        sHTML = dr("html")

                        ' Insert html in new project
                        SQL = "Delete from [_HelpPages] where [id] = @id"
                        cmd = New System.Data.SqlServerCe.SqlCeCommand(SQL, cn)
                        cmd.Parameters.AddWithValue("@id", sPageID)
                        cmd.ExecuteNonQuery()

                        ' Convert html
                        sHTML_Converted = Replace(sHTML, "'", "''")

                        ' The id, name and HTML are inlined with their quotes doubled. Type and
                        ' both audit user fields are fixed to 'admin', and both dates come from
                        ' GETDATE().
                        sHTML_sql = "INSERT INTO [_HelpPages] ([id],[pagename],[html],[type],[created by],[created date],[modified by],[modified date]) " &
                                    "SELECT '" & Replace(sPageID, "'", "''") & "', '" & Replace(sPageName, "'", "''") & "', '" & sHTML_Converted & "','admin', 'admin', GETDATE(), 'admin', GETDATE()"
                        cmd = New System.Data.SqlServerCe.SqlCeCommand(sHTML_sql, cn)
                        cmd.ExecuteNonQuery()
                    End If
                    ' The reader is closed on every pass, whether or not a row was found, so that
                    ' the next command can open a new one.
                    dr.Close()

                End If
            End If

        Loop


        ' Only the template connection is closed here. The project connection cn stays open for
        ' the caller.
        cn2.Close()


        ' Copy solvefen images
        If System.IO.File.Exists(sTemplatePath & "images\pageicon_pdf.png") Then
            System.IO.File.Copy(sTemplatePath & "images\pageicon_pdf.png", sProjectPath & "images\pageicon_pdf.png", True)
        End If

        If System.IO.File.Exists(sTemplatePath & "images\pageicon_word.png") Then
            System.IO.File.Copy(sTemplatePath & "images\pageicon_word.png", sProjectPath & "images\pageicon_word.png", True)
        End If

        If System.IO.File.Exists(sTemplatePath & "images\pageicon_piechart.png") Then
            System.IO.File.Copy(sTemplatePath & "images\pageicon_piechart.png", sProjectPath & "images\pageicon_piechart.png", True)
        End If

        If System.IO.File.Exists(sTemplatePath & "images\word_coverpage.jpg") Then
            System.IO.File.Copy(sTemplatePath & "images\word_coverpage.jpg", sProjectPath & "images\word_coverpage.jpg", True)
        End If

        If System.IO.File.Exists(sTemplatePath & "images\pdf coverpage heading.png") Then
            System.IO.File.Copy(sTemplatePath & "images\pdf coverpage heading.png", sProjectPath & "images\pdf coverpage heading.png", True)
        End If

        Return sError

L0:
        ' Errors numbered 5 are skipped silently while the last page id read starts with "PDF_" or
        ' equals "(HELP_PAGES)", compared case-insensitively. sPageID keeps the value of the last
        ' Node processed.
        If ((UCase(Left(sPageID, 4)) = "PDF_" Or
            UCase(sPageID) = "(HELP_PAGES)") And
            Err.Number = 5) = True Then Resume Next

        ' Each other error adds a line such as <img
        ' src='images/error.gif'/>UpgradeContents:description(13)<br>, and execution then resumes
        ' at the next statement.
        sError = sError & "<img src='images/error.gif'/>" &
            "UpgradeContents:" & Err.Description & "(" & Err.Number & ")<br>"
        Resume Next

    End Function
    ''' <summary>
    ''' Returns the OuterXml of the top-level child whose Value equals =ADMIN=, compared
    ''' case-insensitively. The loop runs backwards without exiting, so if several children match,
    ''' the first one in document order is kept. If none match, the untyped result is Nothing. Every
    ''' top-level child must be an element with a Value attribute, or the .Value access raises an
    ''' exception.
    ''' </summary>
    Public Function GetXML_Admin(ByVal sContentsXML As String)

        Dim xmlDoc As New System.Xml.XmlDocument
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(sContentsXML)

        Dim i As Integer

        Dim xmlnode As System.Xml.XmlNode
        xmlnode = xmlDoc.FirstChild

        For i = xmlnode.ChildNodes.Count - 1 To 0 Step -1
            Dim sValue As String
            sValue = xmlnode.ChildNodes(i).Attributes("Value").Value
            If UCase(sValue) = "=ADMIN=" Then
                GetXML_Admin = xmlnode.ChildNodes(i).OuterXml
            End If

        Next i

    End Function

    ''' <summary>
    ''' Returns a &lt;lock_message&gt; block when another session has refreshed this project's
    ''' contents lock within the last 60 seconds, and "" otherwise. The array layout matches
    ''' ReportActiveContents: element 1 is the session id, 2 the user and 3 the time. A lock held by
    ''' the same session, compared case-insensitively, never blocks.
    ''' </summary>
    Public Function IsContentsLocked(ByVal sProjectName As String, ByVal Session As System.Web.SessionState.HttpSessionState, ByVal Application As System.Web.HttpApplicationState) As String

        Dim sContentsLock(3) As String ' locked by, time locked
        Dim sLockMessage As String = ""

        Dim sUserName As String = Session(sProjectName & "_username")

        Dim dTimeLocked As Date
        Dim lSecondsDiff As Long

        If IsArray(Application("lockedcontents_" & sProjectName)) = True Then
            sContentsLock = Application("lockedcontents_" & sProjectName)
            If UCase(sContentsLock(1)) <> UCase(Session.SessionID) Then
                ' The time was stored as a string produced from Now and is parsed back using the
                ' current culture.
                dTimeLocked = sContentsLock(3)
                lSecondsDiff = DateDiff("S", dTimeLocked, Now)
                If lSecondsDiff < 60 Then
                    sLockMessage = "<lock_message>"
                    sLockMessage = sLockMessage & "The contents is being edited by another user. Please try again in a few minutes." & vbCrLf & vbCrLf
                    sLockMessage = sLockMessage & "Locked By: " & sContentsLock(2) & vbCrLf
                    ' For a lock refreshed 45 seconds ago, this line reads "Lock expires in 15
                    ' seconds."
                    sLockMessage = sLockMessage & "Lock expires in " & (60 - lSecondsDiff) & " seconds." & vbCrLf
                    sLockMessage = sLockMessage & "</lock_message>"
                    Return sLockMessage
                End If
            End If
        End If

        Return ""

    End Function

    ''' <summary>
    ''' This parameterless overload reports the contents as unlocked unconditionally.
    ''' </summary>
    Public Function IsContentsLocked() As Boolean

        Return False

    End Function

    ''' <summary>
    ''' Streams over every element with a Value attribute, whatever the element name. It returns the
    ''' stored-case Value of the first element matching sNodeID case-insensitively, and copies that
    ''' element's externalURL into sExternalURL if it has one. When nothing matches, the result
    ''' stays "", and sExternalURL receives the first page's externalURL, if that page has one.
    ''' </summary>
    Public Function GetXMLPageID(ByVal sNodeID As String, ByRef sFirstPageID As String, ByVal sContentsXML As String, ByRef sExternalURL As String) As String
        ' sFirstPageID returns the pageID of the first page in the contents
        ' The first page contains the browser <title>
        Dim xmlText As System.Xml.XmlTextReader
        Dim sPageID As String
        ' Initialize output
        GetXMLPageID = ""

        ' Input without "<Tree", such as GetContentsXML's error text, returns "" and leaves both
        ' ByRef outputs untouched.
        If InStr(sContentsXML, "<Tree", CompareMethod.Text) = 0 Then
            GetXMLPageID = ""
            Exit Function
        End If

        Dim rdrXML As System.IO.StringReader
        rdrXML = New System.IO.StringReader(sContentsXML)
        xmlText = New System.Xml.XmlTextReader(rdrXML)
        xmlText.XmlResolver = Nothing
        Dim sLastExternalURL As String

        Do While xmlText.Read() = True
            sPageID = xmlText.GetAttribute("Value")
            ' VB compares Nothing equal to "". End tags, text nodes and elements without Value
            ' therefore fall through here.
            If sPageID <> "" Then
                ' The first page is recorded only when the caller passes an empty sFirstPageID. A
                ' non-empty value passed in is kept, and then no fallback URL is remembered.
                If sFirstPageID = "" Then
                    sFirstPageID = sPageID
                    If xmlText.GetAttribute("externalURL") <> "" Then
                        sLastExternalURL = xmlText.GetAttribute("externalURL")
                    End If
                End If
                If UCase(sPageID) = UCase(sNodeID) Then
                    GetXMLPageID = sPageID
                    If xmlText.GetAttribute("externalURL") <> "" Then
                        sExternalURL = xmlText.GetAttribute("externalURL")
                    End If
                    ' An early exit closes the reader here because the Close after the loop runs
                    ' only after a full scan.
                    xmlText.Close()
                    Exit Function
                End If
            End If
        Loop

        xmlText.Close()

        If GetXMLPageID = "" Then
            ' If nodeID is not found, then return sFirstPageID
            If sLastExternalURL <> "" Then
                sExternalURL = sLastExternalURL
            End If
        End If

    End Function
    ''' <summary>
    ''' Finds the =ADMIN= top-level node and, inside it, the child whose Value equals sTemplateID
    ''' case-insensitively. It returns that child's inner XML wrapped in a new &lt;Tree&gt;, so the
    ''' child's own children become top-level. For example, a child with two Nodes gives
    ''' &lt;Tree&gt;&lt;Node .../&gt;&lt;Node .../&gt;&lt;/Tree&gt;. When nothing matches, the input
    ''' is returned unchanged. Both loops run backwards without exiting, so the first match in
    ''' document order wins.
    ''' </summary>
    Public Function GetXML_ManualPages(ByVal sContentsXML As String, ByVal sTemplateID As String) As String

        GetXML_ManualPages = sContentsXML

        Dim xmlDoc As New System.Xml.XmlDocument
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(sContentsXML)

        Dim i, i2 As Integer

        Dim xmlnode As System.Xml.XmlNode
        xmlnode = xmlDoc.FirstChild

        For i = xmlnode.ChildNodes.Count - 1 To 0 Step -1
            Dim sValue As String
            sValue = xmlnode.ChildNodes(i).Attributes("Value").Value
            If UCase(sValue) = "=ADMIN=" Then
                For i2 = xmlnode.ChildNodes(i).ChildNodes.Count - 1 To 0 Step -1
                    sValue = xmlnode.ChildNodes(i).ChildNodes(i2).Attributes("Value").Value
                    If UCase(sValue) = UCase(sTemplateID) Then
                        GetXML_ManualPages = "<Tree>" &
                        xmlnode.ChildNodes(i).ChildNodes(i2).InnerXml &
                        "</Tree>"
                    End If
                Next i2
            End If

        Next i

    End Function
    ''' <summary>
    ''' Returns "" for input without "&lt;Tree". For an empty or "[Default]" skin it returns the
    ''' input untouched, which skips all removal. Otherwise it prunes the parsed tree with
    ''' XMLRemoveLockedNodes and returns the root's OuterXml.
    ''' </summary>
    Public Function GetXML_noLocked(ByVal sContentsXML As String, ByVal sSkin As String) As String
        ' Does not include "locked" projects
        ' Called by bookhost

        If InStr(sContentsXML, "<Tree", CompareMethod.Text) = 0 Then
            GetXML_noLocked = ""
            Exit Function
        End If

        If sSkin = "" Or UCase(sSkin) = "[DEFAULT]" Then
            Return sContentsXML
        End If

        Dim xmlDoc As New System.Xml.XmlDocument
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(sContentsXML)

        Dim xmlNodeTree As System.Xml.XmlNode
        xmlNodeTree = xmlDoc.FirstChild

        ' XMLRemoveLockedNodes changes the document in place, and its return value is not used.
        If xmlNodeTree.HasChildNodes Then XMLRemoveLockedNodes(xmlNodeTree, sSkin)

        Return xmlNodeTree.OuterXml

    End Function
    ''' <summary>
    ''' Works like GetXML_noLocked but prunes with XMLRemoveHiddenNodes. The default-skin shortcut
    ''' also keeps =ADMIN= nodes in the output.
    ''' </summary>
    Public Function GetXML_noHidden(ByVal sContentsXML As String, ByVal sSkin As String) As String

        ' Called by bookhost

        If InStr(sContentsXML, "<Tree", CompareMethod.Text) = 0 Then
            GetXML_noHidden = ""
            Exit Function
        End If

        If sSkin = "" Or UCase(sSkin) = "[DEFAULT]" Then
            Return sContentsXML
        End If

        Dim xmlDoc As New System.Xml.XmlDocument
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(sContentsXML)

        Dim xmlNodeTree As System.Xml.XmlNode

        xmlNodeTree = xmlDoc.FirstChild

        If xmlNodeTree.HasChildNodes Then XMLRemoveHiddenNodes(xmlNodeTree, sSkin)

        Return xmlNodeTree.OuterXml

    End Function
    ''' <summary>
    ''' Prunes a tree depth-first. A child is removed, with its whole subtree, if its
    ''' comma-separated HiddenSkins list names sSkin case-insensitively, or if its Value ends with
    ''' =ADMIN=. Otherwise the function recurses into the child. Walking indexes backwards means a
    ''' RemoveChild never shifts an index that is still to be visited. sError is never changed, so
    ''' the result is always "".
    ''' </summary>
    Public Function XMLRemoveHiddenNodes(ByRef node As System.Xml.XmlNode, ByVal sSkin As String) As String

        Dim i As Integer
        Dim sHiddenSkins, sValue, sText As String
        Dim sError As String = ""

        For i = node.ChildNodes.Count - 1 To 0 Step -1

            ' Only a missing attribute is handled here. Children must be elements, because a text
            ' or comment child has no Attributes collection.
            If IsNothing(node.ChildNodes(i).Attributes("HiddenSkins")) Then
                sHiddenSkins = ""
            Else
                sHiddenSkins = node.ChildNodes(i).Attributes("HiddenSkins").Value
            End If

            ' Padding with commas makes the search match whole entries. "Blue,Green" becomes
            ' ",Blue,Green,", so ",blue," matches but ",Blu," does not. An empty list becomes ","
            ' and matches no skin.
            If Left(sHiddenSkins, 1) <> "," Then sHiddenSkins = "," & sHiddenSkins
            If Right(sHiddenSkins, 1) <> "," Then sHiddenSkins = sHiddenSkins & ","

            sText = ""
            sValue = ""
            If Not IsNothing(node.ChildNodes(i).Attributes("Text")) Then sText = node.ChildNodes(i).Attributes("Text").Value
            If Not IsNothing(node.ChildNodes(i).Attributes("Value")) Then sValue = node.ChildNodes(i).Attributes("Value").Value

            If InStr(sHiddenSkins, "," & sSkin & ",", CompareMethod.Text) <> 0 Then
                node.RemoveChild(node.ChildNodes(i))
            Else
                ' The test is a suffix match, so any Value ending in =ADMIN= is dropped, not only
                ' the exact marker.
                If UCase(Right(sValue, 7)) = "=ADMIN=" Then
                    node.RemoveChild(node.ChildNodes(i))
                Else
                    If node.ChildNodes(i).HasChildNodes Then
                        XMLRemoveHiddenNodes(node.ChildNodes(i), sSkin)
                    End If
                End If
            End If

        Next i

        Return sError

    End Function
    ''' <summary>
    ''' Uses the same backward, recursive traversal as XMLRemoveHiddenNodes, but keys on LockedSkins
    ''' and also removes nodes whose CssClass is treenode_status_newdraft. The node is passed ByVal,
    ''' but it is an object reference, so removals still change the caller's document.
    ''' </summary>
    Public Function XMLRemoveLockedNodes(ByVal node As System.Xml.XmlNode, ByVal sSkin As String) As String

        Dim i As Integer
        Dim sLockedSkins, sText, sClass As String
        Dim sError As String = ""

        For i = node.ChildNodes.Count - 1 To 0 Step -1

            If IsNothing(node.ChildNodes(i).Attributes("LockedSkins")) Then
                sLockedSkins = ""
            Else
                sLockedSkins = node.ChildNodes(i).Attributes("LockedSkins").Value
            End If

            ' Uses the same comma padding as XMLRemoveHiddenNodes, so only whole skin names in the
            ' list match.
            If Left(sLockedSkins, 1) <> "," Then sLockedSkins = "," & sLockedSkins
            If Right(sLockedSkins, 1) <> "," Then sLockedSkins = sLockedSkins & ","

            If Not IsNothing(node.ChildNodes(i).Attributes("Text")) Then sText = node.ChildNodes(i).Attributes("Text").Value

            If Not IsNothing(node.ChildNodes(i).Attributes("CssClass")) Then
                sClass = node.ChildNodes(i).Attributes("CssClass").Value
            Else
                sClass = ""
            End If

            ' Remove contents locked by license key or date expired
            If InStr(sLockedSkins, "," & sSkin & ",", CompareMethod.Text) <> 0 Then
                node.RemoveChild(node.ChildNodes(i))
            ElseIf UCase(sLockedSkins) = "=ADMIN=" Then
                node.RemoveChild(node.ChildNodes(i))
            ElseIf UCase(sClass) = "TREENODE_STATUS_NEWDRAFT" Then
                node.RemoveChild(node.ChildNodes(i))
            Else
                'Continue checking child nodes for locked content
                If node.ChildNodes(i).HasChildNodes Then
                    XMLRemoveLockedNodes(node.ChildNodes(i), sSkin)
                End If
            End If

        Next i

        Return sError

    End Function
    ''' <summary>
    ''' Removes top-level children whose Value ends with =ADMIN=. Deeper nodes with that suffix are
    ''' kept. It returns the OuterXml of the Tree element, or "" for input without "&lt;Tree".
    ''' </summary>
    Public Function GetXML_noAdmin(ByVal sContentsXML As String) As String
        ' Used to create new Author Template
        ' Removes admin pages

        Dim xmlDoc As New System.Xml.XmlDocument
        Dim i As Integer
        Dim sValue As String


        If InStr(sContentsXML, "<Tree", CompareMethod.Text) = 0 Then
            GetXML_noAdmin = ""
            Exit Function
        End If

        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(sContentsXML)

        Dim xmlnode As System.Xml.XmlNode
        xmlnode = xmlDoc.FirstChild
        ' The document's children are searched for an element named Tree, compared
        ' case-insensitively, so the code still works when a declaration or comment comes before
        ' it. If no such element exists, FirstChild is used.
        For i = 0 To xmlDoc.ChildNodes.Count - 1
            If UCase(xmlDoc.ChildNodes(i).Name) = "TREE" Then
                xmlnode = xmlDoc.ChildNodes(i)
            End If
        Next i

        For i = xmlnode.ChildNodes.Count - 1 To 0 Step -1
            ' Every top-level child must carry a Value attribute, or the .Value access raises an
            ' exception.
            sValue = xmlnode.ChildNodes(i).Attributes("Value").Value
            If UCase(Right(sValue, 7)) = "=ADMIN=" Then
                xmlnode.RemoveChild(xmlnode.ChildNodes(i))
            End If
        Next i

        Return (xmlnode.OuterXml)
    End Function
    ''' <summary>
    ''' Streams the tree and, on a Node start element whose Value equals the filter
    ''' case-insensitively, wraps that element's subtree in &lt;Tree&gt;. A later match replaces an
    ''' earlier one. The parameters are untyped, so they are bound late.
    ''' </summary>
    Public Function GetXML_applyFilter(ByVal sContentsXML, ByVal sSearchFilter) As String

        Dim sSelection As String = sContentsXML
        Dim filter_found As Boolean = False

        If sSearchFilter <> "" Then

            Dim sPageID As String
            Dim rdrXML As System.IO.StringReader
            rdrXML = New System.IO.StringReader(sContentsXML)
            Dim xmlText = New System.Xml.XmlTextReader(rdrXML)
            xmlText.XmlResolver = Nothing


            While xmlText.Read() = True

                If UCase(xmlText.Name) = "NODE" Then
                    If xmlText.IsStartElement Then

                        sPageID = xmlText.GetAttribute("Value")

                        If UCase(sPageID) = UCase(sSearchFilter) Then
                            ' ReadOuterXml consumes the whole subtree and advances the reader past
                            ' it, so nodes inside the captured subtree are not tested.
                            sSelection = "<Tree>" & xmlText.ReadOuterXml & "</Tree>"
                            filter_found = True
                        End If

                    End If
                End If

            End While

        End If

        If filter_found = False Then
            ' Both an empty filter and a filter with no match return the literal "error".
            sSelection = "error"
        End If

        Return sSelection

    End Function
    ''' <summary>
    ''' Replaces each &lt;Node Text="[project:NAME]"/&gt; placeholder with the top-level nodes of
    ''' the sibling project NAME. It prefixes their page ids with "NAME:" and rewrites their docs
    ''' links. Each merged name is appended to sMergeArray after the current project name at index
    ''' 0. The Lite edition returns the XML unchanged.
    ''' </summary>
    Public Function getEmbeddedProjects(ByVal sProjectPath As String, ByVal sProjectName As String, ByVal sContentsXML As String, ByRef sMergeArray() As String, ByVal Session As System.Web.SessionState.HttpSessionState, ByVal bforStatic As Boolean) As String

        sMergeArray(0) = sProjectName

        If UCase(Session("appedition")) = "LITE EDITION" Then Return sContentsXML

        Dim MergeFilePath As String
        Dim iLevel As Integer
        Dim iNodeStart, iNodeEnd, iNodeEndTag, iNodeEndStart, iMergeStart, iMergeEnd As Integer
        Dim cn2 As System.Data.SqlServerCe.SqlCeConnection
        Dim sProjectMergeName, sProjectEmbedded As String
        Dim sMergeContentsXML As String, iSize As Integer

        Dim sHTML As String
        sHTML = sContentsXML

        ' This is a literal, case-insensitive match, so Text must be the first attribute and use
        ' double quotes.
        iNodeStart = InStr(sHTML, "<Node Text=""[project:", CompareMethod.Text)

        Do Until iNodeStart = 0

            ' Every placeholder visited counts, whether merged or relabeled. Because spliced-in
            ' XML is scanned again, nested projects are merged too, and the cap of 30 stops
            ' projects that embed each other.
            iLevel += 1
            If iLevel > 30 Then Exit Do

            ' The +1 moves from the "/" to the ">" of "/>". If "/>" starts at position 50,
            ' iNodeEndTag is 51.
            iNodeEndTag = InStr(iNodeStart, sHTML, "/>", CompareMethod.Text) + 1   ' or check for ">" first

            ' 21 is the length of <Node Text="[project:, so the name starts right after it. With
            ' the placeholder at position 1 and "]" at 27, the name is Mid(sHTML, 22, 5).
            iMergeStart = iNodeStart + 21
            iMergeEnd = InStr(iMergeStart, sHTML, "]", CompareMethod.Binary)
            sProjectMergeName = Mid(sHTML, iMergeStart, iMergeEnd - iMergeStart)

            ' A ">" before the "/>" means the placeholder is not self-closing and has content. All
            ' placeholders for that name are relabeled and merging stops, leaving any later
            ' placeholders as they are.
            If InStr(iNodeStart, sHTML, ">", CompareMethod.Binary) < iNodeEndTag Then
                sHTML = Replace(sHTML, "<Node Text=""[project:" & sProjectMergeName,
                    "<Node Text=""[Merge node cannot contain child nodes:" & sProjectMergeName, , , CompareMethod.Text)
                Exit Do
            End If

            ' The sibling folder comes from replacing "\<project>" with "\<name>" in the path,
            ' case-insensitively and at every occurrence. For example, D:\books\Main\ with name
            ' Guide gives D:\books\Guide\.
            MergeFilePath = Replace(sProjectPath, "\" & sProjectName, "\" & sProjectMergeName, , , CompareMethod.Text)

            ' Only folders holding data\solvefen6.txt count as projects. Any other name gets
            ' the "Not found:" label.
            If IO.Directory.Exists(MergeFilePath) And
             IO.File.Exists(MergeFilePath & "data\solvefen6.txt") Then

                cn2 = New System.Data.SqlServerCe.SqlCeConnection("Data Source = " & MergeFilePath & "data\project.sdf")
                cn2.Open()

                sMergeContentsXML = GetContentsXML(cn2)

                cn2.Close()

                ' The opening <Tree ...> tag is cut out by position and every </Tree> is removed,
                ' so only the merged top-level nodes remain to be spliced in as siblings.
                iNodeEndStart = InStr(sMergeContentsXML, "<tree", CompareMethod.Text)
                iNodeEnd = InStr(iNodeEndStart, sMergeContentsXML, ">", CompareMethod.Binary)
                sMergeContentsXML = Mid(sMergeContentsXML, 1, iNodeEndStart - 1) & Mid(sMergeContentsXML, iNodeEnd + 1)

                sMergeContentsXML = Replace(sMergeContentsXML, "</Tree>", "", , , CompareMethod.Text)

                'PAGEID
                sMergeContentsXML = Replace(sMergeContentsXML, "Value=""", "Value=""" & sProjectMergeName & ":", , , CompareMethod.Text)

                ' Static output points docs links at NAME_docs/, while dynamic output points them
                ' at ../NAME/docs/. Only links that directly follow the text ',' are rewritten.
                If bforStatic = True Then
                    sMergeContentsXML = Replace(sMergeContentsXML, "','docs/", "','" & sProjectMergeName & "_docs/", , , CompareMethod.Text)
                Else
                    sMergeContentsXML = Replace(sMergeContentsXML, "','docs/", "','../" & sProjectMergeName & "/docs/", , , CompareMethod.Text)
                End If


                sProjectEmbedded = Mid(sHTML, iNodeStart, iNodeEndTag - iNodeStart + 1)

                ' The text from the placeholder's "<" through the ">" of its "/>" is replaced by
                ' the merged nodes.
                sHTML = Mid(sHTML, 1, iNodeStart - 1) & sMergeContentsXML & Mid(sHTML, iNodeEndTag + 1)


                ' Add to array
                iSize = UBound(sMergeArray) + 1
                ReDim Preserve sMergeArray(iSize)
                sMergeArray(iSize) = sProjectMergeName

            Else

                ' Replace relabels every placeholder for this name at once, in any letter case, because
                ' the comparison is textual.
                sHTML = Replace(sHTML, "<Node Text=""[project:" & sProjectMergeName,
                    "<Node Text=""[Not found:" & sProjectMergeName,
                    , , CompareMethod.Text)

            End If

            ' The search restarts one character past the old start. This rescans freshly spliced
            ' nodes, and relabeled placeholders no longer match.
            iNodeStart = InStr(iNodeStart + 1, sHTML, "<Node Text=""[project:", CompareMethod.Text)

        Loop

        Return sHTML

    End Function

    ''' <summary>
    ''' Builds an HTML table with Hide and Lock checkbox columns and one row per skin_* file in the
    ''' project folder. The skin name drops the last four characters and the five-character "skin_"
    ''' prefix, so skin_Blue.css becomes "Blue".
    ''' </summary>
    Public Function BuildPropertiesSkinList(ByVal sProjectName As String, ByVal sEnginePath As String, ByVal sProjectsPath As String) As String

        ' Concatenating onto Nothing in VB gives the right-hand string, so the buffer needs no
        ' empty-string start.
        Dim sHTML As String = Nothing
        Dim sSkinName As String

        sHTML = sHTML & "<table style=""width:100%;background-color:white"" cellspacing=""0"" cellpadding=""10"" border=""0"">"
        sHTML = sHTML & "<tr><td>"

        sHTML = sHTML & "<table cellspacing=""0"" cellpadding=""0"" border=""0"">"
        sHTML = sHTML & "<tr style=""height:16px;"">"
        sHTML = sHTML & "<td style=""width:30px;border-bottom:1px solid #aaaaaa;color:#666666;font-family:'Segoe UI',Arial;font-size:7pt;cursor:pointer"" onclick=""ToggleHideCheckboxes()"">Hide</td>"
        sHTML = sHTML & "<td style=""width:30px;border-bottom:1px solid #aaaaaa;color:#666666;font-family:'Segoe UI',Arial;font-size:7pt;cursor:pointer"" onclick=""ToggleLockCheckboxes()"">Lock</td>"
        sHTML = sHTML & "<td style=""border-bottom:1px solid #aaaaaa;font-family:'Segoe UI',Arial;color:#666666; font-size:7pt"">Skin</td>"
        sHTML = sHTML & "</tr>"
        sHTML = sHTML & "<tr style=""height:4px""><td></td></tr>"


        Dim fi As System.IO.FileInfo
        Dim diSource As System.IO.DirectoryInfo

        diSource = New System.IO.DirectoryInfo(sProjectsPath & sProjectName & "\")
        For Each fi In diSource.GetFiles("skin_*")

            sSkinName = fi.Name
            sSkinName = Left(sSkinName, Len(sSkinName) - 4)
            sSkinName = Right(sSkinName, Len(sSkinName) - 5)

            sHTML = sHTML & "<tr style=""height:14px"">"
            sHTML = sHTML & "<td><input name=""skinhide"" type=checkbox onclick=""Set_Property('skinhide')"" value=""" & sSkinName & """ style='height:15px'></td>"
            sHTML = sHTML & "<td><input name=""skinlock"" type=checkbox onclick=""Set_Property('skinlock')"" value=""" & sSkinName & """ style='height:15px'></td>"
            sHTML = sHTML & "<td style=""color:#555555;font-family:'Segoe UI',Arial;font-size:10pt"">" & sSkinName & "</td>"
            sHTML = sHTML & "</tr>"

        Next fi

        sHTML = sHTML & "</table>"

        sHTML = sHTML & "</td></tr></table>"


        Return sHTML

    End Function
    ''' <summary>
    ''' Returns an &lt;option&gt; list that starts with [Auto]. For each pageicon_* file in the
    ''' project's images folder it adds an option whose value is the file name and whose text drops
    ''' the nine-character prefix and the last four characters, so pageicon_pdf.png shows as "pdf".
    ''' If there is no images folder, only [Auto] is returned.
    ''' </summary>
    Public Function BuildPageIconList(ByVal sProjectName As String, ByVal sProjectsPath As String) As String

        ' "Option", "Icon", "[Auto]", ""
        BuildPageIconList = BuildPageIconList & "<option>[Auto]</option>"

        If IO.Directory.Exists(sProjectsPath & sProjectName & "\images") Then

            Dim fi As System.IO.FileInfo
            Dim diSource As System.IO.DirectoryInfo
            Dim listItem As System.Web.UI.WebControls.ListItem
            Dim sIcon As String

            diSource = New System.IO.DirectoryInfo(sProjectsPath & sProjectName & "\images\")
            For Each fi In diSource.GetFiles("pageicon_*")

                sIcon = fi.Name
                sIcon = Left(sIcon, Len(sIcon) - 4)
                sIcon = Right(sIcon, Len(sIcon) - 9)
                listItem = New System.Web.UI.WebControls.ListItem
                listItem.Text = sIcon
                listItem.Value = fi.Name

                BuildPageIconList = BuildPageIconList & "<option value=""" & fi.Name & """>" & sIcon & "</option>"


            Next fi

        End If

    End Function
    ''' <summary>
    ''' Works like BuildPageIconList for largeicon_* files, dropping a ten-character prefix, so
    ''' largeicon_book.png shows as "book".
    ''' </summary>
    Public Function BuildLargeIconList(ByVal sProjectName As String, ByVal sProjectsPath As String) As String

        ' "Option", "Icon", "[Auto]", ""
        BuildLargeIconList = BuildLargeIconList & "<option>[Auto]</option>"

        ' Icons
        If IO.Directory.Exists(sProjectsPath & sProjectName & "\images") Then

            Dim fi As System.IO.FileInfo
            Dim diSource As System.IO.DirectoryInfo
            Dim listItem As System.Web.UI.WebControls.ListItem
            Dim sIcon As String

            diSource = New System.IO.DirectoryInfo(sProjectsPath & sProjectName & "\images\")
            For Each fi In diSource.GetFiles("largeicon_*")

                sIcon = fi.Name
                sIcon = Left(sIcon, Len(sIcon) - 4)
                sIcon = Right(sIcon, Len(sIcon) - 10)
                listItem = New System.Web.UI.WebControls.ListItem
                listItem.Text = sIcon
                listItem.Value = fi.Name

                BuildLargeIconList = BuildLargeIconList & "<option value=""" & fi.Name & """>" & sIcon & "</option>"


            Next fi

        End If

    End Function
    ''' <summary>
    ''' Returns one option holding sSelectedNodeID, marked selected when _Misc.DataTableExists
    ''' returns True. If the text starts with "SELECT " (case-insensitive), a second, selected copy
    ''' is added. For example, "select * from x" with no such table gives &lt;option&gt;select *
    ''' from x&lt;/option&gt;&lt;option selected="selected"&gt;select * from x&lt;/option&gt;.
    ''' </summary>
    Public Function PopulateDataSourceList(ByVal sProjectName As String, ByVal sProjectsPath As String, ByVal session As System.Web.SessionState.HttpSessionState, ByVal cn As System.Data.SqlServerCe.SqlCeConnection, ByVal sSelectedNodeID As String) As String

        Dim sProjectPath As String
        Dim sCurrentDataSource As String
        Dim sReturnHTML As String = Nothing
        Dim sDataFunction, sText As String
        Dim blnDataTableIsUser As Boolean

        sProjectPath = sProjectsPath & sProjectName & "\"
        sCurrentDataSource = sSelectedNodeID
        sText = sCurrentDataSource

        If _Misc.DataTableExists(cn, sCurrentDataSource) Then

            sReturnHTML = sReturnHTML & "<option selected=""selected"">" & sText & "</option>"

        Else

            sReturnHTML = sReturnHTML & "<option>" & sText & "</option>"

        End If

        If UCase(Left(sCurrentDataSource, 7)) = "SELECT " Then

            sDataFunction = sCurrentDataSource

            sReturnHTML = sReturnHTML & "<option selected=""selected"">" & sDataFunction & "</option>"

        Else

            If UCase(session(sProjectName & "_prop_usersdataset")) = UCase(sCurrentDataSource) Then
                blnDataTableIsUser = True
            End If

            sDataFunction = "select * from [" & sCurrentDataSource & "]"

        End If

        Return sReturnHTML


    End Function
    ''' <summary>
    ''' Returns an empty option, then "(Edit List)", then one option per [_ListItems] row whose
    ''' dataset and field are both '_PageType'. The rows come in reader order because there is no
    ''' ORDER BY, and a null value becomes an empty option.
    ''' </summary>
    Public Function PopulatePropertiesTypeList(ByVal sProjectName As String, ByVal sProjectsPath As String, ByVal session As System.Web.SessionState.HttpSessionState, ByVal cn As System.Data.SqlServerCe.SqlCeConnection) As String

        Dim sReturnHTML As String

        Dim sProjectPath As String
        Dim sValue, sPageTypes As String

        sProjectPath = sProjectsPath & sProjectName & "\"
        sPageTypes = session(sProjectName & "_prop_PageTypes")

        sReturnHTML = sReturnHTML & "<option></option>"
        ' Manually define page types with open list
        sReturnHTML = sReturnHTML & "<option>(Edit List)</option>"

        Dim sql As String = "Select * from [_ListItems] where [dataset] = '_PageType' and [field] = '_PageType'"
        Dim cmd = New System.Data.SqlServerCe.SqlCeCommand(sql, cn)

        Dim dr As System.Data.SqlServerCe.SqlCeDataReader
        dr = cmd.ExecuteReader()

        Do While dr.Read
            sValue = "" & dr("value")
            sReturnHTML = sReturnHTML & "<option>" & sValue & "</option>"
        Loop

        dr.Close()
        cmd.Dispose()


        Return sReturnHTML

    End Function
    ''' <summary>
    ''' Reads pagestyles.css line by line. Each line starting in column one with .treenode_status_,
    ''' compared case-insensitively, becomes an option holding the rest of the selector. For
    ''' example, ".treenode_status_NewDraft { color:red }" gives "NewDraft". The file must exist,
    ''' since the StreamReader is opened unguarded.
    ''' </summary>
    Public Function PopulatePropertiesStatusList(ByVal sProjectName As String, ByVal sProjectsPath As String) As String

        Dim sReturnHTML As String

        Dim sProjectPath As String
        Dim sLine, sValue As String
        Dim iPosBracket As Integer

        sProjectPath = sProjectsPath & sProjectName & "\"

        sReturnHTML = sReturnHTML & "<option></option>"
        Dim sr As System.IO.StreamReader
        sr = New System.IO.StreamReader(sProjectPath & "pagestyles.css")

        Do While Not sr.EndOfStream
            sLine = sr.ReadLine
            If UCase(Left(sLine, 17)) = ".TREENODE_STATUS_" Then
                sValue = Trim(Mid(sLine, 18))
                iPosBracket = InStr(sValue, "{")
                ' Text from the "{" onward is cut off, and a line with no "{" keeps its whole
                ' remainder.
                If iPosBracket > 0 Then sValue = Mid(sValue, 1, iPosBracket - 1)
                sValue = Trim(sValue)
                sReturnHTML = sReturnHTML & "<option>" & sValue & "</option>"
            End If
        Loop

        sr.Close()

        Return sReturnHTML

    End Function
    ''' <summary>
    ''' Returns the 1-based pre-order position of the first Node whose Value matches, or -1 if none
    ''' matches. sTopNodeID tracks the Value of each depth-1 Node as it is passed, so on a match it
    ''' holds the top-level ancestor or the node itself. For example, in Tree &gt; A(B, C), D,
    ''' looking up C returns 3 with top "A". On a miss it holds the last top-level Value.
    ''' </summary>
    Public Function GetXMLPagePosition(ByVal sNodeID As String, ByVal sContentsXML As String, ByRef sTopNodeID As String) As Integer

        Dim xmlText As System.Xml.XmlTextReader
        Dim sPageID As String
        Dim i As Integer
        ' Initialize output
        GetXMLPagePosition = -1

        Dim rdrXML As System.IO.StringReader
        rdrXML = New System.IO.StringReader(sContentsXML)
        xmlText = New System.Xml.XmlTextReader(rdrXML)
        xmlText.XmlResolver = Nothing

        Do While xmlText.Read() = True
            If UCase(xmlText.Name) = "NODE" Then
                If xmlText.IsStartElement Then
                    i = i + 1
                    sPageID = xmlText.GetAttribute("Value")
                    If xmlText.Depth = 1 Then sTopNodeID = sPageID
                    If UCase(sPageID) = UCase(sNodeID) Then
                        GetXMLPagePosition = i
                        Exit Function
                    End If
                End If
            End If
        Loop

        xmlText.Close()

    End Function
    ''' <summary>
    ''' Returns the Text of the first element of any name whose Value matches case-insensitively, or
    ''' "" if none does. An empty sNodeID matches the first element without a Value attribute,
    ''' because VB compares Nothing equal to "".
    ''' </summary>
    Public Function GetXMLPageName(ByVal sNodeID As String, ByVal sContentsXML As String) As String

        Dim xmlText As System.Xml.XmlTextReader
        Dim sPageID, sPageName As String
        ' Initialize output
        GetXMLPageName = ""

        Dim rdrXML As System.IO.StringReader
        rdrXML = New System.IO.StringReader(sContentsXML)
        xmlText = New System.Xml.XmlTextReader(rdrXML)
        xmlText.XmlResolver = Nothing

        Do While xmlText.Read() = True
            sPageID = xmlText.GetAttribute("Value")
            If UCase(sPageID) = UCase(sNodeID) Then
                GetXMLPageName = xmlText.GetAttribute("Text")
                Exit Function
            End If
        Loop

        xmlText.Close()

    End Function
    ''' <summary>
    ''' Works like GetXMLPageName but returns externalURL, which is Nothing when the matching
    ''' element lacks it.
    ''' </summary>
    Public Function GetXMLPageURL(ByVal sNodeID As String, ByVal sContentsXML As String) As String

        Dim xmlText As System.Xml.XmlTextReader
        Dim sPageID As String
        ' Initialize output
        GetXMLPageURL = ""

        Dim rdrXML As System.IO.StringReader
        rdrXML = New System.IO.StringReader(sContentsXML)
        xmlText = New System.Xml.XmlTextReader(rdrXML)
        xmlText.XmlResolver = Nothing

        Do While xmlText.Read() = True
            sPageID = xmlText.GetAttribute("Value")
            If UCase(sPageID) = UCase(sNodeID) Then
                GetXMLPageURL = xmlText.GetAttribute("externalURL")
                Exit Function
            End If
        Loop

        xmlText.Close()

    End Function
    ''' <summary>
    ''' Replaces each [page:ID] in sHTML with that page's HTML, with page variables filled in.
    ''' [page:PROJ:ID] reads from the sibling project's database when a folder PROJ exists under
    ''' sProjectsPath. Inserted HTML is rescanned, so nested embeds resolve, and the 30-pass cap
    ''' stops pages that embed themselves.
    ''' </summary>
    Public Function getEmbeddedPages(ByVal sHTML As String, ByVal sProjectName As String, ByVal sProjectsPath As String, ByVal sContentsXML As String, ByRef cn As System.Data.SqlServerCe.SqlCeConnection, ByVal request As System.Web.HttpRequest, ByVal session As Web.SessionState.HttpSessionState) As String

        ' This array is replaced by GetPageVariableValues' result on every pass.
        Dim sMergeArray(2, 1) As String
        Dim bEmbedFromMergedProject As Boolean

        Dim iLevel, iPageStart, iPageEnd, iPageEndStart, iEmbedStart As Integer
        Dim sEmbedID, sEmbedHTML, sEmbedProjectName, sEmbedPageID As String
        Dim sProjectPath As String

        ' The function name doubles as the working buffer, so an early Exit Function returns
        ' whatever has been spliced so far.
        getEmbeddedPages = sHTML

        Dim SQL As String
        Dim dr As System.Data.SqlServerCe.SqlCeDataReader
        Dim cn2 As System.Data.SqlServerCe.SqlCeConnection

        Dim cmd As System.Data.SqlServerCe.SqlCeCommand

        sProjectPath = sProjectsPath & sProjectName

        Dim iPageVarArrayPosition As Integer
        Dim sPageVar As String
        Dim sPageVarValue As String
        Dim sPageName As String

        iPageStart = InStr(getEmbeddedPages, "[page:", CompareMethod.Text)

        Do Until iPageStart = 0
            iLevel = iLevel + 1
            If iLevel > 30 Then Exit Do
            ' iPageEndStart is the first position after the "]", where the remaining text resumes
            ' after splicing.
            iPageEndStart = InStr(iPageStart, getEmbeddedPages, "]", CompareMethod.Text) + 1
            ' 6 is the length of "[page:". With "[page:intro]" at position 10, the id starts at
            ' 16, "]" is at 21, the id is "intro" and the tail starts at 22.
            iEmbedStart = iPageStart + 6
            iPageEnd = InStr(iEmbedStart, getEmbeddedPages, "]", CompareMethod.Binary)
            ' An unterminated placeholder ends processing and leaves that placeholder unchanged.
            If iPageEnd = 0 Then
                Exit Function
            End If
            sEmbedID = Mid(getEmbeddedPages, iEmbedStart, iPageEnd - iEmbedStart)
            bEmbedFromMergedProject = False
            ' The text before the first colon counts as a project only if its folder exists.
            ' Otherwise the whole id, colon included, is looked up in the current project.
            If InStr(sEmbedID, ":", CompareMethod.Binary) > 0 Then
                sEmbedProjectName = Mid(sEmbedID, 1, InStr(sEmbedID, ":", CompareMethod.Binary) - 1)
                If IO.Directory.Exists(sProjectsPath & sEmbedProjectName) Then bEmbedFromMergedProject = True
            End If

            If bEmbedFromMergedProject = True Then
                sEmbedPageID = Mid(sEmbedID, InStr(sEmbedID, ":", CompareMethod.Binary) + 1)
                If IO.Directory.Exists(sProjectsPath & sEmbedProjectName) Then
                    cn2 = New System.Data.SqlServerCe.SqlCeConnection("Data Source = " & sProjectsPath & sEmbedProjectName & "\data\project.sdf")
                    cn2.Open()
                    SQL = "Select * from [_HelpPages] where id=@id"
                    cmd = New System.Data.SqlServerCe.SqlCeCommand(SQL, cn2)
                    cmd.Parameters.AddWithValue("@id", sEmbedPageID)
                Else
                    SQL = "Select * from [_HelpPages] where id=@id"
                    cmd = New System.Data.SqlServerCe.SqlCeCommand(SQL, cn)
                    cmd.Parameters.AddWithValue("@id", sEmbedID)
                End If
            Else
                SQL = "Select * from [_HelpPages] where id=@id"
                cmd = New System.Data.SqlServerCe.SqlCeCommand(SQL, cn)
                cmd.Parameters.AddWithValue("@id", sEmbedID)
            End If

            dr = cmd.ExecuteReader()

            If dr.Read = True Then

                sEmbedHTML = dr("html")

                ' If Draft Mode is on, then show the draft page
                If UCase(session(sProjectName & "_prop_DraftMode")) = "ON" _
                    And "" & dr("draftHTML") <> "" _
                    And UCase(session(sProjectName & "_perm_editpages")) = "TRUE" Then

                    sEmbedHTML = dr("draftHTML")
                End If

                sPageName = dr("pagename")

            Else

                ' A missing page leaves a red notice in its place, so the placeholder is still
                ' consumed.
                sEmbedHTML = "<span style='color:red'>Embed page '" & sEmbedID & "' not found.</span>"

            End If

            dr.Close()
            cmd.Dispose()

            ' The result is read with row 1 holding variable names and row 2 their values,
            ' starting from column 1.
            sMergeArray = GetPageVariableValues(sEmbedHTML, sProjectName, sProjectPath, sEmbedID, sPageName, sContentsXML, session, "dynamic", cn, request)

            For iPageVarArrayPosition = 1 To UBound(sMergeArray, 2)

                If sMergeArray(1, iPageVarArrayPosition) <> "" Then

                    sPageVar = sMergeArray(1, iPageVarArrayPosition)
                    sPageVarValue = sMergeArray(2, iPageVarArrayPosition)

                    ' Each [name] is replaced case-insensitively inside the embedded HTML only,
                    ' before it is spliced into the page.
                    sEmbedHTML = Replace(sEmbedHTML, "[" & sPageVar & "]", sPageVarValue, , , CompareMethod.Text)

                End If

            Next iPageVarArrayPosition

            ' cn2 is set only for a sibling-project embed. Its URLs are rewritten with the
            ' session's format, and the connection is closed and cleared so that the next pass
            ' starts with it empty.
            If Not IsNothing(cn2) Then
                sEmbedHTML = ConvertMergeURLs(sEmbedHTML, sEmbedProjectName, session(sProjectName & "_format"))
                cn2.Close()
                cn2 = Nothing
            End If

            ' Insert embedded html into master html
            getEmbeddedPages = Mid(getEmbeddedPages, 1, iPageStart - 1) &
                                sEmbedHTML &
                                Mid(getEmbeddedPages, iPageEndStart)


            ' The search restarts one character past the old start, so placeholders inside the
            ' inserted HTML are found next.
            iPageStart = InStr(iPageStart + 1, getEmbeddedPages, "[page:", CompareMethod.Text)

        Loop

    End Function
    ''' <summary>
    ''' Keeps an edit lock for one page in application state under
    ''' locked_&lt;project&gt;_&lt;page&gt;, in Enterprise edition only. The lock holds the page id,
    ''' session id, user and time. A refresh updates only the time and keeps the original owner, so
    ''' any session reporting the page extends the existing lock.
    ''' </summary>
    Public Sub ReportActivePage(ByVal sProjectName As String, ByVal sPageID As String, ByVal Application As System.Web.HttpApplicationState, ByVal session As System.Web.SessionState.HttpSessionState)

        Dim sPageLock(3) As String   ' PageID, SessionID, LockedBy, LastActionTime
        Dim sLockedBy As String


        If UCase(AppEdition(sProjectName, session)) <> "ENTERPRISE EDITION" Then Exit Sub ' Lite Edition

        sLockedBy = session(sProjectName & "_username")

        ' Pruning first means a lock older than 60 seconds is removed, so this call creates a new
        ' lock owned by the caller.
        DeleteExpiredLocks(Application)

        If IsNothing(Application("locked_" & sProjectName & "_" & sPageID)) Then
            ' Create page lock
            sPageLock(0) = sPageID
            sPageLock(1) = session.SessionID
            sPageLock(2) = sLockedBy
            ' Now is stored as a culture-formatted string, which DeleteExpiredLocks and
            ' IsContentsLocked parse back.
            sPageLock(3) = Now
            Application("locked_" & sProjectName & "_" & sPageID) = sPageLock
        Else
            ' Refresh page lock
            sPageLock = Application("locked_" & sProjectName & "_" & sPageID)
            sPageLock(3) = Now
            Application("locked_" & sProjectName & "_" & sPageID) = sPageLock
        End If

    End Sub
    ''' <summary>
    ''' Works like ReportActivePage for the whole contents tree under
    ''' lockedcontents_&lt;project&gt;. Element 0 is left empty, and elements 1 to 3 hold the
    ''' session, user and time that IsContentsLocked reads.
    ''' </summary>
    Public Sub ReportActiveContents(ByVal sProjectName As String, ByVal Application As System.Web.HttpApplicationState, ByVal session As System.Web.SessionState.HttpSessionState)

        Dim sContentsLock(3) As String   ' SessionID, LockedBy, LastActionTime
        Dim sLockedBy As String

        If UCase(AppEdition(sProjectName, session)) <> "ENTERPRISE EDITION" Then Exit Sub ' Lite Edition

        sLockedBy = session(sProjectName & "_username")

        DeleteExpiredLocks(Application)

        If IsNothing(Application("lockedcontents_" & sProjectName)) Then
            ' Create contents lock
            sContentsLock(1) = session.SessionID
            sContentsLock(2) = sLockedBy
            sContentsLock(3) = Now
            Application("lockedcontents_" & sProjectName) = sContentsLock
        Else
            ' Refresh contents lock
            sContentsLock = Application("lockedcontents_" & sProjectName)
            sContentsLock(3) = Now
            Application("lockedcontents_" & sProjectName) = sContentsLock
        End If


    End Sub
    ''' <summary>
    ''' Treats every array-valued application entry as a lock whose element 3 is a time, so any such
    ''' entry needs at least four elements with a parsable date there. Entries more than 60 seconds
    ''' old are removed. At exactly 60 seconds a lock survives here, although IsContentsLocked no
    ''' longer treats it as locked.
    ''' </summary>
    Public Sub DeleteExpiredLocks(ByVal Application As System.Web.HttpApplicationState)

        Dim sPageLock(3) As String   ' PageID, SessionID, LockedBy, LastActionTime
        Dim dTimeLocked As Date
        Dim lSecondsDiff As Integer
        Dim i As Integer
        Dim sArray() As String

        ' Keys are gathered first and removed afterwards, because removing entries by position
        ' inside the first loop would shift the ones still to be checked. Slots left empty are
        ' skipped.
        ReDim sArray(Application.Count)

        For i = 0 To Application.Count - 1

            If IsArray(Application(i)) Then
                sPageLock = Application(i)
                dTimeLocked = sPageLock(3)
                lSecondsDiff = DateDiff("S", dTimeLocked, Now)
                If lSecondsDiff > 60 Then
                    sArray(i) = Application.Keys(i)
                End If
            End If
        Next i

        For i = 0 To UBound(sArray)
            If sArray(i) <> "" Then Application.Remove(sArray(i))
        Next i

    End Sub

End Module
