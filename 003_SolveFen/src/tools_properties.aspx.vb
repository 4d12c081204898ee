Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlServerCe
Partial Class tools_properties
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Runs on every request, but only loads data on the first one. It first checks the project
    ''' name and the "manageproperties" permission. It then opens the project's SQL CE file at
    ''' &lt;projects path&gt;&lt;name&gt;\data\project.sdf and runs LoadTree, PopulateLists,
    ''' PopulateDatasetList and DisplayProperties on that one connection. The order matters:
    ''' DisplayProperties sets SelectedValue to values such as "False" and "Off", which only exist
    ''' once PopulateLists and PopulateDatasetList have added the items.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim cn As SqlServerCe.SqlCeConnection
        Dim sProjectName As String, sProjectPath As String, sFilePath As String
        sProjectName = Request.QueryString("projectname")
        sProjectPath = _Misc.GetProjectsPath(Request)
        ' The folder path ends with a backslash so "data\project.sdf" can be appended directly;
        ' for example, project "demo" gives <projects path>demo\data\project.sdf.
        sFilePath = sProjectPath & sProjectName & "\"

        ' When either check fails, the whole wrapper table is hidden and nothing is read from the
        ' database, so the page renders empty.
        If Not IsProjectFolderName(sProjectName) OrElse _Misc.CanViewForm("manageproperties", sProjectName, Response, Session) = False Then
            tblwrapper.Style("display") = "none"
            Exit Sub
        End If

        ' On postback the controls keep the values the user edited, so btnok_Click saves those
        ' instead of values reloaded from the database.
        If Not Page.IsPostBack Then

            cn = New SqlServerCe.SqlCeConnection("Data Source = " & sFilePath & "data\project.sdf")
            ' The Finally block closes the connection even if one of the load steps throws.
            Try
            cn.Open()

            LoadTree(cn)
            PopulateLists()
            PopulateDatasetList(sProjectName, sFilePath, cn)
            DisplayProperties(sFilePath, sProjectName, cn)
            Finally
            cn.Close()
            End Try
        End If

    End Sub


    ''' <summary>
    ''' Accepts a project name only if it has no character from Path.GetInvalidFileNameChars and is
    ''' not made up of dots and spaces alone. Concatenating with "" turns Nothing into an empty
    ''' string before the checks run.
    ''' </summary>
    Private Function IsProjectFolderName(ByVal sProjectName As String) As Boolean
        Dim sName As String = "" & sProjectName
        If sName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return False
        ' Traces: ".." becomes "" after removing dots and returns False; " " trims to "" and
        ' returns False; "my.proj" becomes "myproj" and returns True; an empty or missing name
        ' returns True through the first clause.
        Return sName = "" OrElse sName.Replace(".", "").Trim() <> ""
    End Function

    ''' <summary>
    ''' Fills the users-dataset list with the database's table names, reading them from
    ''' INFORMATION_SCHEMA.TABLES over the open connection it is given.
    ''' </summary>
    Sub PopulateDatasetList(ByVal sProjectName As String, ByVal sProjectPath As String, ByRef cn As SqlServerCe.SqlCeConnection)

        Dim i As Integer
        Dim cmdCE As SqlServerCe.SqlCeCommand
        Dim rst As SqlServerCe.SqlCeDataReader
        Dim dt As DataTable
        Dim sSQL As String, sTableName As String

        ' The blank " " entry stands for "no users dataset"; btnok_Click trims it to "" and then
        ' skips AddUsersDatasetFields.
        lstUsersDataset.Items.Add(" ")

        sSQL = "select TABLE_NAME FROM INFORMATION_SCHEMA.TABLES"
        cmdCE = New SqlServerCe.SqlCeCommand(sSQL, cn)
        rst = cmdCE.ExecuteReader

        Do While rst.Read
            sTableName = rst.Item("table_name")
            ' Tables whose names start with "_", such as [_Properties], are left out of the list.
            If Left(sTableName, 1) <> "_" Then
                lstUsersDataset.Items.Add(sTableName)
            End If
        Loop
        rst.Close()

        cmdCE.Dispose()
    End Sub

    ''' <summary>
    ''' Puts the stored project properties into the controls. Defaults are set first, then each row
    ''' of [_Properties] overrides the control its name matches. Names and list values are compared
    ''' in upper case, because btnok_Click saves names in mixed case such as "default skin" and
    ''' "Help Format". If a property appears in more than one row, the later row wins. A stored list
    ''' value that matches no item leaves that list's selection unchanged.
    ''' </summary>
    Sub DisplayProperties(ByVal sProjectpath As String, ByVal sProjectName As String, ByRef cn As SqlServerCe.SqlCeConnection)
        Dim i As Integer
        Dim cmdCE As SqlServerCe.SqlCeCommand
        Dim rst As SqlServerCe.SqlCeDataReader
        Dim sSQL As String, sProperty As String, sValue As String

        sSQL = "Select * from [_Properties]"
        cmdCE = New SqlServerCe.SqlCeCommand(sSQL, cn)
        rst = cmdCE.ExecuteReader

        ' These defaults apply when a property has no row.
        txtStartPage.Text = "[First Page]"
        lstAllowScripts.SelectedValue = "False"
        lstDraftMode.SelectedValue = "Off"
        lstRestrictedProject.SelectedValue = "False"
        ' The two browser titles fall back to session values keyed
        ' "<project>_prop_FramesBrowserTitle" and "<project>_prop_FlatBrowserTitle" rather than to
        ' fixed text.
        txtFramesBrowserTitle.Text = Session.Item(sProjectName & "_prop_FramesBrowserTitle")
        txtFlatBrowserTitle.Text = Session.Item(sProjectName & "_prop_FlatBrowserTitle")
        txtDocumentExtensions.Text = "[auto]"
        lstSMTPEnableSSL.SelectedValue = "False"

        Do While rst.Read
            ' Concatenating with "" turns database nulls into empty strings, so the UCase
            ' comparisons below never see a null.
            sProperty = "" & rst.Item("property")
            sValue = "" & rst.Item("value")
            If UCase(sProperty) = "DEFAULT SKIN" Then
                ' Case-insensitive match against the skin names that PopulateLists derived from
                ' the skin_* files; for example, a stored "BLUE" selects the item "blue".
                For i = 0 To lstDefaultSkin.Items.Count - 1
                    If UCase(lstDefaultSkin.Items(i).Value) = UCase(sValue) Then
                        lstDefaultSkin.SelectedIndex = i
                    End If
                Next
            End If

            If UCase(sProperty) = "STARTUP PAGE" Then
                ' An empty stored startup page is shown as the placeholder "[First Page]", the
                ' same as when the row is missing.
                If sValue = "" Then
                    txtStartPage.Text = "[First Page]"
                Else
                    txtStartPage.Text = sValue
                End If
            End If

            If UCase(sProperty) = "HELP FORMAT" Then
                For i = 0 To lstHelpFormat.Items.Count - 1
                    If UCase(lstHelpFormat.Items(i).Value) = UCase(sValue) Then
                        lstHelpFormat.SelectedIndex = i
                    End If
                Next
            End If

            If UCase(sProperty) = "DEFAULT SEARCH CONDITION" Then
                For i = 0 To lstDefaultSearchCondition.Items.Count - 1
                    If UCase(lstDefaultSearchCondition.Items(i).Value) = UCase(sValue) Then
                        lstDefaultSearchCondition.SelectedIndex = i
                    End If
                Next
            End If

            If UCase(sProperty) = "DRAFT MODE" Then
                ' Anything other than "on" in any case maps to "Off"; for example, "on" selects
                ' "On" and "yes" selects "Off".
                If UCase(sValue) = "ON" Then
                    lstDraftMode.SelectedValue = "On"
                Else
                    lstDraftMode.SelectedValue = "Off"
                End If
            End If

            If UCase(sProperty) = "ALLOW SCRIPTS" Then
                ' Only "true" in any case selects "True"; any other stored text, including "",
                ' selects "False".
                If UCase(sValue) = "TRUE" Then
                    lstAllowScripts.SelectedValue = "True"
                Else
                    lstAllowScripts.SelectedValue = "False"
                End If
            End If

            If UCase(sProperty) = "RESTRICTED" Then
                If UCase(sValue) = "TRUE" Then
                    lstRestrictedProject.SelectedValue = "True"
                Else
                    lstRestrictedProject.SelectedValue = "False"
                End If
            End If

            If UCase(sProperty) = "DEFAULT COMMENT STATUS" Then
                For i = 0 To lstDefaultCommentStatus.Items.Count - 1
                    If UCase(lstDefaultCommentStatus.Items(i).Value) = UCase(sValue) Then
                        lstDefaultCommentStatus.SelectedIndex = i
                    End If
                Next
            End If

            If UCase(sProperty) = "USERS DATASET" Then
                ' Matches against the table names added by PopulateDatasetList, so a stored table
                ' that no longer exists leaves the blank item selected.
                For i = 0 To lstUsersDataset.Items.Count - 1
                    If UCase(lstUsersDataset.Items(i).Value) = UCase(sValue) Then
                        lstUsersDataset.SelectedIndex = i
                    End If
                Next
            End If

            If UCase(sProperty) = "FRAMES BROWSER TITLE" Then
                txtFramesBrowserTitle.Text = sValue
            End If

            If UCase(sProperty) = "FLAT BROWSER TITLE" Then
                txtFlatBrowserTitle.Text = sValue
            End If

            If UCase(sProperty) = "DOCUMENT EXTENSIONS" Then

                txtDocumentExtensions.Text = sValue
            End If

            If UCase(sProperty) = "SMTP SERVER" Then
                If sValue = "" Then
                    txtSMTPServer.Text = ""
                Else
                    txtSMTPServer.Text = sValue
                End If
            End If

            If UCase(sProperty) = "SMTP USERNAME" Then
                If sValue = "" Then
                    txtSMTPUserName.Text = ""
                Else
                    txtSMTPUserName.Text = sValue
                End If
            End If

            If UCase(sProperty) = "SMTP PASSWORD" Then
                If sValue = "" Then
                    txtSMTPPassword.Text = ""
                Else
                    txtSMTPPassword.Text = sValue
                    ' Adding the value attribute makes the stored text render even when the text
                    ' box is in password mode, where ASP.NET does not render Text.
                    txtSMTPPassword.Attributes.Add("value", "" & sValue)

                End If

            End If

            If UCase(sProperty) = "SMTP ENABLESSL" Then
                If UCase(sValue) = "TRUE" Then
                    lstSMTPEnableSSL.SelectedValue = "True"
                Else
                    lstSMTPEnableSSL.SelectedValue = "False"
                End If
            End If

            If UCase(sProperty) = "SMTP PORT" Then
                If sValue = "" Then
                    txtSMTPPort.Text = ""
                Else
                    txtSMTPPort.Text = sValue
                End If
            End If

        Loop
        rst.Close()

        cmdCE.Dispose()

        ' Outside "ENTERPRISE EDITION" (any case), these three lists are disabled and dimmed.
        ' btnok_Click still saves them along with every other control.
        If UCase(Session.Item("appedition")) <> "ENTERPRISE EDITION" Then
            lstDraftMode.Enabled = False : lstDraftMode.Style("opacity") = ".3"
            lstAllowScripts.Enabled = False : lstAllowScripts.Style("opacity") = ".3"
            lstDefaultCommentStatus.Enabled = False : lstDefaultCommentStatus.Style("opacity") = ".3"
        End If

    End Sub

    ''' <summary>
    ''' Builds the contents tree shown on this page. It reads the contents XML from the database,
    ''' passes it through GetXML_noHidden with the session's skin, then loads the result into the
    ''' TreeView.
    ''' </summary>
    Sub LoadTree(ByRef cn As SqlServerCe.SqlCeConnection)
        Dim sProjectName As String, sProjectPath As String, sFilePath As String, sXML As String
        sProjectName = Request.QueryString("projectname")

        sProjectPath = _Misc.GetProjectsPath(Request)
        sFilePath = sProjectPath & sProjectName & "\"

        ' AddAt(0) places the project's pagestyles.css link ahead of the existing head content.
        Header.Controls.AddAt(0, New LiteralControl("<link href=""../" & sProjectName & "/pagestyles.css"" type=""text/css"" rel=""stylesheet""/>"))

        sXML = _Contents_Functions.GetContentsXML(cn)
        sXML = _Contents_Functions.GetXML_noHidden(sXML, Session(sProjectName & "_skin"))
        ' CompareMethod.Text makes the match case-insensitive; for example,
        ' ImageUrl="images/page.gif" in project "demo" becomes ImageUrl="../demo/images/page.gif".
        sXML = Replace(sXML, "ImageUrl=""images/", "ImageUrl=""../" & sProjectName & "/images/", , , CompareMethod.Text) ' page icons are kept project-relative

        ' Load contents tree
        Me.TreeView_properties.LoadXml(sXML)

    End Sub
    ''' <summary>
    ''' Adds the fixed options to each list. Items.Add with a string sets both the text and the
    ''' value, and these are the strings DisplayProperties compares against and btnok_Click saves.
    ''' Skin names come from files named skin_* in the project folder.
    ''' </summary>
    Sub PopulateLists()
        Dim sProjectName As String
        Dim sFilePath As String
        Dim sProjectPath As String

        sProjectName = Request.QueryString("projectname")
        sProjectPath = _Misc.GetProjectsPath(Request)
        sFilePath = sProjectPath & sProjectName & "\"


        lstHelpFormat.Items.Add("Frames")
        lstHelpFormat.Items.Add("Flat")

        lstDefaultSearchCondition.Items.Add("Exact Phrase")
        lstDefaultSearchCondition.Items.Add("All Words")
        lstDefaultSearchCondition.Items.Add("Any Words")
        lstDefaultSearchCondition.Items.Add("Page Names Only")

        lstRestrictedProject.Items.Add("True")
        lstRestrictedProject.Items.Add("False")

        lstDraftMode.Items.Add("On")
        lstDraftMode.Items.Add("Off")

        lstAllowScripts.Items.Add("True")
        lstAllowScripts.Items.Add("False")

        lstDefaultCommentStatus.Items.Add("Pending")
        lstDefaultCommentStatus.Items.Add("Visible")
        lstDefaultCommentStatus.Items.Add("Hidden")

        lstSMTPEnableSSL.Items.Add("True")
        lstSMTPEnableSSL.Items.Add("False")

        Dim dirInfo As New System.IO.DirectoryInfo(sFilePath)
        Dim file As System.IO.FileInfo
        Dim sSkinName As String

        For Each file In dirInfo.GetFiles("skin_*")
            sSkinName = file.Name
            ' Drops the last four characters and then the first five. For example, "skin_blue.xml"
            ' becomes "skin_blue" and then "blue".
            sSkinName = Left(sSkinName, Len(sSkinName) - 4)
            sSkinName = Right(sSkinName, Len(sSkinName) - 5)
            lstDefaultSkin.Items.Add(sSkinName)
        Next file

    End Sub

    ''' <summary>
    ''' Saves every property control back to [_Properties], then records the action and reloads the
    ''' project properties. The locked check runs first, followed by the same name and permission
    ''' checks as Page_Load.
    ''' </summary>
    Private Sub btnok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnok.Click
        Dim cn As SqlServerCe.SqlCeConnection
        Dim sProjectName As String, sProjectPath As String, sFilePath As String
        sProjectName = Request.QueryString("projectname")
        sProjectPath = _Misc.GetProjectsPath(Request)
        sFilePath = sProjectPath & sProjectName & "\"

        ' A session value "<project>_locked" equal to "true" in any case shows the demo message
        ' and saves nothing.
        If UCase(Session(sProjectName & "_locked")) = "TRUE" Then
            Response.Write("<img src=""../_engine/images/warning_icon.png"">&nbsp;" & _Misc.GetDemoMessage())
            Exit Sub
        End If

        If Not IsProjectFolderName(sProjectName) OrElse _Misc.CanViewForm("manageproperties", sProjectName, Response, Session) = False Then
            Exit Sub
        End If

        cn = New SqlServerCe.SqlCeConnection("Data Source = " & sFilePath & "data\project.sdf")
        Try
        cn.Open()

        ' Saves seventeen properties, one delete-and-insert pair each, all on the same open
        ' connection.
        SavePropertyValue(cn, "default skin", lstDefaultSkin.SelectedValue)
        SavePropertyValue(cn, "startup page", txtStartPage.Text)
        SavePropertyValue(cn, "Help Format", lstHelpFormat.SelectedValue)
        SavePropertyValue(cn, "Default Search Condition", lstDefaultSearchCondition.SelectedValue)
        SavePropertyValue(cn, "Draft Mode", lstDraftMode.SelectedValue)
        SavePropertyValue(cn, "Allow Scripts", lstAllowScripts.SelectedValue)
        SavePropertyValue(cn, "Restricted", lstRestrictedProject.SelectedValue)
        SavePropertyValue(cn, "default comment status", lstDefaultCommentStatus.SelectedValue)
        SavePropertyValue(cn, "users dataset", lstUsersDataset.SelectedValue)
        SavePropertyValue(cn, "frames browser title", txtFramesBrowserTitle.Text)
        SavePropertyValue(cn, "flat browser title", txtFlatBrowserTitle.Text)
        SavePropertyValue(cn, "document extensions", txtDocumentExtensions.Text)
        SavePropertyValue(cn, "smtp server", txtSMTPServer.Text)
        SavePropertyValue(cn, "smtp username", txtSMTPUserName.Text)
        SavePropertyValue(cn, "smtp password", txtSMTPPassword.Text)
        SavePropertyValue(cn, "Smtp EnableSSL", lstSMTPEnableSSL.SelectedValue)
        SavePropertyValue(cn, "smtp port", txtSMTPPort.Text)

        ' Runs only when a real table is selected, because the blank " " item trims to "".
        If Trim(lstUsersDataset.SelectedValue) <> "" Then
            AddUsersDatasetFields(cn, lstUsersDataset.SelectedValue)
        End If

        _Vars.RecordAction(sProjectName, cn, "", "Change Properties", "Change Project Properties", Session, Request)
        ' Runs after all saves on the same connection, so it reads the values just written.
        _Vars.GetProjProperties(sFilePath, sProjectName, Session, Application, Request, cn)

        Finally
        cn.Close()
        End Try

        ' The redirect comes after the Finally block has closed the connection. If any save
        ' throws, the exception propagates and the redirect is never reached.
        Response.Redirect("../_engine/tools.aspx?projectname=" & sProjectName)
    End Sub
    ''' <summary>
    ''' Deletes any rows with exactly this property name, then inserts a single row. Saving the same
    ''' property repeatedly therefore leaves one row rather than duplicates. Both statements pass
    ''' the name and value as NVarChar parameters.
    ''' </summary>
    Sub SavePropertyValue(ByRef cn As SqlServerCe.SqlCeConnection, ByVal PropName As String, ByVal PropValue As String)
        Dim cmdCE As SqlServerCe.SqlCeCommand
        Dim sSQL As String

        sSQL = "Delete from [_Properties] where [property]=@property"
        cmdCE = New SqlServerCe.SqlCeCommand(sSQL, cn)
        cmdCE.Parameters.Add("@property", SqlDbType.NVarChar).Value = PropName
        cmdCE.ExecuteNonQuery()
        cmdCE.Dispose()

        cmdCE = cn.CreateCommand
        cmdCE.CommandText = "INSERT INTO [_Properties] ([property],[value]) SELECT @property, @value"
        cmdCE.Parameters.Add("@property", SqlDbType.NVarChar).Value = PropName
        cmdCE.Parameters.Add("@value", SqlDbType.NVarChar).Value = PropValue
        cmdCE.Prepare()
        cmdCE.ExecuteNonQuery()
        cmdCE.Dispose()
        cmdCE = Nothing

    End Sub
    ''' <summary>
    ''' Reads the table's column names from a Select * reader; FieldCount and GetName work without
    ''' reading any rows. If no column is named username in any case, it adds an nvarchar(255)
    ''' username column.
    ''' </summary>
    Sub AddUsersDatasetFields(ByRef cn As SqlServerCe.SqlCeConnection, ByVal sTableName As String)
        'ensure dataset contains a "username" field, otherwise add it
        Dim sSQL As String, i As Integer
        Dim cmdCE As SqlServerCe.SqlCeCommand
        Dim rst As SqlServerCe.SqlCeDataReader
        Dim bFoundUsername As Boolean

        ' Doubling "]" keeps the table name inside the brackets; for example, "a]b" becomes
        ' [a]]b].
        sSQL = "Select * from [" & Replace(sTableName, "]", "]]") & "]"
        cmdCE = New SqlServerCe.SqlCeCommand(sSQL, cn)
        rst = cmdCE.ExecuteReader

        For i = 0 To rst.FieldCount() - 1
            If UCase(rst.GetName(i)) = "USERNAME" Then bFoundUsername = True
        Next
        rst.Close()

        If Not bFoundUsername Then
            sSQL = "ALTER TABLE [" & Replace(sTableName, "]", "]]") & "] ADD [username] nvarchar(255)"
            cmdCE = New SqlServerCe.SqlCeCommand(sSQL, cn)
            cmdCE.ExecuteNonQuery()
            cmdCE.Dispose()
        End If


        cmdCE.Dispose()
        cmdCE = Nothing

    End Sub

    ''' <summary>
    ''' Returns to tools.aspx without saving; the path is relative to this page's folder.
    ''' </summary>
    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Dim sProjectName As String = Request.QueryString("projectname")
        Response.Redirect("tools.aspx?projectname=" & sProjectName)
    End Sub
End Class
