Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlServerCe
Imports System.Xml
Imports System.IO

Partial Public Class UpgradeProject
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The project name comes straight from the query string and is HTML-encoded only for this
        ' label; the raw value is what later builds file paths.
        lblUpgradeProject.Text = "Upgrade Project: " & Server.HtmlEncode(Request.QueryString("projectname"))

        'prepare path for the "/_engine/" folder
        Dim sFolder As String = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        ' Request.PhysicalPath points at this .aspx file. Slashes are normalised to backslashes
        ' and the path is cut after its last backslash, giving this page's folder. Then as many
        ' characters as "_engine\" has (8) are removed from the end to step up to the projects
        ' folder. Example: C:\site\_engine\UpgradeProject.aspx becomes C:\site\_engine\ and then
        ' C:\site\. Only the length is used, so the page must really sit in a folder with that
        ' name.
        sFolder = Left(sFolder, Len(sFolder) - Len("_engine\"))

        ' This path is only probed with File.Exists below and is not passed through IsInsideFolder
        ' the way the click handlers do.
        Dim sProjectPath As String = sFolder & Request.QueryString("projectname") & "\"

        ' The marker file in the project's data folder decides whether the upgrade button stays
        ' available. A folder that lacks it, including one that does not exist, drops into the
        ' older-format branches.
        If File.Exists(sProjectPath & "\data\SolveFen2012.txt") = False Then
            ' A second marker separates the two older formats. Both branches hide btnUpgrade, so
            ' the upgrade cannot be started from this page for those projects; only the message
            ' text differs.
            If File.Exists(sProjectPath & "\data\SolveFen2010.txt") = True Then
                spandesc.InnerHtml = "<span style=""color:red"">Warning: This project appears to be SolveFen 2010 format, which cannot be upgraded directly. It must first be upgraded with SolveFen 2012.<span><br/><br/>"
                btnUpgrade.Visible = False
            Else
                spandesc.InnerHtml = "<span style=""color:red"">Warning: This project appears to be SolveFen 2008 format, which cannot be upgraded directly. It must first be upgraded with SolveFen 2010.<span><br/><br/>"
                btnUpgrade.Visible = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Streams a zip of the project folder back to the browser as a download, so the user can keep
    ''' a copy before upgrading.
    ''' </summary>
    Protected Sub imgbackup_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles imgbackup.Click

        ' The one-element array is handed to GetBackupFiles and then to CreateZipStream; whatever
        ' the first call leaves in it is what the second call packs.
        Dim arrProjectFiles(0) As String
        Dim sFolder As String = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        sFolder = Left(sFolder, Len(sFolder) - Len("_engine\"))
        Dim sProjectName As String = Request.QueryString("projectname")

        'make sure the project folder lies inside the projects folder
        If IsInsideFolder(sFolder & sProjectName & "\", sFolder) = False Then Exit Sub

        ' This runs only after the containment check on the line above has passed. Otherwise the
        ' click returns without writing any output.
        GetBackupFiles(arrProjectFiles, sFolder & sProjectName, True, sProjectName, True, True, False)
        ' The download is named after the project with the suffix .dhc.zip and is written to the
        ' current Response.
        CreateZipStream(arrProjectFiles, sFolder & sProjectName, sProjectName & ".dhc.zip", Response)

    End Sub

    ''' <summary>
    ''' Converts the project from the Jet database project.dat to a new SQL CE database. The order
    ''' is: check the paths, open Access, reset "old files", copy the template project.sdf, migrate
    ''' the system tables and then the other tables, refresh the skin files, close both connections,
    ''' remove markers, and archive project.dat. It then either lists the collected errors or
    ''' redirects to the project.
    ''' </summary>
    Protected Sub btnUpgrade_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpgrade.Click

        Dim cn As SqlCeConnection
        Dim cn_Access As OleDbConnection
        Dim sFolder As String
        Dim sProjectPath As String
        Dim sTemplatePath As String
        Dim sUpgradeDesc As String = Nothing

        ' With unstructured error handling, any failure, including one raised inside a called
        ' function that has no handler of its own, jumps to ErrorHandler. From there execution
        ' usually resumes at the statement after the one that failed, so later steps still run
        ' after an earlier one breaks.
        On Error GoTo ErrorHandler

        sFolder = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        Dim sProjectName As String
        ' Three statements share this line: derive the projects folder, read the project name, and
        ' build the project path with a trailing backslash.
        sFolder = Left(sFolder, Len(sFolder) - Len("_engine\")) : sProjectName = Request.QueryString("projectname") : sProjectPath = sFolder & sProjectName & "\"

        'make sure the project folder lies inside the projects folder
        If IsInsideFolder(sProjectPath, sFolder) = False Then
            ' Reached when the name would resolve outside the projects folder (for example through
            ' "..") or to the projects folder itself. Nothing has been touched yet.
            tdUpgradeDesc.InnerHtml = "Error: Could not complete the upgrade because the project folder is invalid."
            Exit Sub
        End If

        'check template before we destroy anything
        sTemplatePath = sFolder & "template_help system\"
        ' The template is checked before anything is deleted or copied, so a missing template
        ' leaves the project exactly as it was.
        If Directory.Exists(sTemplatePath) = False Then
            tdUpgradeDesc.InnerHtml = "Error: Could not complete the upgrade because the template folder is missing: " & sTemplatePath
            Exit Sub
        End If

        'open connection to Access
        cn_Access = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & sProjectPath & "data\project.dat")
        ' If creating or opening this connection fails, the handler finds cn_Access missing or not
        ' open and leaves the Sub, so none of the later file or database work happens.
        cn_Access.Open()

        ' Any earlier "old files" folder is removed recursively and recreated empty. This keeps
        ' the File.Move of project.dat at the end from colliding with a copy left by a previous
        ' run.
        If Directory.Exists(sProjectPath & "old files") = True Then
            Directory.Delete(sProjectPath & "old files", True)
        End If
        Directory.CreateDirectory(sProjectPath & "old files")

        'if we don't have an images directory, create it (this is new for SolveFen 9.20)
        If Directory.Exists(sProjectPath & "images") = False Then
            ' The images folder must exist before default_pageicon.png is copied into it further
            ' down.
            Directory.CreateDirectory(sProjectPath & "images")
        End If

        ' The two-argument File.Copy does not overwrite. If project.sdf is already there, it
        ' throws, the handler records the message, and execution resumes, so the existing file is
        ' the one opened next.
        File.Copy(sTemplatePath & "data\project.sdf", sProjectPath & "data\project.sdf")

        'create connection to SQL CE
        cn = New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        ' The template database supplies the system tables (_Comments, _HelpPages, _Users and so
        ' on) that UpgradeTables clears and refills.
        cn.Open()

        ' The system tables (names starting with "_") are migrated first and all other tables
        ' after them. Each call returns HTML error text that is appended here. UpdateDefaultSkin
        ' and CopyDatasetTables never assign their result, so they add nothing.
        sUpgradeDesc &= UpgradeTables(cn_Access, cn)
        sUpgradeDesc &= CopyDatasetTables(cn_Access, cn)

        'copy solvefen 6 file (prevents me from dropping the table in the future)
        File.Copy(sTemplatePath & "data\solvefen6.txt", sProjectPath & "data\solvefen6.txt")

        'copy default page icon if it doesn't exist
        If File.Exists(sProjectPath & "images\default_pageicon.png") = False Then
            ' An existing page icon is kept. Only a missing one is filled from the template.
            File.Copy(sTemplatePath & "images\default_pageicon.png", sProjectPath & "images\default_pageicon.png")
        End If

        'copy mobile skin over
        If Directory.Exists(sProjectPath & "images_mobile") = True Then Directory.Delete(sProjectPath & "images_mobile", True)
        ' The mobile skin is always replaced: the old folder and both files are removed, then
        ' fresh copies come from the template. Local edits to the mobile skin do not survive.
        If File.Exists(sProjectPath & "skin_mobile.htm") = True Then File.Delete(sProjectPath & "skin_mobile.htm")
        If File.Exists(sProjectPath & "style_mobile.css") = True Then File.Delete(sProjectPath & "style_mobile.css")
        Call _Misc.CopyDirectory(sTemplatePath & "images_mobile", sProjectPath & "images_mobile")
        File.Copy(sTemplatePath & "skin_mobile.htm", sProjectPath & "skin_mobile.htm")
        File.Copy(sTemplatePath & "style_mobile.css", sProjectPath & "style_mobile.css")

        'copy INDIGO skin over
        If Directory.Exists(sProjectPath & "images_indigo") = False Then
            ' Unlike the mobile skin, the indigo images folder is copied only when absent, so an
            ' existing customised copy is preserved.
            Call _Misc.CopyDirectory(sTemplatePath & "images_indigo", sProjectPath & "images_indigo")
        End If

        ' Same rule for the indigo HTML and CSS: an existing file is left unchanged.
        If File.Exists(sProjectPath & "skin_indigo.htm") = False Then
            File.Copy(sTemplatePath & "skin_indigo.htm", sProjectPath & "skin_indigo.htm")
        End If
        If File.Exists(sProjectPath & "style_indigo.css") = False Then
            File.Copy(sTemplatePath & "style_indigo.css", sProjectPath & "style_indigo.css")
        End If

        'update default skin
        sUpgradeDesc &= UpdateDefaultSkin(cn)

        ' Both connections are closed before the data files are touched. The Jet connection holds
        ' project.dat open, and the Move below needs it released.
        cn.Close()
        cn_Access.Close()

        ' Removing this marker means that reopening this page for the upgraded project finds no
        ' marker, so Page_Load hides the upgrade button.
        If File.Exists(sProjectPath & "data\solvefen2012.txt") = True Then File.Delete(sProjectPath & "data\solvefen2012.txt")
        If File.Exists(sProjectPath & "data\project.dat(backup)") = True Then File.Delete(sProjectPath & "data\project.dat(backup)")
        If File.Exists(sProjectPath & "data\projectAccount.txt") = True Then File.Delete(sProjectPath & "data\projectAccount.txt")
        ' project.dat is archived rather than deleted, so the original data stays in "old files".
        ' The destination is free because that folder was recreated empty at the start.
        File.Move(sProjectPath & "data\project.dat", sProjectPath & "old files\project.dat")
        ' Applies only when the application name matches the hosted value and the session carries
        ' a hosted account. In that case the project path and account go to
        ' _Startup.RecordProjectEmail, but only if the new database file is actually present.
        If UCase(Application("AppName")) = "SOLVEFEN.COM" And Session("hosted_account") <> "" Then
            If File.Exists(sProjectPath & "data\project.sdf") = True Then
                Call _Startup.RecordProjectEmail(sProjectPath, Session("hosted_account"))
            End If
        End If

        ' Any collected error text keeps the user on this page with the errors and a link to the
        ' project. A clean run redirects to the project's default.aspx.
        If sUpgradeDesc <> "" Then
            'post errors
            tdUpgradeDesc.InnerHtml = "The help project was upgraded, however the following errors occurred:<br><br>" & sUpgradeDesc & "<br><br>Click the following link to open the upgraded project: <a href=""../" & sProjectName & "/default.aspx"">" & sProjectName & "/default.aspx</a>"
        Else
            Response.Redirect("../" & sProjectName & "/default.aspx")
        End If

        ' Keeps normal completion from falling into the handler below.
        Exit Sub
ErrorHandler:
        ' Each error is appended as an HTML fragment with this procedure's name, the message and
        ' the error number. The whole list is shown at once.
        sUpgradeDesc &= "<img src='images/error.png'/>btnUpgrade_Click:" + Err.Description + "(" & Err.Number & ")<br/>"
        tdUpgradeDesc.InnerHtml = sUpgradeDesc
        ' Without an open Access connection nothing is upgraded: UpgradeTables' reader loops would never end.
        If cn_Access Is Nothing OrElse cn_Access.State <> ConnectionState.Open Then Exit Sub
        ' Execution returns to the statement after the failing one. Later failures keep adding to
        ' sUpgradeDesc, which is rewritten into tdUpgradeDesc each time.
        Resume Next

    End Sub

    ''' <summary>
    ''' Switches the default skin to indigo only when it is currently 'blue'; any other choice is
    ''' left alone. The result is never assigned, so callers receive Nothing, which adds nothing
    ''' when concatenated.
    ''' </summary>
    Function UpdateDefaultSkin(ByVal cn As SqlCeConnection) As String

        Dim sSQL As String
        Dim oCmd As SqlCeCommand
        Dim MyReader_CE As SqlCeDataReader

        'switch the default skin from 'blue' to the new indigo skin
        sSQL = "SELECT * FROM [_Properties] where [property] = 'default skin' and [value] = 'blue'"
        oCmd = New SqlCeCommand(sSQL, cn)
        ' The SELECT only tests whether a matching row exists. The UPDATE carries the same
        ' condition, so it would be harmless even without the check.
        MyReader_CE = oCmd.ExecuteReader()
        If MyReader_CE.Read() = True Then
            sSQL = "UPDATE [_Properties] SET [value] = 'indigo' WHERE [property]='default skin' and [value]='blue'"
            oCmd = New SqlCeCommand(sSQL, cn)
            oCmd.ExecuteNonQuery()
        End If
        ' The reader stays open while the UPDATE runs on the same connection and is closed
        ' afterwards. Only the last command object is disposed.
        MyReader_CE.Close()
        oCmd.Dispose()

    End Function

    ''' <summary>
    ''' Adds a TEXT column DraftHTML to _HelpPages. A successful call returns Nothing; a failure,
    ''' such as the column already existing, returns an HTML error fragment.
    ''' </summary>
    Function AddDraftFields(ByVal sProjectPath As String, ByVal cn As SqlCeConnection) As String

        On Error GoTo ErrorHandler

        'add DraftHTML to _HelpPages
        Dim sSQL As String
        Dim oCmd As SqlCeCommand
        sSQL = "ALTER TABLE [_HelpPages] ADD [DraftHTML] TEXT"
        oCmd = New SqlCeCommand(sSQL, cn)
        oCmd.ExecuteNonQuery()

        Exit Function
ErrorHandler:
        AddDraftFields = AddDraftFields & "<img src='images/error.png'/>AddDraftFields:" + Err.Description + "(" & Err.Number & ")<br/>"
        Resume Next
    End Function

    ''' <summary>
    ''' Adds four BIT page-permission columns to _SecurityGroups and drops [edit contents]. Because
    ''' each failure resumes at the next statement, every ALTER is attempted independently, and each
    ''' one that fails adds its own fragment to the result.
    ''' </summary>
    Function AddSecurityGroupFields(ByVal sProjectPath As String, ByVal cn As SqlCeConnection) As String

        On Error GoTo ErrorHandler

        'add page permission fields to _SecurityGroups table
        Dim sSQL As String
        Dim oCmd As SqlCeCommand
        sSQL = "ALTER TABLE [_SecurityGroups] ADD [publish pages] BIT"
        oCmd = New SqlCeCommand(sSQL, cn)
        oCmd.ExecuteNonQuery()
        sSQL = "ALTER TABLE [_SecurityGroups] ADD [add pages] BIT"
        oCmd = New SqlCeCommand(sSQL, cn)
        oCmd.ExecuteNonQuery()
        sSQL = "ALTER TABLE [_SecurityGroups] ADD [delete pages] BIT"
        oCmd = New SqlCeCommand(sSQL, cn)
        oCmd.ExecuteNonQuery()
        sSQL = "ALTER TABLE [_SecurityGroups] ADD [edit page properties] BIT"
        oCmd = New SqlCeCommand(sSQL, cn)
        oCmd.ExecuteNonQuery()
        sSQL = "ALTER TABLE [_SecurityGroups] DROP [edit contents]"
        oCmd = New SqlCeCommand(sSQL, cn)
        oCmd.ExecuteNonQuery()

        Exit Function
ErrorHandler:
        AddSecurityGroupFields = AddSecurityGroupFields & "<img src='images/error.png'/>AddSecurityGroupFields:" + Err.Description + "(" & Err.Number & ")<br/>"
        Resume Next
    End Function

    ''' <summary>
    ''' Creates _PageHistory with an auto-numbered RecordID key starting at 1 and stepping by 1,
    ''' plus the page ID, HTML and creation date. If the table already exists, the error text is
    ''' returned instead of Nothing.
    ''' </summary>
    Function AddPageHistory(ByVal sProjectPath As String, ByVal cn As SqlCeConnection) As String

        On Error GoTo ErrorHandler

        Dim sSQL As String
        Dim oCmd As SqlCeCommand
        sSQL = "CREATE TABLE [_PageHistory] ("
        ' IDENTITY(1,1) has the database number each row itself, so inserts into this table must
        ' not supply RecordID.
        sSQL = sSQL & "[RecordID] IDENTITY(1,1) PRIMARY KEY NOT NULL, "
        sSQL = sSQL & "[ID] varchar(255), "
        sSQL = sSQL & "[HTML] Text, "
        sSQL = sSQL & "[created date] DATETIME "
        sSQL = sSQL & ")"
        oCmd = New SqlCeCommand(sSQL, cn)
        oCmd.ExecuteNonQuery()
        oCmd.Dispose() : oCmd = Nothing

        Exit Function
ErrorHandler:
        AddPageHistory = AddPageHistory & "<img src='images/error.png'/>AddPageHistory:" + Err.Description + "(" & Err.Number & ")<br>"
        Resume Next

    End Function

    ''' <summary>
    ''' Lowercases page IDs in the contents XML. The XML is read node by node, but the edits are
    ''' text replacements on a separate copy of the string, so the reader is never disturbed by the
    ''' changes.
    ''' </summary>
    Function ContentsToLower(ByVal sContentsXML As String) As String

        On Error GoTo ErrorHandler

        Dim sr As StringReader
        Dim strReader As XmlTextReader
        Dim sContentsXML_final As String
        Dim sPageID_current As String
        sr = New StringReader(sContentsXML)
        strReader = New XmlTextReader(sr)
        sContentsXML_final = sContentsXML
        ' For each start element named NODE (in any case), the Value attribute is taken as a page
        ' ID.
        Do While strReader.Read
            If UCase(strReader.Name) = "NODE" Then
                If strReader.IsStartElement Then
                    'get current page id
                    sPageID_current = strReader.GetAttribute("Value")
                    If sPageID_current <> LCase(sPageID_current) Then
                        ' The replacement matches case-insensitively and changes every occurrence
                        ' at once. Example: Value="Setup_Page" becomes Value="setup_page"
                        ' everywhere, including other nodes that spell it Value="SETUP_PAGE". Only
                        ' the exact Value="..." form with double quotes is matched.
                        sContentsXML_final = Replace(sContentsXML_final, "Value=""" & sPageID_current & """", "Value=""" & LCase(sPageID_current) & """", , , CompareMethod.Text)
                    End If
                End If
            End If
        Loop
        strReader.Close()
        ContentsToLower = sContentsXML_final
        Exit Function
ErrorHandler:
        ' The error fragment is placed in the return value, but execution resumes. If the last
        ' assignment above is reached afterwards, it overwrites the fragment with the XML.
        ContentsToLower = ContentsToLower & "<img src='images/error.png'/>ContentsToLower:" + Err.Description + "(" & Err.Number & ")<br>"
        Resume Next
    End Function

    ''' <summary>
    ''' Migrates user tables, meaning those whose names do not start with "_", in two passes: all
    ''' CREATE TABLE statements first, then row copies. Only schema rows of type TABLE are listed,
    ''' so views and system tables are skipped. There is no handler here, so the first exception
    ''' goes to btnUpgrade_Click, and any remaining tables are skipped.
    ''' </summary>
    Function CopyDatasetTables(ByVal cn_Access As OleDbConnection, ByVal cn As SqlCeConnection) As String

        Dim oCmd_Access As OleDbCommand
        Dim MyReader_Access As OleDbDataReader
        Dim oCmd_CE As SqlCeCommand
        Dim sSQL_Access As String
        Dim sSQL_CE As String
        Dim i As Integer
        Dim MySchemaTable As DataTable
        Dim sTableName As String

        'get a collection of all dataset names
        MySchemaTable = cn_Access.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})

        For i = 0 To MySchemaTable.Rows.Count - 1
            sTableName = MySchemaTable.Rows(i)("TABLE_NAME")
            If Left(sTableName, 1) <> "_" Then
                'get table structure
                sSQL_Access = "SELECT * FROM [" & sTableName & "]"
                oCmd_Access = New OleDbCommand(sSQL_Access, cn_Access)
                MyReader_Access = oCmd_Access.ExecuteReader()
                ' The reader is executed but never read. Only its column names and provider type
                ' names are used to build the CE table definition.
                sSQL_CE = BuildCreateTableQuery(sTableName, MyReader_Access)
                oCmd_CE = New SqlCeCommand(sSQL_CE, cn)
                oCmd_CE.ExecuteNonQuery()
                'clean up
                MyReader_Access.Close()
                oCmd_Access.Dispose()
                oCmd_CE.Dispose()
            End If
        Next

        'copy over data
        MySchemaTable = cn_Access.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
        For i = 0 To MySchemaTable.Rows.Count - 1
            sTableName = MySchemaTable.Rows(i)("TABLE_NAME")
            If Left(sTableName, 1) <> "_" Then
                sSQL_Access = "SELECT * FROM [" & sTableName & "]"
                oCmd_Access = New OleDbCommand(sSQL_Access, cn_Access)
                MyReader_Access = oCmd_Access.ExecuteReader()
                ' One INSERT statement is built and executed per source row. Each row gets its own
                ' command object, and only the last one is disposed.
                Do While MyReader_Access.Read() = True
                    sSQL_CE = BuildInsertDatasetQuery(sTableName, MyReader_Access)
                    oCmd_CE = New SqlCeCommand(sSQL_CE, cn)
                    oCmd_CE.ExecuteNonQuery()
                Loop
                'clean up
                MyReader_Access.Close()
                oCmd_Access.Dispose()
                oCmd_CE.Dispose()
            End If
        Next

    End Function

    ''' <summary>
    ''' Builds one INSERT for the reader's current row. DBNull becomes NULL; every other value
    ''' becomes quoted text with single quotes doubled. Example: Name="O'Hara" and Age=DBNull give
    ''' INSERT INTO [T] ([Name],[Age]) VALUES ( 'O''Hara', NULL).
    ''' </summary>
    Function BuildInsertDatasetQuery(ByVal sTableName As String, ByVal MyReader_Access As OleDbDataReader) As String

        Dim i As Integer
        Dim sDataType As String
        Dim sFieldName As String
        Dim sValue As String
        Dim sSQL_CE As String
        Dim sFields As String
        Dim sValues As String

        sSQL_CE = "INSERT INTO [" & sTableName & "] "

        For i = 0 To MyReader_Access.FieldCount - 1
            sDataType = UCase(MyReader_Access.GetDataTypeName(i))
            sFieldName = MyReader_Access.GetName(i)
            ' Prefixing with "" converts the value to a string, so numbers, dates and booleans are
            ' all sent as text literals for the target column to convert.
            sValue = "" & MyReader_Access.Item(sFieldName)
            sValue = Replace(sValue, "'", "''")
            sFields = sFields & "[" & sFieldName & "],"
            sValues = sValues & If(IsDBNull(MyReader_Access.Item(sFieldName)), " NULL,", " '" & sValue & "',")
        Next

        'print results
        sFields = Left(sFields, Len(sFields) - 1)
        sValues = Left(sValues, Len(sValues) - 1)
        sSQL_CE = sSQL_CE & "(" & sFields & ") VALUES (" & sValues & ")"
        BuildInsertDatasetQuery = sSQL_CE

    End Function

    ''' <summary>
    ''' Maps five OLE DB type names to SQL CE column types. Columns of any other type get no
    ''' definition and are left out of the new table. Example: Title as DBTYPE_WVARCHAR and Notes as
    ''' DBTYPE_WLONGVARCHAR give CREATE TABLE [T] ([Title] nvarchar(255),[Notes] ntext).
    ''' </summary>
    Function BuildCreateTableQuery(ByVal sTableName As String, ByVal MyReader_Access As OleDbDataReader) As String

        Dim i As Integer
        Dim sDataType As String
        Dim sFieldName As String
        Dim sSQL_CE As String

        sSQL_CE = "CREATE TABLE [" & sTableName & "] ("

        For i = 0 To MyReader_Access.FieldCount - 1
            sDataType = UCase(MyReader_Access.GetDataTypeName(i))
            sFieldName = MyReader_Access.GetName(i)
            If UCase(sDataType) = "DBTYPE_WVARCHAR" Then
                'text
                sSQL_CE = sSQL_CE & "[" & sFieldName & "] nvarchar(255),"
            ElseIf UCase(sDataType) = "DBTYPE_DATE" Then
                'date
                sSQL_CE = sSQL_CE & "[" & sFieldName & "] datetime,"
            ElseIf UCase(sDataType) = "DBTYPE_R8" Then
                'number
                sSQL_CE = sSQL_CE & "[" & sFieldName & "] float,"
            ElseIf UCase(sDataType) = "DBTYPE_BOOL" Then
                'boolean
                sSQL_CE = sSQL_CE & "[" & sFieldName & "] bit,"
            ElseIf UCase(sDataType) = "DBTYPE_WLONGVARCHAR" Then
                'paragraph
                sSQL_CE = sSQL_CE & "[" & sFieldName & "] ntext,"
            End If
        Next

        'remove last comma
        sSQL_CE = Left(sSQL_CE, Len(sSQL_CE) - 1)
        ' Every mapped column adds a trailing comma, and the last one is replaced by the closing
        ' parenthesis.
        sSQL_CE = sSQL_CE & ")"

        BuildCreateTableQuery = sSQL_CE

    End Function

    ''' <summary>
    ''' Refills each system table in the CE database from its Access counterpart. For each table it
    ''' deletes the template's rows, then inserts every source row. Its handler records the error
    ''' and resumes, so a failing insert skips only that row and the loop continues.
    ''' </summary>
    Function UpgradeTables(ByVal cn_Access As OleDbConnection, ByVal cn As SqlCeConnection) As String

        Dim bFoundPublic As Boolean
        Dim oCmd_Access As OleDbCommand
        Dim MyReader_Access As OleDbDataReader
        Dim oCmd As SqlCeCommand
        Dim sSQL As String
        Dim sComment As String
        Dim sPageID As String
        Dim bValidUpgradePage As Boolean
        Dim sHTML As String
        Dim sPageName As String
        Dim sKeywords As String
        Dim sContentsXML As String
        Dim sValue As String
        Dim sVariableValue As String
        Dim sVariableName As String

        UpgradeTables = ""

        On Error GoTo ErrorHandler

        'populate _Comments
        sSQL = "Delete FROM [_Comments]"
        oCmd = New SqlCeCommand(sSQL, cn)
        oCmd.ExecuteNonQuery()
        sSQL = "SELECT * FROM [_Comments]"
        oCmd_Access = New OleDbCommand(sSQL, cn_Access)
        MyReader_Access = oCmd_Access.ExecuteReader()
        Do While MyReader_Access.Read() = True
            sComment = Replace(MyReader_Access.Item("Comment"), "'", "''")
            ' INSERT ... SELECT with constant expressions inserts exactly one row. All values,
            ' including dates and flags, are given as quoted strings that SQL CE converts to the
            ' column types.
            sSQL = "INSERT INTO [_Comments] ([PageID],[Comment],[Status],[Helpful],[Username],[Fullname],[created date])" & " " & "SELECT "
            sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("PageID")) & "',"
            sSQL = sSQL & " '" & sComment & "',"
            sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Status")) & "',"
            sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Helpful")) & "',"
            sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Username")) & "',"
            sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Fullname")) & "',"
            sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Created Date")) & "'"
            oCmd = New SqlCeCommand(sSQL, cn)
            oCmd.ExecuteNonQuery()
        Loop

        'populate _Contents
        sSQL = "SELECT * FROM [_contents] WHERE [name]='help contents'"
        oCmd_Access = New OleDbCommand(sSQL, cn_Access)
        MyReader_Access = oCmd_Access.ExecuteReader()
        ' If the source has no 'help contents' row, sContentsXML stays Nothing. It then
        ' concatenates as an empty string, so the template's contents XML is cleared.
        If MyReader_Access.Read = True Then
            sContentsXML = MyReader_Access.Item("contents xml")
            sContentsXML = ContentsToLower(sContentsXML)
            ' The XML passes through ContentsToLower, then _Contents_Functions.GetXML_noAdmin, and
            ' only then gets its quotes doubled for the literal.
            sContentsXML = _Contents_Functions.GetXML_noAdmin(sContentsXML)
            sContentsXML = Replace(sContentsXML, "'", "''")
        End If
        ' This updates the template's existing 'help contents' row rather than inserting one, so
        ' the template must already contain it.
        sSQL = "UPDATE [_Contents] SET [Contents XML] = '" & sContentsXML & "' WHERE [Name]='help contents'"
        oCmd = New SqlCeCommand(sSQL, cn)
        oCmd.ExecuteNonQuery()

        'populate _DatasetSecurity
        If AccessTableExists("_DatasetSecurity", cn_Access) = True Then
            sSQL = "Delete FROM [_DatasetSecurity]"
            oCmd = New SqlCeCommand(sSQL, cn)
            oCmd.ExecuteNonQuery()
            sSQL = "SELECT * FROM [_DatasetSecurity]"
            oCmd_Access = New OleDbCommand(sSQL, cn_Access)
            MyReader_Access = oCmd_Access.ExecuteReader()
            Do While MyReader_Access.Read() = True
                sSQL = "INSERT INTO [_DatasetSecurity] ([security group],[Dataset],[Add],[Edit],[Delete],[View],[Find])" & " " & "SELECT "
                sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Security Group")) & "',"
                sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Dataset")) & "',"
                sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Add")) & "',"
                sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Edit")) & "',"
                sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Delete")) & "',"
                sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("View")) & "',"
                sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Find")) & "'"
                oCmd = New SqlCeCommand(sSQL, cn)
                oCmd.ExecuteNonQuery()
            Loop
        End If

        'populate _FileFolderPermissions
        sSQL = "Delete FROM [_FileFolderPermissions]"
        oCmd = New SqlCeCommand(sSQL, cn)
        oCmd.ExecuteNonQuery()
        sSQL = "SELECT * FROM [_FileFolderPermissions]"
        oCmd_Access = New OleDbCommand(sSQL, cn_Access)
        MyReader_Access = oCmd_Access.ExecuteReader()
        Do While MyReader_Access.Read() = True
            sSQL = "INSERT INTO [_FileFolderPermissions] ([security group],[FileFolder],[Add],[Delete])" & " " & "SELECT "
            sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Security Group")) & "',"
            sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("FileFolder")) & "',"
            sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Add")) & "',"
            sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Delete")) & "'"
            oCmd = New SqlCeCommand(sSQL, cn)
            oCmd.ExecuteNonQuery()
        Loop

        'populate _HelpPages
        sSQL = "Delete FROM [_HelpPages]"
        oCmd = New SqlCeCommand(sSQL, cn)
        oCmd.ExecuteNonQuery()
        sSQL = "SELECT * FROM [_HelpPages]"
        oCmd_Access = New OleDbCommand(sSQL, cn_Access)
        MyReader_Access = oCmd_Access.ExecuteReader()
        Do While MyReader_Access.Read() = True

            'get pageid
            sPageID = MyReader_Access.Item("ID")

            'see if it's one of the invalid upgrade pages, such as admin__activity_log which has been converted to a web service
            bValidUpgradePage = ValidUpgradePage(sPageID)

            ' Pages rejected by ValidUpgradePage are dropped from the new database. The other
            ' pages keep their IDs, authorship, dates, status, type and view counts.
            If bValidUpgradePage = True Then

                ' HTML, PageName and keywords are escaped here with a "" prefix, so a DBNull value
                ' becomes an empty string instead of raising an error.
                sHTML = Replace("" & MyReader_Access.Item("HTML"), "'", "''")
                sPageName = Replace("" & MyReader_Access.Item("PageName"), "'", "''")
                sKeywords = Replace("" & MyReader_Access.Item("keywords"), "'", "''")
                sSQL = "INSERT INTO [_HelpPages] ([ID],[HTML],[Created By],[Created Date],[Modified By],[Modified Date],[PageName],[status],[type],[keywords],[views])" & " " & "SELECT "
                sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("ID")) & "',"
                sSQL = sSQL & " '" & sHTML & "',"
                sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Created By")) & "',"
                sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Created Date")) & "',"
                sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Modified By")) & "',"
                sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Modified Date")) & "',"
                sSQL = sSQL & " '" & sPageName & "',"
                sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Status")) & "',"
                sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Type")) & "',"
                sSQL = sSQL & " '" & sKeywords & "',"
                sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Views")) & "'"
                oCmd = New SqlCeCommand(sSQL, cn)
                oCmd.ExecuteNonQuery()
            End If

        Loop

        'populate _ListItems
        sSQL = "Delete FROM [_ListItems]"
        oCmd = New SqlCeCommand(sSQL, cn)
        oCmd.ExecuteNonQuery()
        sSQL = "SELECT * FROM [_ListItems]"
        oCmd_Access = New OleDbCommand(sSQL, cn_Access)
        MyReader_Access = oCmd_Access.ExecuteReader()
        Do While MyReader_Access.Read() = True
            sSQL = "INSERT INTO [_ListItems] ([Dataset],[Field],[Value])" & " " & "SELECT "
            sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Dataset")) & "',"
            sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Field")) & "',"
            sValue = MyReader_Access.Item("Value")
            sValue = Replace(sValue, "'", "''")
            sSQL = sSQL & " '" & sValue & "'"
            oCmd = New SqlCeCommand(sSQL, cn)
            oCmd.ExecuteNonQuery()
        Loop

        'populate _Properties
        sSQL = "Delete FROM [_Properties]"
        oCmd = New SqlCeCommand(sSQL, cn)
        oCmd.ExecuteNonQuery()
        sSQL = "SELECT * FROM [_Properties]"
        oCmd_Access = New OleDbCommand(sSQL, cn_Access)
        MyReader_Access = oCmd_Access.ExecuteReader()
        Do While MyReader_Access.Read() = True
            sSQL = "INSERT INTO [_Properties] ([Property],[Value])" & " " & "SELECT "
            sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Property")) & "',"
            sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Value")) & "'"
            oCmd = New SqlCeCommand(sSQL, cn)
            oCmd.ExecuteNonQuery()
        Loop

        'populate _SecurityGroups
        bFoundPublic = False
        sSQL = "Delete FROM [_SecurityGroups]"
        oCmd = New SqlCeCommand(sSQL, cn)
        oCmd.ExecuteNonQuery()
        sSQL = "SELECT * FROM [_SecurityGroups]"
        oCmd_Access = New OleDbCommand(sSQL, cn_Access)
        MyReader_Access = oCmd_Access.ExecuteReader()
        Do While MyReader_Access.Read() = True
            ' The "" prefix keeps a DBNull group name from failing the comparison. Any casing of
            ' "public" counts.
            If UCase("" & MyReader_Access.Item("Security Group")) = "PUBLIC" Then bFoundPublic = True
            sSQL = "INSERT INTO [_SecurityGroups] ([Security Group],[DefaultSkin],[Publish],[Tools],[Edit Pages],[Approve Comments],[Edit Value Lists],[Manage Users],[Manage Security Groups],[Manage Variables],[Manage Page Templates],[Manage Translations], [Manage Properties],[Manage Skins],[Manage Styles],[Publish Pages],[Add Pages],[Delete Pages],[Edit Page Properties])" & " " & "SELECT "
            sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Security Group")) & "',"
            sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("DefaultSkin")) & "',"
            ' CStr of a boolean gives "True" or "False", which is inserted as quoted text into the
            ' permission column.
            sSQL = sSQL & " '" & CStr(MyReader_Access.Item("Publish")) & "',"
            sSQL = sSQL & " '" & CStr(MyReader_Access.Item("Tools")) & "',"
            sSQL = sSQL & " '" & CStr(MyReader_Access.Item("Edit Pages")) & "',"
            sSQL = sSQL & " '" & CStr(MyReader_Access.Item("Approve Comments")) & "',"
            sSQL = sSQL & " '" & CStr(MyReader_Access.Item("Edit Value Lists")) & "',"
            sSQL = sSQL & " '" & CStr(MyReader_Access.Item("Manage Users")) & "',"
            sSQL = sSQL & " '" & CStr(MyReader_Access.Item("Manage Security Groups")) & "',"
            sSQL = sSQL & " '" & CStr(MyReader_Access.Item("Manage Variables")) & "',"
            sSQL = sSQL & " '" & CStr(MyReader_Access.Item("Manage Page Templates")) & "',"
            sSQL = sSQL & " '" & CStr(MyReader_Access.Item("Manage Translations")) & "',"
            sSQL = sSQL & " '" & CStr(MyReader_Access.Item("Manage Properties")) & "',"
            sSQL = sSQL & " '" & CStr(MyReader_Access.Item("Manage Skins")) & "',"
            sSQL = sSQL & " '" & CStr(MyReader_Access.Item("Manage Styles")) & "',"
            ' The four new page-permission columns have no source values. The public group gets
            ' False for all four and every other group gets True. Example: source groups "Public"
            ' and "Editors" give Public four False values and Editors four True values, and no
            ' extra row is added.
            If UCase(MyReader_Access.Item("Security Group")) = "PUBLIC" Then
                sSQL = sSQL & " 'False',"
                sSQL = sSQL & " 'False',"
                sSQL = sSQL & " 'False',"
                sSQL = sSQL & " 'False'"
            Else
                sSQL = sSQL & " 'True',"
                sSQL = sSQL & " 'True',"
                sSQL = sSQL & " 'True',"
                sSQL = sSQL & " 'True'"
            End If
            oCmd = New SqlCeCommand(sSQL, cn)
            oCmd.ExecuteNonQuery()
        Loop
        ' This guarantees a public group exists after the upgrade: an all-false group with the
        ' '[default]' skin is added when the source had none.
        If bFoundPublic = False Then
            'add public group manually
            sSQL = "INSERT INTO [_SecurityGroups] ([Security Group],[DefaultSkin],[Publish],[Tools],[Edit Pages],[Approve Comments],[Edit Value Lists],[Manage Users],[Manage Security Groups],[Manage Variables],[Manage Page Templates],[Manage Translations], [Manage Properties],[Manage Skins],[Manage Styles],[Publish Pages],[Add Pages],[Delete Pages],[Edit Page Properties])" & " " & "SELECT "
            sSQL = sSQL & " 'public','[default]','false','false','false','false','false','false','false','false','false','false','false','false','false','false','false','false','false'"
            oCmd = New SqlCeCommand(sSQL, cn)
            oCmd.ExecuteNonQuery()
        End If

        'populate _Users
        bFoundPublic = False
        sSQL = "Delete FROM [_Users]"
        oCmd = New SqlCeCommand(sSQL, cn)
        oCmd.ExecuteNonQuery()
        sSQL = "SELECT * FROM [_Users]"
        oCmd_Access = New OleDbCommand(sSQL, cn_Access)
        MyReader_Access = oCmd_Access.ExecuteReader()
        Do While MyReader_Access.Read() = True
            If UCase("" & MyReader_Access.Item("username")) = "PUBLIC" Then bFoundPublic = True
            sSQL = "INSERT INTO [_Users] ([Username],[Full Name],[Password],[Security Group],[Author])" & " " & "SELECT "
            sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Username")) & "',"
            sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Full Name")) & "',"
            sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Password")) & "',"
            sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Security Group")) & "',"
            sSQL = sSQL & " '" & SqlQuote(MyReader_Access.Item("Author")) & "'"
            oCmd = New SqlCeCommand(sSQL, cn)
            oCmd.ExecuteNonQuery()
        Loop
        If bFoundPublic = False Then
            'add public user manually
            sSQL = "INSERT INTO [_Users] ([Username],[Full Name],[Password],[Security Group],[Author])" & " " & "SELECT "
            ' The added public user has an empty password, belongs to the public group and is not
            ' an author.
            sSQL = sSQL & " 'public','public','','public','false'"
            oCmd = New SqlCeCommand(sSQL, cn)
            oCmd.ExecuteNonQuery()
        End If

        'populate _Variables
        sSQL = "Delete FROM [_Variables]"
        oCmd = New SqlCeCommand(sSQL, cn)
        oCmd.ExecuteNonQuery()
        sSQL = "SELECT * FROM [_Variables]"
        oCmd_Access = New OleDbCommand(sSQL, cn_Access)
        MyReader_Access = oCmd_Access.ExecuteReader()
        Do While MyReader_Access.Read() = True
            sVariableValue = Replace(MyReader_Access.Item("Variable Value"), "'", "''")
            sVariableName = Replace(MyReader_Access.Item("Variable Name"), "'", "''")
            sSQL = "INSERT INTO [_Variables] ([Variable Name],[Variable Value])" & " " & "SELECT "
            sSQL = sSQL & " '" & sVariableName & "',"
            sSQL = sSQL & " '" & sVariableValue & "'"
            oCmd = New SqlCeCommand(sSQL, cn)
            oCmd.ExecuteNonQuery()
        Loop

        'clean up
        MyReader_Access.Close()
        oCmd_Access.Dispose()
        oCmd.Dispose()

        Exit Function
ErrorHandler:
        UpgradeTables = UpgradeTables & "<img src='images/error.png'/>UpgradeTables:" + Err.Description + "(" & Err.Number & ")<br>"
        Resume Next
    End Function

    ''' <summary>
    ''' Returns True only when sPath, after resolving "..", lies strictly below sBase. Example: with
    ''' base C:\site\, the path C:\site\docs\ gives True; C:\site\..\other\ resolves to C:\other and
    ''' gives False; an empty project name resolves to C:\site and gives False.
    ''' </summary>
    Private Function IsInsideFolder(ByVal sPath As String, ByVal sBase As String) As Boolean

        Try
            Dim sFullBase As String = Path.GetFullPath(sBase)
            ' The trailing separator on the base stops a sibling such as C:\sitex from matching
            ' the prefix C:\site.
            If Not sFullBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then sFullBase &= Path.DirectorySeparatorChar
            Dim sFullPath As String = Path.GetFullPath(sPath).TrimEnd(Path.DirectorySeparatorChar)
            ' The strict length test rejects the base folder itself. The comparison ignores case,
            ' in line with how Windows paths behave.
            Return sFullPath.Length > sFullBase.Length AndAlso sFullPath.StartsWith(sFullBase, StringComparison.OrdinalIgnoreCase)
        Catch
            ' Any exception from GetFullPath, such as illegal characters, counts as outside.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Prefixing with "" turns DBNull or Nothing into an empty string, so nulls are written as ''
    ''' rather than NULL. Example: O'Brien becomes O''Brien.
    ''' </summary>
    Private Function SqlQuote(ByVal oValue As Object) As String

        'double single quotes so the value is safe inside a SQL string literal
        SqlQuote = Replace("" & oValue, "'", "''")

    End Function

    ''' <summary>
    ''' Exactly six page IDs, compared case-insensitively, are excluded from the migration. Every
    ''' other ID, including an empty one, passes.
    ''' </summary>
    Function ValidUpgradePage(ByVal sPageID As String) As Boolean

        ValidUpgradePage = True

        If LCase(sPageID) = "admin__activity_log" Then ValidUpgradePage = False
        If LCase(sPageID) = "admin__page_summary" Then ValidUpgradePage = False
        If LCase(sPageID) = "admin__reports" Then ValidUpgradePage = False
        If LCase(sPageID) = "page_status" Then ValidUpgradePage = False
        If LCase(sPageID) = "broken_links" Then ValidUpgradePage = False
        If LCase(sPageID) = "helpful_comments" Then ValidUpgradePage = False

    End Function

    ''' <summary>
    ''' Compares table names case-insensitively against the TABLE-type schema rows. If nothing
    ''' matches, the result stays at the Boolean default of False.
    ''' </summary>
    Function AccessTableExists(ByVal sTableName As String, ByVal cn_Access As OleDbConnection) As Boolean

        Dim MySchemaTable As DataTable
        Dim i As Integer

        MySchemaTable = cn_Access.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})

        For i = 0 To MySchemaTable.Rows.Count - 1
            If UCase(MySchemaTable.Rows(i)("TABLE_NAME")) = UCase(sTableName) Then
                AccessTableExists = True
                Exit For
            End If
        Next

    End Function

End Class
