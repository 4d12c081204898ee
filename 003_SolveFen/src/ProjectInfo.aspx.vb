Imports System.Data.OleDb
Imports System.Data.SqlServerCe
Imports System.Linq
Imports System.Web.Script.Serialization
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class ProjectInfo
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Page.IsPostBack = False Then
            'first time
            LoadProjectInfo()
        End If

    End Sub

    Sub LoadProjectInfo()

        Dim exePath As String
        ' Takes the physical path of this page, turns forward slashes into backslashes so
        ' LastIndexOf finds the separator, and keeps everything up to and including the last one;
        ' for example "C:\site\ProjectInfo.aspx" gives "C:\site\".
        exePath = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        Dim projectname As String
        Dim projectPath As String
        Dim projectsPath = _Misc.GetProjectsPath(Request)
        projectname = Request.QueryString("projectname")
        ' All file checks below are relative to this folder; for example a projects root of
        ' "C:\site\projects\" and projectname "Demo" give "C:\site\projects\Demo\".
        projectPath = projectsPath & projectname & "\"

        Dim connectionString As String
        Dim oCommand As SqlCeCommand
        Dim oConnection As SqlCeConnection
        Dim sql As String
        Dim oDR As SqlCeDataReader

        ' The account picker appears only for the ADMIN session account and only when the project
        ' has its own project.sdf. Otherwise the list and its label row are hidden with
        ' display:none. VB's And evaluates both sides, so the file check runs for every user.
        If UCase(Session("hosted_account")) = "ADMIN" And IO.File.Exists(projectPath & "data\project.sdf") Then
            ListAccounts()
        Else
            lstHostedAccount.Style("display") = "none"
            trAccountNameLabel.Style("display") = "none"
        End If

        ' The checkbox mirrors whether web.config is present under its active name.
        ' ChangeProjectInfo switches it by renaming the file to or from "web.config (disabled)".
        If IO.File.Exists(projectPath & "web.config") = True Then
            chkWebConfigEnabled.Checked = True
        Else
            chkWebConfigEnabled.Checked = False
        End If

        ' The lock state is nothing more than whether data\locked.txt exists.
        If IO.File.Exists(projectPath & "data\locked.txt") = True Then
            chkLocked.Checked = True
        Else
            chkLocked.Checked = False
        End If

    End Sub

    ''' <summary>
    ''' Fills lstHostedAccount with each AccountName from the _Accounts table in
    ''' config\Application.sdf, found in the page's own folder. It preselects the entry that matches
    ''' the "account" query value, ignoring case.
    ''' </summary>
    Sub ListAccounts()

        Dim objAcctCon As SqlCeConnection = Nothing
        Dim sql As String
        Dim objAcctCmd As SqlCeCommand
        Dim objAcctDR As SqlCeDataReader
        Dim accountName As String
        Dim li As ListItem
        Dim exePath As String
        exePath = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)

        Dim projectname As String
        Dim projectPath As String

        Dim projectsPath = _Misc.GetProjectsPath(Request)
        projectname = Request.QueryString("projectname")
        projectPath = projectsPath & projectname & "\"

        objAcctCon = New SqlCeConnection("Data Source = " & exePath & "config\Application.sdf")
        objAcctCon.Open()
        sql = "Select * from [_Accounts]"
        objAcctCmd = New SqlCeCommand(sql, objAcctCon)
        objAcctDR = objAcctCmd.ExecuteReader()
        Do While objAcctDR.Read()
            ' Concatenating with "" turns the database value into a string before it is used as
            ' the item text and value.
            accountName = "" & objAcctDR.Item("AccountName")
            li = New ListItem
            li.Text = accountName
            li.Value = accountName
            If UCase(Request.QueryString("account")) = UCase(accountName) Then
                li.Selected = True
            End If
            lstHostedAccount.Items.Add(li)
        Loop
        ' Releases the objects in reverse order of creation: reader, then command, then
        ' connection.
        objAcctDR.Close()
        objAcctCmd.Dispose()
        objAcctCon.Close()

    End Sub

    ''' <summary>
    ''' Applies the posted form. For the admin it rewrites the project's hosted account. It then
    ''' records the startup project in the session, renames web.config to enable or disable it, and
    ''' creates or deletes the lock file. Finally it sends the parent window to default.aspx.
    ''' </summary>
    Sub ChangeProjectInfo()

        Dim exePath As String
        exePath = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        Dim projectname As String
        Dim projectPath As String
        Dim projectsPath = _Misc.GetProjectsPath(Request)
        projectname = Request.QueryString("projectname")
        projectPath = projectsPath & projectname & "\"
        ' Returns without changing anything when _Page.IsInsideFolder rejects the combined path.
        If Not _Page.IsInsideFolder(projectsPath, projectsPath & projectname) Then Exit Sub
        Dim script As String

        If UCase(Session("hosted_account")) = "ADMIN" And IO.File.Exists(projectPath & "data\project.sdf") Then
            Dim sql As String
            Dim accountName As String
            Dim oConnection As SqlCeConnection
            Dim oCommand As SqlCeCommand

            accountName = lstHostedAccount.Value
            oConnection = New SqlCeConnection("Data Source = " & projectPath & "data\project.sdf")
            Try
            oConnection.Open()
            ' The four account-related properties are deleted first, and only 'hosted account' is
            ' inserted again, so the email, edition and paypal code rows end up removed.
            sql = "Delete from [_Properties] where [property]='hosted account'"
            oCommand = New SqlCeCommand(sql, oConnection)
            oCommand.ExecuteNonQuery()
            oCommand.Dispose()
            sql = "Delete from [_Properties] where [property]='email'"
            oCommand = New SqlCeCommand(sql, oConnection)
            oCommand.ExecuteNonQuery()
            oCommand.Dispose()
            sql = "Delete from [_Properties] where [property]='hosted edition'"
            oCommand = New SqlCeCommand(sql, oConnection)
            oCommand.ExecuteNonQuery()
            oCommand.Dispose()
            sql = "Delete from [_Properties] where [property]='paypal code'"
            oCommand = New SqlCeCommand(sql, oConnection)
            oCommand.ExecuteNonQuery()
            oCommand.Dispose()
            ' Doubles each single quote so the name stays inside the SQL literal; for example ab'c
            ' becomes ab''c.
            accountName = Replace(accountName, "'", "''")
            sql = "INSERT INTO [_Properties] ([property],[value]) SELECT 'hosted account', '" & accountName & "'"
            oCommand = New SqlCeCommand(sql, oConnection)
            oCommand.ExecuteNonQuery()
            oCommand.Dispose()
            oCommand = Nothing
            Finally
            ' Runs even if one of the deletes or the insert throws, so the connection is always
            ' closed.
            oConnection.Close()
            End Try

        End If

        ' This is set before any file is renamed or written, so it is already stored even if a
        ' later file step throws.
        Session("SelectedStartupProject") = projectname

        'webconfig
        If chkWebConfigEnabled.Checked Then
            ' Renames only when the disabled copy exists, so saving a project that is already
            ' enabled leaves the files as they are.
            If IO.File.Exists(projectPath & "web.config (disabled)") Then
                IO.File.Move(projectPath & "web.config (disabled)", projectPath & "web.config")
            End If
        Else
            If IO.File.Exists(projectPath & "web.config") Then
                IO.File.Move(projectPath & "web.config", projectPath & "web.config (disabled)")
            End If
        End If

        'project lock
        If chkLocked.Checked Then
            If System.IO.File.Exists(projectPath & "data\locked.txt") = False Then
                'create locked.txt
                Dim sw As New System.IO.StreamWriter(projectPath & "data\locked.txt")
                ' The word written does not matter; LoadProjectInfo checks only that the file
                ' exists.
                Using sw
                    sw.Write("locked")
                End Using
            End If
        Else
            If System.IO.File.Exists(projectPath & "data\locked.txt") = True Then
                'delete locked.txt if found
                System.IO.File.Delete(projectPath & "data\locked.txt")
            End If
        End If


        ' The script changes the location of the parent window, not of this page.
        script = "<SCRIPT type='text/javascript'>"
        script = script & "parent.window.location.href=""default.aspx"";"
        script = script & "</Script>"

        ' The script is registered under the type String and the key "ServerGenCode"; a second
        ' registration with the same type and key in one request is ignored.
        Page.ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", script)


    End Sub

    Private Sub btnChangeProjectInfo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnChangeProjectInfo.Click
        ChangeProjectInfo()
    End Sub

End Class
