' Lets a user who holds the security-group management right view, create, copy or edit one
' security group of a project, whose data lives in a SQL Server Compact file under the project
' folder. On the first request, Page_Load fills the skin list and builds index-aligned checkbox
' lists for every user table and data subfolder. DisplayRecord then lays the stored group flags
' and per-dataset and per-folder rights over those lists. Order matters: stored rows are matched
' to list items by value, so the lists must exist before DisplayRecord runs. On OK, SaveGroup
' inserts or updates the group row, replaces its dataset and folder permission rows, hands the
' session to _Startup.GetProjectPermissions and redirects to the group list.
Imports System.Data.SqlServerCe
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.IO

Partial Class tools_SecurityGroupDetail
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on every request, postbacks included. When the permission check fails, the whole form
    ''' wrapper is hidden and nothing is loaded, but control events such as btnok_Click still fire
    ''' afterwards.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sProjectName As String = Request.QueryString("projectname")

        If _Misc.CanViewForm("managesecuritygroups", sProjectName, Response, Session) = False Then
            tblwrapper.Style("display") = "none"
            Exit Sub
        End If

        ' Controls are filled only on the first request, so the user's checkbox and text choices
        ' survive the postback that triggers btnok_Click. Refilling here would reset them before
        ' SaveGroup reads them.
        If Page.IsPostBack = False Then
            PopulateSkinList()
            DisplayDatasets(sProjectName)
            DisplayRecord()
        End If
    End Sub

    ''' <summary>
    ''' Builds the skin drop-down with "[default]" as its first entry, followed by one entry per
    ''' file in the project folder whose name starts with "skin_".
    ''' </summary>
    Sub PopulateSkinList()
        Dim sProjectName As String
        Dim sSkinShortName As String
        sProjectName = Request.QueryString("projectname")

        Dim sProjectsPath As String
        Dim sProjectFolder As String
        sProjectsPath = _Misc.GetProjectsPath(Request)
        sProjectFolder = sProjectsPath & sProjectName & "\"

        ' The folder is validated here, so an unacceptable project name throws an HTTP 400 before
        ' any directory is listed.
        sProjectFolder = GetProjectFolder(sProjectsPath, sProjectName)

        lstdefaultskin.Items.Add("[default]")
        Dim di2 As New IO.DirectoryInfo(sProjectFolder)
        For Each aFileInfo As FileInfo In di2.GetFiles("skin_*")
            sSkinShortName = aFileInfo.Name
            ' Removes a four-character extension and then the five-character "skin_" prefix. For
            ' example, "skin_blue.css" becomes "skin_blue" and then "blue", which is the value
            ' later stored as a group's defaultskin.
            sSkinShortName = Left(sSkinShortName, Len(sSkinShortName) - 4)
            sSkinShortName = Right(sSkinShortName, Len(sSkinShortName) - 5)
            lstdefaultskin.Items.Add(sSkinShortName)
        Next
    End Sub

    ''' <summary>
    ''' Returns the project folder as projectsPath &amp; name &amp; "\", unresolved, but only after
    ''' checking the resolved form. The name must contain no semicolon, and the full path must still
    ''' lie under the resolved projects path. For example, with projects path "C:\p\" and name
    ''' "..\x", the folder resolves to "C:\x\", which does not start with "C:\p\", so a 400 is
    ''' thrown. The semicolon test matters because the folder is pasted into a "Data Source = ..."
    ''' connection string, where a semicolon would end that value.
    ''' </summary>
    Private Function GetProjectFolder(ByVal sProjectsPath As String, ByVal sProjectName As String) As String
        Dim sProjectFolder As String = sProjectsPath & sProjectName & "\"
        ' An empty projects path is treated as the current directory. A trailing backslash is
        ' added in that case so the prefix test compares whole folder names rather than partial
        ' ones.
        Dim sBase As String = Path.GetFullPath(If(sProjectsPath = "", ".\", sProjectsPath))
        If sProjectsPath = "" AndAlso Not sBase.EndsWith("\") Then sBase = sBase & "\"
        ' Concatenating with "" turns a missing (Nothing) query value into an empty string, so
        ' IndexOf does not throw.
        If ("" & sProjectName).IndexOf(";"c) >= 0 OrElse _
           Not Path.GetFullPath(sProjectFolder).StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then
            Throw New HttpException(400, "Invalid project name.")
        End If
        Return sProjectFolder
    End Function

    ''' <summary>
    ''' Adds one item per table whose name does not start with "_", which leaves out tables such as
    ''' _SecurityGroups that this page reads itself. Each table goes into all four lists in the same
    ''' order, so index i names the same table in Add, Edit, Delete and Find. Only the Add item
    ''' carries a visible label.
    ''' </summary>
    Sub DisplayDatasets(ByVal sProjectName As String)
        Dim oItem As ListItem

        Dim sProjectsPath As String
        Dim sProjectFolder As String
        sProjectsPath = _Misc.GetProjectsPath(Request)
        sProjectFolder = GetProjectFolder(sProjectsPath, sProjectName)

        Dim myData As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
        myData.Open()
        Dim sSQL1 As String = "select TABLE_NAME FROM INFORMATION_SCHEMA.TABLES"
        Dim command1 As New SqlCeCommand(sSQL1, myData)
        Dim dr1 As SqlCeDataReader = command1.ExecuteReader
        While dr1.Read
            Dim sTableName As String = dr1("table_name")
            If Left(sTableName, 1) <> "_" Then
                oItem = New ListItem
                oItem.Text = sTableName & ": "
                oItem.Value = sTableName
                ChkDatasetAdd.Items.Add(oItem)

                oItem = New ListItem
                oItem.Text = ""
                oItem.Value = sTableName
                ChkDatasetEdit.Items.Add(oItem)

                oItem = New ListItem
                oItem.Text = ""
                oItem.Value = sTableName
                ChkDatasetDelete.Items.Add(oItem)

                oItem = New ListItem
                oItem.Text = ""
                oItem.Value = sTableName
                ChkDatasetFind.Items.Add(oItem)

                ' The permissions row is revealed only when at least one user table exists.
                trDatasetPermissions.Style("display") = ""
            End If
        End While

        ' Every subfolder of data\ except ATTACHMENTS (compared without regard to case) gets an
        ' Add and a Delete item, aligned by index in the same way as the dataset lists.
        Dim di As New IO.DirectoryInfo(sProjectFolder & "data\")
        Dim aryDi As IO.DirectoryInfo() = di.GetDirectories
        Dim dri As IO.DirectoryInfo

        For Each dri In aryDi
            If UCase(dri.Name) <> "ATTACHMENTS" Then
                oItem = New ListItem
                oItem.Text = dri.Name & ": "
                oItem.Value = dri.Name
                ChkFileFolderAdd.Items.Add(oItem)

                oItem = New ListItem
                oItem.Text = ""
                oItem.Value = dri.Name
                ChkFileFolderDelete.Items.Add(oItem)

                trFileFolderPermissions.Style("display") = ""
            End If
        Next

        di = Nothing

        myData.Close()
    End Sub

    ''' <summary>
    ''' With no securitygroup value in the query string, the page is in new-group mode: the name box
    ''' is enabled and nothing is loaded. Otherwise the group row and its permission rows are read.
    ''' The name box is enabled here only for new and copy modes, so in edit mode it keeps its
    ''' markup setting.
    ''' </summary>
    Sub DisplayRecord()
        Dim i As Integer

        Dim sProjectName As String = Request.QueryString("projectname")

        Dim sProjectsPath As String = _Misc.GetProjectsPath(Request)
        Dim sProjectFolder As String = GetProjectFolder(sProjectsPath, sProjectName)

        Dim sID As String = Request.QueryString("securitygroup")

        If sID = "" Then
            txtGroupName.Enabled = True
        Else
            Dim myData As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
            myData.Open()
            ' The Finally block closes the connection even if a query or one of the Boolean
            ' conversions below throws.
            Try

            Dim sSQL As String
            sSQL = _
              "Select " & _
              "* " & _
              "from [_SecurityGroups] " & _
              "where [security group] = @id"

            Dim command1 As New SqlCeCommand(sSQL, myData)
            command1.Parameters.AddWithValue("@id", sID)
            Dim dr As SqlCeDataReader = command1.ExecuteReader

            ' Copy mode prefixes the name with "Copy of ". Because SaveGroup inserts whenever the
            ' entered name is not found, saving a copy creates a new group. If no row matches the
            ' ID, the flags keep their defaults but the permission lists are still processed
            ' below.
            If dr.Read Then
                If UCase(Request.QueryString("action")) = "COPY" Then
                    txtGroupName.Enabled = True
                    txtGroupName.Text = "Copy of " & dr("security group")
                Else
                    txtGroupName.Text = "" & dr("security group")
                End If
                ' Each column is converted implicitly to Boolean, so these columns must hold
                ' non-null values or the conversion throws.
                chktools.Checked = dr("tools")
                chkpublish.Checked = dr("publish")
                chkeditpages.Checked = dr("edit pages")
                chkpublishpages.Checked = dr("publish pages")
                chkaddpages.Checked = dr("add pages")
                chkdeletepages.Checked = dr("delete pages")
                chkeditpageproperties.Checked = dr("edit page properties")
                chkApproveComments.Checked = dr("approve comments")
                chkEditValueLists.Checked = dr("edit value lists")
                chkManageUsers.Checked = dr("manage users")
                chkManageSecurityGroups.Checked = dr("manage security groups")
                chkManageVariables.Checked = dr("manage variables")
                chkManagePageTemplates.Checked = dr("manage page templates")
                chkManageTranslations.Checked = dr("manage translations")
                chkManageProperties.Checked = dr("manage properties")
                chkManageSkins.Checked = dr("manage skins")
                chkManageStyles.Checked = dr("manage styles")

            ' Selects the skin entry whose value equals the stored defaultskin, ignoring case. If
            ' no entry matches, no index is set here.
            For i = 0 To lstdefaultskin.Items.Count - 1
                If UCase(lstdefaultskin.Items(i).Value) = UCase(dr("defaultskin")) Then
                    lstdefaultskin.SelectedIndex = i
                End If
            Next

            End If

            dr.Close()
            command1.Dispose()

            'select all fields
            For i = 0 To ChkDatasetAdd.Items.Count - 1
                ChkDatasetAdd.Items(i).Selected = True
                ChkDatasetEdit.Items(i).Selected = True
                ChkDatasetDelete.Items(i).Selected = True
                ChkDatasetFind.Items(i).Selected = True
            Next

            'get permissions
            sSQL = _
                "Select * from [_DatasetSecurity] " & _
                "where [security group]=@id"

            command1 = New SqlCeCommand(sSQL, myData)
            command1.Parameters.AddWithValue("@id", sID)
            dr = command1.ExecuteReader

            'apply permissions
            While dr.Read
                ' Stored rows are matched to items by dataset name, ignoring case. Rows for tables
                ' that no longer exist match nothing and are ignored.
                For i = 0 To ChkDatasetAdd.Items.Count - 1
                    If UCase(dr("dataset")) = UCase(ChkDatasetAdd.Items(i).Value) Then
                        ChkDatasetAdd.Items(i).Selected = dr("add")
                        ChkDatasetEdit.Items(i).Selected = dr("edit")
                        ChkDatasetDelete.Items(i).Selected = dr("delete")
                        ChkDatasetFind.Items(i).Selected = dr("find")
                    End If
                Next
            End While

            dr.Close()
            command1.Dispose()

            sSQL = "Select * from [_FileFolderPermissions]"
            command1 = New SqlCeCommand(sSQL, myData)
            dr = command1.ExecuteReader
            ' Folder rights follow the same pattern as dataset rights: all checked first, then
            ' overridden by stored rows keyed on filefolder.
            sSQL = "Select * from [_FileFolderPermissions] " & _
               "where [security group]=@id"

            command1 = New SqlCeCommand(sSQL, myData)
            command1.Parameters.AddWithValue("@id", sID)
            dr = command1.ExecuteReader
            For i = 0 To ChkFileFolderAdd.Items.Count - 1
                ChkFileFolderAdd.Items(i).Selected = True
                ChkFileFolderDelete.Items(i).Selected = True
            Next
            While dr.Read
                For i = 0 To ChkFileFolderAdd.Items.Count - 1
                    If UCase(dr("filefolder")) = UCase(ChkFileFolderAdd.Items(i).Value) Then
                        ChkFileFolderAdd.Items(i).Selected = dr("add")
                        ChkFileFolderDelete.Items(i).Selected = dr("delete")
                    End If
                Next
            End While

            dr.Close()
            command1.Dispose()

            Finally
                myData.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Exits silently when the session is empty. When the project is marked locked in the session,
    ''' it writes the demo message and saves nothing. A non-empty result from _Misc.ValidateName is
    ''' shown in the message row and stops the save before the database is opened.
    ''' </summary>
    Sub SaveGroup()
        If Session.Contents.Count = 0 Then
            'session ended
            Exit Sub
        End If

        Dim sProjectName As String
        sProjectName = Request.QueryString("projectname")

        Dim sProjectsPath As String
        Dim sProjectFolder As String
        sProjectsPath = _Misc.GetProjectsPath(Request)
        sProjectFolder = GetProjectFolder(sProjectsPath, sProjectName)

        If UCase(Session(sProjectName & "_locked")) = "TRUE" Then
            Response.Write("<img src=""../_engine/images/warning_icon.png"">&nbsp;" & _Misc.GetDemoMessage)
            Exit Sub
        End If

        Dim sError As String

        sError = _Misc.ValidateName(txtGroupName.Text, "security group")

        '______________________________________________________________
        'does the name validate?
        If sError <> "" Then
            trmessage.Cells(0).InnerHtml = "<img src=""images/warning_icon.png"">&nbsp;" & sError
            trmessage.Style("display") = ""
            Exit Sub
        End If

        Dim myData As New SqlCeConnection("Data Source = " & sProjectFolder & "data\project.sdf")
        myData.Open()

        '__________________________________
        'security group names must be unique
        Dim sSQL As String
        ' Looking up the entered name decides the path. If the name is not found, a new row is
        ' inserted. If it is found, add and copy modes report a duplicate, and any other mode
        ' updates that row. An edited name that matches no row therefore takes the insert branch.
        sSQL = "Select * from [_securitygroups] where [security group]=@name"

        Dim command1 As New SqlCeCommand(sSQL, myData)
        command1.Parameters.AddWithValue("@name", txtGroupName.Text)
        Dim dr As SqlCeDataReader = command1.ExecuteReader

        ' The name and skin are sent as parameters. Each checkbox is concatenated in its string
        ' form, quoted as 'True' or 'False', and the database converts it to the column's type.
        If dr.Read = False Then
            sSQL = "INSERT INTO [_securitygroups] ("
            sSQL = sSQL & "[security group],"
            sSQL = sSQL & "[defaultskin],"
            sSQL = sSQL & "[tools],"
            sSQL = sSQL & "[publish],"
            sSQL = sSQL & "[edit pages],"
            sSQL = sSQL & "[publish pages],"
            sSQL = sSQL & "[add pages],"
            sSQL = sSQL & "[delete pages],"
            sSQL = sSQL & "[edit page properties],"
            sSQL = sSQL & "[approve comments],"
            sSQL = sSQL & "[edit value lists],"
            sSQL = sSQL & "[manage users],"
            sSQL = sSQL & "[manage security groups],"
            sSQL = sSQL & "[manage variables],"
            sSQL = sSQL & "[manage page templates],"
            sSQL = sSQL & "[manage translations],"
            sSQL = sSQL & "[manage properties],"
            sSQL = sSQL & "[manage skins],"
            sSQL = sSQL & "[manage styles]"
            sSQL = sSQL & ") " & "SELECT "

            sSQL = sSQL & "@name,"

            ' SelectedValue is stored as-is, so choosing the first entry stores the literal text
            ' "[default]".
            sSQL = sSQL & "@skin,"
            sSQL = sSQL & "'" & chktools.Checked & "',"
            sSQL = sSQL & "'" & chkpublish.Checked & "',"
            sSQL = sSQL & "'" & chkeditpages.Checked & "',"
            sSQL = sSQL & "'" & chkpublishpages.Checked & "',"
            sSQL = sSQL & "'" & chkaddpages.Checked & "',"
            sSQL = sSQL & "'" & chkdeletepages.Checked & "',"
            sSQL = sSQL & "'" & chkeditpageproperties.Checked & "',"
            sSQL = sSQL & "'" & chkApproveComments.Checked & "',"

            sSQL = sSQL & "'" & chkEditValueLists.Checked & "',"

            sSQL = sSQL & "'" & chkManageUsers.Checked & "',"
            sSQL = sSQL & "'" & chkManageSecurityGroups.Checked & "',"
            sSQL = sSQL & "'" & chkManageVariables.Checked & "',"
            sSQL = sSQL & "'" & chkManagePageTemplates.Checked & "',"
            sSQL = sSQL & "'" & chkManageTranslations.Checked & "',"
            sSQL = sSQL & "'" & chkManageProperties.Checked & "',"
            sSQL = sSQL & "'" & chkManageSkins.Checked & "',"
            sSQL = sSQL & "'" & chkManageStyles.Checked & "'"

            command1 = New SqlCeCommand(sSQL, myData)
            command1.Parameters.AddWithValue("@name", txtGroupName.Text)
            command1.Parameters.AddWithValue("@skin", lstdefaultskin.SelectedValue)
            command1.ExecuteNonQuery()
            command1.Dispose()
            _Vars.RecordAction(sProjectName, myData, "", "Add Security Group", "Added Security Group '" & txtGroupName.Text & "'", Session, Request)
        Else
            ' On a duplicate name in add or copy mode, the reader and connection are closed before
            ' leaving, because the shared cleanup further down is skipped.
            If UCase(Request.QueryString("action")) = "ADD" Or UCase(Request.QueryString("action")) = "COPY" Then
                trmessage.Cells(0).InnerHtml = "<img src=""images/warning_icon.png"">&nbsp;The name '" & txtGroupName.Text & "' already exists."
                trmessage.Style("display") = ""
                dr.Close()
                myData.Close()
                Exit Sub
            Else
                sSQL = "UPDATE [_securitygroups] SET "
                sSQL = sSQL & "[security group] = @name, "
                sSQL = sSQL & "[defaultskin] = @skin, "
                sSQL = sSQL & "[tools] = '" & chktools.Checked & "', "
                sSQL = sSQL & "[publish] = '" & chkpublish.Checked & "', "
                sSQL = sSQL & "[edit pages] = '" & chkeditpages.Checked & "', "
                sSQL = sSQL & "[publish pages] = '" & chkpublishpages.Checked & "', "
                sSQL = sSQL & "[add pages] = '" & chkaddpages.Checked & "', "
                sSQL = sSQL & "[delete pages] = '" & chkdeletepages.Checked & "', "
                sSQL = sSQL & "[edit page properties] = '" & chkeditpageproperties.Checked & "', "
                sSQL = sSQL & "[approve comments] = '" & chkApproveComments.Checked & "', "

                sSQL = sSQL & "[edit value lists] = '" & chkEditValueLists.Checked & "', "

                sSQL = sSQL & "[manage users] = '" & chkManageUsers.Checked & "', "
                sSQL = sSQL & "[manage security groups] = '" & chkManageSecurityGroups.Checked & "', "
                sSQL = sSQL & "[manage variables] = '" & chkManageVariables.Checked & "', "
                sSQL = sSQL & "[manage page templates] = '" & chkManagePageTemplates.Checked & "', "
                sSQL = sSQL & "[manage translations] = '" & chkManageTranslations.Checked & "', "
                sSQL = sSQL & "[manage properties] = '" & chkManageProperties.Checked & "', "
                sSQL = sSQL & "[manage skins] = '" & chkManageSkins.Checked & "', "
                sSQL = sSQL & "[manage styles] = '" & chkManageStyles.Checked & "'"
                ' The row is located by the entered name, the same value the existence check just
                ' found.
                sSQL = sSQL & " WHERE [security group]=@name"

                command1 = New SqlCeCommand(sSQL, myData)
                command1.Parameters.AddWithValue("@name", txtGroupName.Text)
                command1.Parameters.AddWithValue("@skin", lstdefaultskin.SelectedValue)
                command1.ExecuteNonQuery()
                command1.Dispose()

                _Vars.RecordAction(sProjectName, myData, "", "Edit Security Group", "Edit Security Group '" & txtGroupName.Text & "'", Session, Request)
            End If
        End If

        dr.Close()

        Dim sI As Integer
        Dim sGroup As String

        Dim sSQLDest As String
        Dim sSQLValues As String

        sGroup = txtGroupName.Text

        '_____________
        'dataset rights
        sSQL = "Delete from [_DatasetSecurity] where [security group]=@group"
        command1 = New SqlCeCommand(sSQL, myData)
        command1.Parameters.AddWithValue("@group", sGroup)
        command1.ExecuteNonQuery()

        For sI = 0 To ChkDatasetAdd.Items.Count - 1
            sSQLDest = ""
            sSQLValues = ""
            sSQL = "INSERT INTO [_DatasetSecurity] ("

            sSQLDest = sSQLDest & "[security group], "
            sSQLValues = sSQLValues & "@group, "

            sSQLDest = sSQLDest & "[dataset], "
            sSQLValues = sSQLValues & "@dataset, "

            sSQLDest = sSQLDest & "[add], "
            sSQLValues = sSQLValues & "'" & ChkDatasetAdd.Items(sI).Selected & "', "

            sSQLDest = sSQLDest & "[edit], "
            sSQLValues = sSQLValues & "'" & ChkDatasetEdit.Items(sI).Selected & "', "

            sSQLDest = sSQLDest & "[delete], "
            sSQLValues = sSQLValues & "'" & ChkDatasetDelete.Items(sI).Selected & "', "

            sSQLDest = sSQLDest & "[find], "
            sSQLValues = sSQLValues & "'" & ChkDatasetFind.Items(sI).Selected & "', "

            ' Every field appends ", ", so the last one always leaves a trailing separator, which
            ' is removed from both parts. The result reads "INSERT INTO [_DatasetSecurity]
            ' ([security group], [dataset], [add], [edit], [delete], [find]) SELECT @group,
            ' @dataset, 'True', 'False', 'True', 'True'".
            If Right(sSQLDest, 2) = ", " Then
                sSQLDest = Left(sSQLDest, Len(sSQLDest) - 2)
                sSQLValues = Left(sSQLValues, Len(sSQLValues) - 2)
            End If
            sSQL = sSQL & sSQLDest & ") " & "SELECT " & sSQLValues
            command1 = New SqlCeCommand(sSQL, myData)
            command1.Parameters.AddWithValue("@group", sGroup)
            command1.Parameters.AddWithValue("@dataset", ChkDatasetAdd.Items(sI).Value)
            command1.ExecuteNonQuery()
            command1.Dispose()
        Next

        '_____________
        'filefolder rights
        sSQL = "Delete from [_FileFolderPermissions] where [security group]=@group"
        command1 = New SqlCeCommand(sSQL, myData)
        command1.Parameters.AddWithValue("@group", sGroup)
        command1.ExecuteNonQuery()

        For sI = 0 To ChkFileFolderAdd.Items.Count - 1
            sSQLDest = ""
            sSQLValues = ""
            sSQL = "INSERT INTO [_FileFolderPermissions] ("

            sSQLDest = sSQLDest & "[security group], "
            sSQLValues = sSQLValues & "@group, "

            sSQLDest = sSQLDest & "[FileFolder], "
            sSQLValues = sSQLValues & "@filefolder, "

            sSQLDest = sSQLDest & "[add], "
            sSQLValues = sSQLValues & "'" & ChkFileFolderAdd.Items(sI).Selected & "', "

            sSQLDest = sSQLDest & "[delete], "
            sSQLValues = sSQLValues & "'" & ChkFileFolderDelete.Items(sI).Selected & "', "

            ' Trims the trailing ", " exactly as in the dataset loop, giving four columns: group,
            ' folder, add and delete.
            If Right(sSQLDest, 2) = ", " Then
                sSQLDest = Left(sSQLDest, Len(sSQLDest) - 2)
                sSQLValues = Left(sSQLValues, Len(sSQLValues) - 2)
            End If
            sSQL = sSQL & sSQLDest & ") " & "SELECT " & sSQLValues
            command1 = New SqlCeCommand(sSQL, myData)
            command1.Parameters.AddWithValue("@group", sGroup)
            command1.Parameters.AddWithValue("@filefolder", ChkFileFolderAdd.Items(sI).Value)
            command1.ExecuteNonQuery()
            command1.Dispose()
        Next

        ' Called while myData is still open, because the connection and the session are both
        ' handed to this call. It must stay before the Close below.
        _Startup.GetProjectPermissions(sProjectName, sProjectFolder, Session, myData)

        myData.Close()

        ' Returns to the group list for the same project once everything is saved; the group list
        ' is reached only after all permission rows are written.
        Response.Redirect("../_engine/tools_SecurityGrouplist.aspx?projectname=" & sProjectName)
    End Sub

    ''' <summary>
    ''' The permission check is repeated here because the failed check in Page_Load only hides the
    ''' form and does not stop this click event from running SaveGroup.
    ''' </summary>
    Private Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        If _Misc.CanViewForm("managesecuritygroups", Request.QueryString("projectname"), Response, Session) = False Then Exit Sub
        SaveGroup()
    End Sub

    ''' <summary>
    ''' Leaves without saving anything and returns to the group list, passing the project name
    ''' through as received.
    ''' </summary>
    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Dim sProjectName As String
        sProjectName = Request.QueryString("projectname")
        Response.Redirect("../_engine/tools_SecurityGrouplist.aspx?projectname=" & sProjectName)
    End Sub

End Class
