Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlServerCe
Imports Telerik.Web.UI

''' <summary>
''' Copies help pages from another project into the current one, which is named by the "projectname"
''' query string. On first load it lists eligible project folders and binds the first one's contents
''' tree to TreeView1, and changing the list rebinds the tree. On import it takes the selected
''' subtree's XML from the other project's database and gives each page an ID that does not clash.
''' It then copies the page rows and referenced images and splices the renamed subtree into this
''' project's contents XML before sending the parent window back to the project. Each project keeps
''' a SQL CE database at &lt;projects folder&gt;\&lt;name&gt;\data\project.sdf.
''' </summary>
Public Class ImportFromProject
    Inherits System.Web.UI.Page


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs only on the initial request, so a postback such as the import click does not
        ' rebuild the list and reset the selected project.
        If Page.IsPostBack = False Then

            PopulateImportProjectList()

        End If

    End Sub

    Public Sub PopulateImportProjectList()

        Dim sThisProject As String
        sThisProject = CType(Request.QueryString("projectname"), String)

        Dim sProjectsFolder As String
        sProjectsFolder = GetProjectsPath(Request)
        Dim di As New System.IO.DirectoryInfo(sProjectsFolder)
        For Each diSub As System.IO.DirectoryInfo In di.GetDirectories()
            ' A folder qualifies only when both project.sdf and solvefen6.txt exist under its data
            ' folder; the projects path is concatenated directly, so it must end with a separator.
            If System.IO.File.Exists(sProjectsFolder & diSub.Name & "\data\project.sdf") = True And System.IO.File.Exists(sProjectsFolder & diSub.Name & "\data\solvefen6.txt") = True Then
                ' Skips template folders (a case-insensitive TEMPLATE_ prefix) and the current
                ' project itself, so a project cannot import from itself.
                If UCase(Left(diSub.Name, 9)) <> "TEMPLATE_" And UCase(diSub.Name) <> UCase(sThisProject) Then
                    'Only add projects that they have access to

                    If (UCase(Application("AppName")) = "SOLVEFEN.COM") And (UCase(Session("hosted_account")) = UCase(GetHostedProjectEmail(diSub.Name))) Then
                        ' Under the hosted application name a project is listed only when its
                        ' stored email matches the session's hosted account, which opens each
                        ' candidate's database.
                        lstProjects.Items.Add(diSub.Name)
                    ElseIf UCase(Application("AppName")) <> "SOLVEFEN.COM" Then
                        lstProjects.Items.Add(diSub.Name)
                    End If

                End If
            End If
        Next

        ' Selecting the first entry and loading its tree gives the import button something to act
        ' on; with no eligible projects the tree stays empty.
        If lstProjects.Items.Count > 0 Then
            lstProjects.SelectedIndex = 0
            LoadTree(lstProjects.SelectedValue)
        End If

    End Sub

    ''' <summary>
    ''' Reads the 'email' row of _Properties in the named project's database; "" &amp; value turns a
    ''' DBNull into an empty string, and a missing row also yields an empty string.
    ''' </summary>
    Function GetHostedProjectEmail(ByVal sProjectName As String) As String
        Dim sProjectFolder As String
        sProjectFolder = GetProjectsPath(Request)
        Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & sProjectName & "\data\project.sdf")
        cn.Open()
        Dim sSQL As String
        sSQL = "Select * from [_Properties] where [property] = 'email'"
        Dim cmd As New SqlCeCommand(sSQL, cn)
        Dim dr As SqlCeDataReader
        dr = cmd.ExecuteReader
        If dr.Read Then
            GetHostedProjectEmail = "" & dr("value")
        Else
            GetHostedProjectEmail = ""
        End If

        dr.Close()
        cmd.Dispose()
        cn.Close()

    End Function

    Protected Sub btnImport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnImport.Click


        Dim sJavaScript As String
        ' Each array starts with one unused slot at index 0; GetImportPageArray appends from index
        ' 1 and ImportPageRecords loops from 1. In UpdateContents the pass over slot 0 replaces
        ' Value="" with itself.
        Dim sPageID_Array(0), sUniqueID_Array(0), sPageName_Array(0) As String
        Dim sContentsXML As String
        Dim sPageID As String


        ' This is either "--Root--", meaning the whole tree, or the ID of one page whose subtree
        ' is imported.
        sPageID = TreeView1.SelectedValue

        Dim sProjectsFolder As String
        sProjectsFolder = GetProjectsPath(Request)

        Dim sProject_remote As String
        sProject_remote = CType(lstProjects.SelectedValue, String)

        ' Both folder names are checked before any path is built from them, so neither can hold
        ' separators or consist only of dots.
        If Not IsProjectFolderName(sProject_remote) Or Not IsProjectFolderName(CType(Request.QueryString("projectname"), String)) Then
            Exit Sub
        End If

        Dim sProjectFolder_remote As String
        sProjectFolder_remote = sProjectsFolder & sProject_remote & "\"

        Dim cn_Remote As New SqlCeConnection("Data Source = " & sProjectFolder_remote & "data\project.sdf")
        cn_Remote.Open()

        Dim sThisProject As String
        sThisProject = Request.QueryString("projectname")

        Dim sProjectFolder As String
        sProjectFolder = sProjectsFolder & sThisProject & "\"

        Dim cn As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
        cn.Open()

        Dim sContentsXML_Remote As String
        ' The remote subtree is read before local state because the unique IDs must be checked
        ' against both the local contents and the remote subtree.
        sContentsXML_Remote = GetImportContentsXML(cn_Remote, sPageID, sProject_remote)

        sContentsXML = GetContentsXML(cn)

        GetImportPageArray(sContentsXML, sContentsXML_Remote, cn_Remote, sPageID_Array, sUniqueID_Array, sPageName_Array)

        ' Page rows are inserted before the contents tree is rewritten, so the new tree entries
        ' point at rows that already exist.
        ImportPageRecords(cn, cn_Remote, sPageID_Array, sUniqueID_Array, sPageName_Array)

        UpdateContents(sThisProject, sPageID_Array, sUniqueID_Array, sPageName_Array, sContentsXML_Remote, sContentsXML, cn)

        cn.Close()
        cn_Remote.Close()

        sJavaScript = "<SCRIPT type='text/javascript'>"
        ' Sends the parent window to the current project's default.aspx so it reloads with the
        ' updated contents.
        sJavaScript &= "parent.window.location.href = ""../" & sThisProject & "/default.aspx"""
        sJavaScript &= "</Script>"
        ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", sJavaScript)

    End Sub

    Sub GetImportPageArray(ByVal sXML As String, ByVal sXML_Remote As String, ByVal cn_Remote As Object, ByRef sPageID_Array As String(), ByRef sUniqueID_Array As String(), ByRef sPageName_Array As String())


        Dim x As Integer
        ' Wrapping in <Tree> lets a root import, which is a run of sibling Node elements, parse as
        ' one document.
        sXML_Remote = "<Tree>" & sXML_Remote & "</Tree>"
        Dim sr As New System.IO.StringReader(sXML_Remote)
        Dim xmlr As New System.Xml.XmlTextReader(sr)
        Do While xmlr.Read
            If xmlr.NodeType <> System.Xml.XmlNodeType.Element Then Continue Do
            Select Case LCase(xmlr.Name)
                Case "node"

                    ' The three arrays grow in step, so index x names the same page in each; the
                    ' first node lands at index 1.
                    x = UBound(sPageID_Array) + 1

                    ReDim Preserve sPageID_Array(x)
                    ReDim Preserve sUniqueID_Array(x)
                    ReDim Preserve sPageName_Array(x)
                    sPageID_Array(x) = xmlr.GetAttribute("Value")
                    sPageName_Array(x) = xmlr.GetAttribute("Text")
                    ' Passing the unique IDs assigned so far means two imported pages with the
                    ' same ID also get distinct IDs; slot x is still Nothing during this call.
                    sUniqueID_Array(x) = GetUniqueImportPageID(xmlr.GetAttribute("Value"), sXML, sXML_Remote, sUniqueID_Array)

            End Select
        Loop

    End Sub

    ''' <summary>
    ''' Tries sThisID, then sThisID1, sThisID2 and so on until a candidate is free. For example,
    ''' importing "intro" when the local XML holds Value="intro" and Value="intro1" returns
    ''' "intro2". Matching is case-insensitive.
    ''' </summary>
    Function GetUniqueImportPageID(ByVal sThisID As String, ByVal sContentsXML As String, ByVal sXML_Remote As String, ByVal sUniqueID_Array As String()) As String

        Dim nSuffix As Integer
        Dim x As Integer
        Dim bFound As Boolean
        Dim sNewID As String
        sNewID = sThisID
        Do While 1

            bFound = False
            If InStr(sContentsXML, "Value=""" & sNewID & """", CompareMethod.Text) > 0 Then
                bFound = True
            End If
            For x = 0 To UBound(sUniqueID_Array)
                If UCase(sNewID) = UCase(sUniqueID_Array(x)) Then
                    bFound = True
                End If
            Next
            ' The remote check applies only to suffixed candidates, because the unsuffixed
            ' original always occurs in the remote subtree it came from.
            If UCase(sThisID) <> UCase(sNewID) Then
                If InStr(sXML_Remote, "Value=""" & sNewID & """", CompareMethod.Text) > 0 Then
                    bFound = True
                End If
            End If
            If bFound = True Then
                'do nuffing
            Else
                Exit Do
            End If
            nSuffix += 1
            sNewID = sThisID & CType(nSuffix, String)
        Loop

        GetUniqueImportPageID = sNewID

    End Function

    ''' <summary>
    ''' For each imported page it reads the remote _HelpPages row by original ID and inserts a copy
    ''' under the unique ID. The session's username for this project is stamped as creator and
    ''' modifier, with GETDATE() times, and pages missing remotely are skipped.
    ''' </summary>
    Sub ImportPageRecords(ByVal cn As SqlCeConnection, ByVal cn_Remote As Object, ByVal sPageID_Array As String(), ByVal sUniqueID_Array As String(), ByVal sPageName_Array As String())

        On Error GoTo ExitSub
        Dim x As Integer
        Dim cmd As SqlCeCommand
        Dim cmd_remote As SqlCeCommand
        Dim dr_Remote As SqlCeDataReader
        Dim sHTML, sKeywords, sPageName As String
        Dim sSQL As String
        Dim sProjectName As String
        Dim sUserName As String
        sProjectName = CType(Request.QueryString("projectname"), String)

        ' Hides the selection table and writes a progress div, and Flush pushes the output out
        ' early so the browser can show progress page by page.
        tblSelectPage.Style.Add("display", "none")
        Response.Write("<div id='divProgressMsg' style='position:absolute;top:20px;left:20px;'></div>")
        Response.Flush()

        For x = 1 To UBound(sPageID_Array)
            ' For example, the third of five pages shows "3 of 5: " followed by that page's
            ' original ID.
            Response.Write("<script>document.getElementById('divProgressMsg').innerHTML='" & CType(x, String) & " of " & CType(UBound(sPageID_Array), String) & ": " & sPageID_Array(x) & "'</script>")
            Response.Flush()

            sSQL = "Select * from [_HelpPages] where id='" & Replace(sPageID_Array(x), "'", "''") & "'"
            cmd_remote = New SqlCeCommand(sSQL, cn_Remote)
            dr_Remote = cmd_remote.ExecuteReader
            If dr_Remote.Read Then

                sHTML = "" & dr_Remote("HTML")
                sKeywords = "" & dr_Remote("keywords")

                sPageName = sPageName_Array(x)

                ' Single quotes are doubled because every value is embedded in a quoted SQL
                ' literal.
                sHTML = Replace(sHTML, "'", "''")
                sPageName = Replace(sPageName, "'", "''")
                sKeywords = Replace(sKeywords, "'", "''")
                sUserName = Replace(CStr(Session(sProjectName & "_username")), "'", "''")

                sSQL = "INSERT INTO [_HelpPages] ([id],[pagename],[html],[keywords],[created by],[created date],[modified by],[modified date]) SELECT '" & Replace(sUniqueID_Array(x), "'", "''") & "', '" & sPageName & "', '" & sHTML & "', '" & sKeywords & "', '" & sUserName & "', GETDATE(), '" & sUserName & "', GETDATE()"

                cmd = New SqlCeCommand(sSQL, cn)
                cmd.ExecuteNonQuery()
                cmd.Dispose()

                ' Passes the unescaped HTML, since the escaped copy would have doubled quotes that
                ' break file-name matching.
                ImportPageImages("" & dr_Remote("HTML"))

            End If

            dr_Remote.Close()
            cmd_remote.Dispose()

        Next

        Exit Sub

ExitSub:
        ' Err.GetException turns the On Error jump back into an exception, so the caller sees the
        ' failure.
        Throw Err.GetException()

    End Sub

    Public Sub ImportPageImages(ByVal sPageHTML As String)

        ' Pages whose HTML never mentions "images/" cannot reference project images, so the folder
        ' scan is skipped.
        If InStr(sPageHTML, "images/", CompareMethod.Text) = 0 Then
            Exit Sub
        End If

        Dim sProjectsFolder, sLocalProjectFolder, sRemoteProjectFolder As String
        Dim sRemoteProject, sThisProject As String
        sProjectsFolder = GetProjectsPath(Request)

        ' The source project is read again from lstProjects and validated here because it is not
        ' passed in.
        sRemoteProject = CType(lstProjects.SelectedValue, String)
        sRemoteProjectFolder = sProjectsFolder & sRemoteProject & "\"

        sThisProject = CType(Request.QueryString("projectname"), String)
        If Not IsProjectFolderName(sThisProject) Or Not IsProjectFolderName(sRemoteProject) Then
            Exit Sub
        End If
        sLocalProjectFolder = sProjectsFolder & sThisProject & "\"


        ' A remote image is copied when its name, or its name with spaces written as %20, appears
        ' anywhere in the page HTML (case-insensitive). For example, "my pic.png" is matched by
        ' "my%20pic.png".
        Dim di As New System.IO.DirectoryInfo(sRemoteProjectFolder & "images\")
        Dim diar1 As System.IO.FileInfo() = di.GetFiles()
        Dim dra As System.IO.FileInfo

        'list the names of all files in the specified directory
        For Each dra In diar1

            'loop thru the images folder on the remote project
            ' if the image is used copy it into the current project if it doesn't already exist
            If InStr(sPageHTML, dra.Name, CompareMethod.Text) > 0 Or InStr(sPageHTML, Replace(dra.Name, " ", "%20"), CompareMethod.Text) Then
                ' Local images of the same name are never overwritten, so an existing local file
                ' wins over the remote one.
                If System.IO.File.Exists(sLocalProjectFolder & "images\" & dra.Name) = False Then
                    System.IO.File.Copy(sRemoteProjectFolder & "images\" & dra.Name, sLocalProjectFolder & "images\" & dra.Name)
                End If
            End If

        Next

        di = Nothing

    End Sub

    ''' <summary>
    ''' Renames the Value attributes in the remote subtree to the unique IDs and inserts the subtree
    ''' into the local contents XML. It is placed before the Admin node, or before &lt;/Tree&gt;
    ''' when there is no Admin node. The result is then written back to the 'help contents' row of
    ''' _contents.
    ''' </summary>
    Sub UpdateContents(ByVal sProjectName As String, ByVal sPageID_Array As String(), ByVal sUniqueID_Array As String(), ByVal sPageName_Array As String(), ByVal sXML_Remote As String, ByVal sContentsXML As String, ByVal cn As SqlCeConnection)

        Dim x As Integer

        For x = 0 To UBound(sUniqueID_Array)
            ' Each replacement is case-insensitive and changes every occurrence of that exact
            ' Value="..." text in the subtree.
            sXML_Remote = Replace(sXML_Remote, "Value=""" & sPageID_Array(x) & """", "Value=""" & sUniqueID_Array(x) & """", 1, -1, CompareMethod.Text)
        Next

        Dim nStart As Integer
        nStart = InStr(sContentsXML, "<Node Text=""Admin"" Value=""=admin=""", CompareMethod.Text)
        If nStart = 0 Then
            nStart = InStr(sContentsXML, "</Tree>", CompareMethod.Text)
        End If
        ' When neither marker is found the contents row is left unchanged, even though the page
        ' rows have already been inserted.
        If nStart = 0 Then
            'error
            Exit Sub
        End If

        Dim sNewXML As String
        ' InStr is 1-based and String.Insert is 0-based, hence nStart - 1 to insert just before
        ' the marker.
        sNewXML = sContentsXML.Insert(nStart - 1, sXML_Remote)
        sNewXML = Replace(sNewXML, "'", "''")

        Dim sSQL_contents As String
        sSQL_contents = "UPDATE [_contents] SET "
        sSQL_contents &= "[contents xml] = '" & sNewXML & "'"
        sSQL_contents &= " WHERE [name] = 'help contents'"
        Dim cmd As New SqlCeCommand(sSQL_contents, cn)

        cmd.ExecuteNonQuery()
        cmd.Dispose()

    End Sub

    Function GetImportContentsXML(ByVal cn_Remote As Object, ByVal sPageID As String, ByVal sProjectName As String) As String

        Dim sReturnXML As String
        Dim x As Integer

        Dim sContentsXML As String
        sContentsXML = GetContentsXML(cn_Remote)

        Dim sTmp As String
        sTmp = sContentsXML

        ' The root value comes from the synthetic node that LoadTree adds; the comparison ignores
        ' case.
        If UCase(sPageID) = "--ROOT--" Then
            'this is the root

            sTmp = GetXML_noAdmin(sTmp)

            'need to strip out the beginning <xml tags
            x = InStr(sTmp, "<node", CompareMethod.Text)

            If x > 0 Then
                ' Cutting from the first <node drops everything before it, such as an XML
                ' declaration and the opening <Tree> tag.
                sTmp = Mid(sTmp, x)
            End If
            ' With the closing tag removed, what remains is a run of sibling nodes. In this root
            ' case RemoveContentsAttributes is not applied.
            sTmp = Replace(sTmp, "</tree>", "", 1, -1, CompareMethod.Text)

            sReturnXML = sTmp

        Else
            'get all the xml for this topic and all of its children

            Dim sr As New System.IO.StringReader(sTmp)
            Dim xmlr As New System.Xml.XmlTextReader(sr)
            Dim sThisPageID As String
            Do While xmlr.Read
                Select Case LCase(xmlr.Name)
                    Case "node"
                        sThisPageID = xmlr.GetAttribute("Value")

                        If UCase(sThisPageID) = UCase(sPageID) Then
                            ' ReadOuterXml returns the matched element with all its descendants,
                            ' so the page's children are imported with it. If no node matches,
                            ' Nothing is returned.
                            sReturnXML = xmlr.ReadOuterXml
                            'Now strip off the image, command and old value attributes

                            sReturnXML = RemoveContentsAttributes(sReturnXML)
                            Exit Do

                        End If
                End Select
            Loop
            xmlr.Close()

        End If

        GetImportContentsXML = sReturnXML



    End Function

    ''' <summary>
    ''' Cuts out each ExpandedImageUrl, ImageUrl, ClientSideCommand and Value_old attribute from its
    ''' name through its closing quote. ExpandedImageUrl goes first because the ImageUrl search
    ''' would also match inside it and leave "Expanded" behind. The offsets 18, 10, 19 and 11 are
    ''' the lengths of the search strings, so each closing-quote search starts just after the
    ''' opening quote.
    ''' </summary>
    Function RemoveContentsAttributes(ByVal sXML As String) As String

        Dim y As Integer
        Dim x As Integer
        x = InStr(sXML, "ExpandedImageUrl=""", CompareMethod.Text)
        Do While x <> 0
            y = InStr(x + 18, sXML, """", CompareMethod.Text)
            If y > 0 Then
                sXML = Mid(sXML, 1, x - 1) & Mid(sXML, y + 1)
            End If
            x = InStr(x + 1, sXML, "ExpandedImageUrl=""", CompareMethod.Text)
        Loop

        x = InStr(sXML, "ImageUrl=""", CompareMethod.Text)
        Do While x <> 0
            y = InStr(x + 10, sXML, """", CompareMethod.Text)
            If y > 0 Then
                sXML = Mid(sXML, 1, x - 1) & Mid(sXML, y + 1)
            End If
            x = InStr(x + 1, sXML, "ImageUrl=""", CompareMethod.Text)
        Loop

        x = InStr(sXML, "ClientSideCommand=""", CompareMethod.Text)
        Do While x <> 0
            y = InStr(x + 19, sXML, """", CompareMethod.Text)
            If y > 0 Then
                sXML = Mid(sXML, 1, x - 1) & Mid(sXML, y + 1)
            End If
            x = InStr(x + 1, sXML, "ClientSideCommand=""", CompareMethod.Text)
        Loop

        x = InStr(sXML, "Value_old=""", CompareMethod.Text)
        Do While x <> 0
            y = InStr(x + 11, sXML, """", CompareMethod.Text)
            If y > 0 Then
                sXML = Mid(sXML, 1, x - 1) & Mid(sXML, y + 1)
            End If
            x = InStr(x + 1, sXML, "Value_old=""", CompareMethod.Text)
        Loop

        RemoveContentsAttributes = sXML

    End Function

    ''' <summary>
    ''' Rejects null or empty names, names of only dots such as "..", and names with invalid
    ''' file-name characters, which include path separators.
    ''' </summary>
    Private Function IsProjectFolderName(ByVal sName As String) As Boolean
        If String.IsNullOrEmpty(sName) Then Return False
        If sName.Trim("."c).Length = 0 Then Return False
        Return sName.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) < 0
    End Function

    Protected Sub lstProjects_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstProjects.SelectedIndexChanged

        LoadTree(CType(lstProjects.SelectedValue, String))

    End Sub

    ''' <summary>
    ''' Binds the named project's non-admin contents under a synthetic "Root" node whose value is
    ''' --Root--, so selecting that node imports the whole tree.
    ''' </summary>
    Sub LoadTree(ByVal sProjectName As String)

        Dim sProjectsFolder As String
        sProjectsFolder = GetProjectsPath(Request)

        Dim sProjectFolder As String
        sProjectFolder = sProjectsFolder & sProjectName & "\"
        Dim cn_Remote As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
        cn_Remote.Open()

        Dim sXML As String
        sXML = GetContentsXML(cn_Remote)
        sXML = GetXML_noAdmin(sXML)

        Dim x As Integer
        ' Needs a case-exact "<Node" and "</Tree>" in the XML, since IndexOf returns -1 otherwise
        ' and Insert then throws.
        x = sXML.IndexOf("<Node")
        sXML = sXML.Insert(x, "<Node Text=""Root"" Value=""--Root--"">")
        x = sXML.IndexOf("</Tree>")
        sXML = sXML.Insert(x, "</Node>")

        ' remove the images so the binding to the tree view control won't choke
        sXML = Replace(sXML, "ImageUrl=", "xImageURL=", 1, -1, CompareMethod.Text)
        sXML = Replace(sXML, "ExpandedImageUrl=", "xExpandedImageUrl=", 1, -1, CompareMethod.Text)

        ' After binding, the synthetic root is expanded and selected, so an import with no other
        ' choice takes every page.
        TreeView1.LoadXml(sXML)

        TreeView1.FindNodeByValue("--Root--").Expanded = True
        TreeView1.FindNodeByValue("--Root--").Selected = True

        cn_Remote.Close()

    End Sub

End Class
