Imports System.Data.SqlServerCe

Partial Class tools_userdetail
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Access is checked on every request, postbacks included. The groups list is filled before
    ''' DisplayUser runs because DisplayUser selects the user's group by matching item text, so it
    ''' needs a populated list. Both run only on the first request, so a postback keeps the user's
    ''' edits.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim strProjectName As String = Request.QueryString("projectname")

        If CanViewForm("manageusers", strProjectName, Response, Session) = False Then
            ' Leaving Page_Load here does not stop the button click handlers, which is why
            ' btnok_Click repeats this check.
            tblwrapper.Style("display") = "none"
            Exit Sub
        End If

        If Page.IsPostBack = False Then
            PopulateGroupsList()
            DisplayUser()
        End If

    End Sub

    ''' <summary>
    ''' Adds the "security group" value of every _SecurityGroups row to the list, in reader order.
    ''' The project name is appended directly to whatever GetProjectsPath returns, then
    ''' "data\project.sdf" is added.
    ''' </summary>
    Sub PopulateGroupsList()
        Dim con As SqlCeConnection
        Dim sSQL As String
        Dim cmd As SqlCeCommand
        Dim oReader As SqlCeDataReader
        Dim strProjectPath As String
        Dim strProjectName As String
        Dim strProjectsPath As String

        strProjectName = Request.QueryString("projectname")
        strProjectsPath = _Misc.GetProjectsPath(Request)
        strProjectPath = strProjectsPath & strProjectName & "\"

        con = New SqlCeConnection("Data Source = " & strProjectPath & "data\project.sdf")
        con.Open()

        sSQL = "Select * from [_SecurityGroups]"
        cmd = New SqlCeCommand(sSQL, con)
        oReader = cmd.ExecuteReader
        Do While oReader.Read
            Me.lstSecurityGroup.Items.Add(oReader.Item("security group"))
        Loop
        oReader.Close()
        cmd.Dispose()
        con.Close()
    End Sub

    ''' <summary>
    ''' Fills the form from the _Users row named by the "username" query value. A blank value means
    ''' a new user: the username box is enabled and every field stays empty.
    ''' </summary>
    Sub DisplayUser()
        Dim con As SqlCeConnection
        Dim sSQL As String
        Dim cmd As SqlCeCommand
        Dim oReader As SqlCeDataReader
        Dim strProjectPath As String
        Dim strProjectName As String
        Dim strProjectsPath As String
        Dim i As Integer
        Dim strUsername As String

        strUsername = Request.QueryString("username")
        strProjectName = Request.QueryString("projectname")
        strProjectsPath = _Misc.GetProjectsPath(Request)
        strProjectPath = strProjectsPath & strProjectName & "\"
        If strUsername = "" Then
            txtUserName.Enabled = True
            Exit Sub
        End If
        con = New SqlCeConnection("Data Source = " & strProjectPath & "data\project.sdf")
        con.Open()

        sSQL = "Select * from [_Users] where username=@username"
        cmd = New SqlCeCommand(sSQL, con)
        cmd.Parameters.AddWithValue("@username", strUsername)
        oReader = cmd.ExecuteReader
        If oReader.Read = True Then
            ' For a copy, the name gets a "Copy of " prefix, which gives the new record a
            ' different name. Otherwise SaveUser would find the original and reject it as already
            ' existing.
            If UCase(Request.QueryString("action")) = "COPY" Then
                txtUserName.Enabled = True
                txtUserName.Text = "Copy of " & oReader.Item("username")
            Else
                ' Concatenating with an empty string turns a null column into "" before it is
                ' assigned.
                txtUserName.Text = "" & oReader.Item("username")
            End If
            txtFullName.Text = "" & oReader.Item("full name")
            ' The author flag is stored as text. SaveUser writes CStr(Boolean), so "True" and
            ' "False" are compared here case-insensitively.
            chkAuthor.Checked = UCase("" & oReader.Item("author")) = "TRUE"

            ' The group match ignores case. If more than one item matches, the last one wins. If
            ' none match, the list keeps its default selection.
            For i = 0 To lstSecurityGroup.Items.Count - 1
                If UCase(lstSecurityGroup.Items(i).Text) = UCase(oReader.Item("Security Group")) Then
                    Me.lstSecurityGroup.SelectedIndex = i
                End If
            Next
        Else
            ' The error is written straight into the response, and the form stays blank.
            Response.Write("ERROR: username record not found '" & Server.HtmlEncode(strUsername) & "'")
        End If
        oReader.Close()
        cmd.Dispose()
        con.Close()
    End Sub

    Sub SaveUser()
        Dim strProjectName As String
        Dim strProjectPath As String
        Dim strProjectsPath As String
        Dim con As SqlCeConnection
        Dim sSQL As String
        Dim cmd As SqlCeCommand
        Dim strMessage As String
        Dim strPassword As String
        Dim oReader As SqlCeDataReader
        Dim InternalAuthorCount As Integer
        Dim InternalReaderCount As Integer

        ' Saving is skipped silently when the session holds no entries at all.
        If Session.Contents.Count = 0 Then
            Exit Sub
        End If

        strProjectName = Request.QueryString("projectname")
        strProjectsPath = _Misc.GetProjectsPath(Request)
        strProjectPath = strProjectsPath & strProjectName & "\"

        If UCase(Session(strProjectName & "_locked")) = "TRUE" Then
            Response.Write("<img src=""../_engine/images/warning_icon.png"">&nbsp;" & GetDemoMessage())
            Exit Sub
        End If
        ' Each check runs only while no earlier one has failed, so the first failing message is
        ' the one shown.
        strMessage = _Misc.ValidateName(Me.txtUserName.Text, "username")
        If strMessage = "" Then strMessage = _Misc.ValidateName(Me.txtFullName.Text, "full name")
        If strMessage = "" Then strMessage = _Misc.ValidateName(Me.txtpassword.Text, "password")

        If strMessage <> "" Then
            spanMessage.InnerHtml = "<img src=""images/warning_icon.png"">&nbsp;" & strMessage
            Exit Sub
        End If

        con = New SqlCeConnection("Data Source = " & strProjectPath & "data\project.sdf")
        con.Open()

        ' A blank password keeps the stored one. It is read for the query-string username, which
        ' is the original record, so a copy inherits its source's password. When there is no query
        ' username, the password saved is empty.
        If Me.txtpassword.Text = "" Then
            strPassword = ""
            If Request.QueryString("username") <> "" Then
                sSQL = "Select [password] from [_Users] where username=@username"
                cmd = New SqlCeCommand(sSQL, con)
                cmd.Parameters.AddWithValue("@username", Request.QueryString("username"))
                strPassword = "" & cmd.ExecuteScalar()
                cmd.Dispose()
            End If
        Else
            ' A new password is stored as "#" followed by the Base64 of the typed text.
            strPassword = "#" & _Misc.base64Encode(Me.txtpassword.Text)
        End If


        '------[ START NAMED USER COUNTS ]------
            'count the authors and readers already stored
            sSQL = "SELECT COUNT(username) as RecordCount FROM [_Users] " & _
                        "WHERE [author] = 'true'"
            ' The counts include every stored row, including the record being edited. Each reader
            ' is left for the connection close to release.
            cmd = New SqlCeCommand(sSQL, con)
            oReader = cmd.ExecuteReader
            oReader.Read()
            InternalAuthorCount = CInt(oReader("RecordCount"))

            sSQL = "SELECT COUNT(username) as RecordCount FROM [_Users] " & _
                        "WHERE [author] = 'false'"
            cmd = New SqlCeCommand(sSQL, con)
            oReader = cmd.ExecuteReader
            oReader.Read()
            InternalReaderCount = CInt(oReader("RecordCount"))

        ' Saving is refused only when the stored count is already above the session limit. For
        ' example, with MaxAuthors 5, a count of 5 passes and a count of 6 is refused.
        If Me.chkAuthor.Checked = True Then
            'authors
            'do we already have the licensed number?
            If (InternalAuthorCount > CInt(Session("MaxAuthors"))) Then
                spanMessage.InnerHtml = "<img src=""images/error.png"" align=""middle""/>&nbsp;" & _
                    "Cannot Save. Max Authors Exceeded. Your Author license allows you to add up to " & CInt(Session("MaxAuthors")) & " authors."
                con.Close()
                Exit Sub
            End If
        Else
            'readers
            If (InternalReaderCount > CInt(Session("MaxNamedUsers"))) Then
                spanMessage.InnerHtml = "<img src=""images/error.png"" align=""middle""/>&nbsp;" & _
                    "Cannot Save. Max Named Users Exceeded. Your Named Users license allows you to add up to " & CInt(Session("MaxNamedUsers")) & " named users."
                con.Close()
                Exit Sub
            End If
        End If
        '------[ END NAMED USER COUNTS ]------

        sSQL = "Select * from [_users] where [username]=@username"
        cmd = New SqlCeCommand(sSQL, con)
        cmd.Parameters.AddWithValue("@username", Me.txtUserName.Text)

        ' The lookup uses the typed name, so a name with no existing row is inserted whatever the
        ' action is. This also applies to an edit whose name was changed.
        oReader = cmd.ExecuteReader
        If oReader.Read = False Then
            sSQL = "INSERT INTO [_users] ([username],[full name],[password],[security group],[author]) " & _
                "VALUES (@username, @fullname, @password, @securitygroup, @author)"

            cmd = New SqlCeCommand(sSQL, con)
            cmd.Parameters.AddWithValue("@username", Me.txtUserName.Text)
            cmd.Parameters.AddWithValue("@fullname", Me.txtFullName.Text)
            cmd.Parameters.AddWithValue("@password", strPassword)
            ' The group comes from the list selection, and the author flag is saved as "True" or
            ' "False" to match what DisplayUser reads back.
            cmd.Parameters.AddWithValue("@securitygroup", Me.lstSecurityGroup.SelectedValue)
            cmd.Parameters.AddWithValue("@author", CStr(Me.chkAuthor.Checked))
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            ' The action is logged on the same open connection before it is closed.
            RecordAction(strProjectName, con, "", "Add User", "Added User '" & Me.txtUserName.Text & "'", Session, Request)
        Else
            ' An existing name is an error only when adding or copying. Any other action, or none,
            ' updates that row.
            If UCase(Request.QueryString("action")) = "ADD" Or UCase(Request.QueryString("action")) = "COPY" Then
                spanMessage.InnerHtml = "<img src=""images/warning_icon.png"">&nbsp;The name '" & Server.HtmlEncode(Me.txtUserName.Text) & "' already exists."
                oReader.Close()
                con.Close()
                Exit Sub
            End If

            ' Every column except username is overwritten. The password keeps its old value
            ' because strPassword was loaded from the stored row when the field was blank.
            sSQL = "UPDATE [_users] SET "
            sSQL = sSQL & "[full name] = @fullname, "
            sSQL = sSQL & "[password] = @password, "
            sSQL = sSQL & "[security group] = @securitygroup, "
            sSQL = sSQL & "[author] = @author"
            sSQL = sSQL & " WHERE [username]=@username"

            cmd = New SqlCeCommand(sSQL, con)
            cmd.Parameters.AddWithValue("@fullname", Me.txtFullName.Text)
            cmd.Parameters.AddWithValue("@password", strPassword)
            cmd.Parameters.AddWithValue("@securitygroup", Me.lstSecurityGroup.SelectedValue)
            cmd.Parameters.AddWithValue("@author", CStr(Me.chkAuthor.Checked))
            cmd.Parameters.AddWithValue("@username", Me.txtUserName.Text)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

            RecordAction(strProjectName, con, "", "Edit User", "Edited User '" & Me.txtUserName.Text & "'", Session, Request)
        End If

        ' The reader from the existence lookup stays open until after the write, and is closed
        ' just before the connection.
        oReader.Close()
        con.Close()

        ' Only a successful insert or update reaches this redirect back to the users list. Every
        ' failure path leaves its message on this page.
        Response.Redirect("../_engine/tools_users.aspx?projectname=" & strProjectName)
    End Sub

    ''' <summary>
    ''' This check is repeated because Page_Load's check cannot stop this handler from running on a
    ''' postback.
    ''' </summary>
    Protected Sub btnok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnok.Click
        If CanViewForm("manageusers", Request.QueryString("projectname"), Response, Session) = False Then Exit Sub
        SaveUser()
    End Sub

    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Dim strProjectName As String

        strProjectName = Request.QueryString("projectname")
        ' Cancelling discards the form and returns to the users list for the same project.
        Response.Redirect("tools_users.aspx?projectname=" & strProjectName)
    End Sub
End Class
