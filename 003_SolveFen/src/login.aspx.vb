Imports System.Data.SqlServerCe

Public Class login
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Work is done only on the first load, not on postbacks. The session flag is kept per project
    ''' under "&lt;projectname&gt;_AdminHasPassword", and any casing of "true" counts.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'populate projectname parameter
        Dim strprojectname As String = Request.QueryString("projectname")

        If Page.IsPostBack = False Then
            ' A missing flag or a missing fromvar both compare as empty. So without a fromvar, a
            ' project whose admin has no password pre-fills "Admin" and shows the hint.
            If UCase(Session(strprojectname & "_AdminHasPassword")) <> "TRUE" And Request.QueryString("fromvar") = "" Then
                txtusername.Text = "Admin"
                tdmessage.InnerHtml = "<table style=""width:100%"" cellspacing=""0"" cellpadding=""4""><tr><td style=""width:40px"" align=""center""><img src=""../_engine/images/warning_icon.png"" style=""width:33px;height:32px;""></td><td>To switch to edit mode, login as 'Admin' with no password. This message will not be displayed after a password is assigned.</td></tr></table>"

            ElseIf Request.QueryString("fromvar") <> "" Then
                ' When the page is reached with fromvar, the message table is hidden and the
                ' username is not pre-filled.
                tblmessage.Style("display") = "none"
            End If
        End If
    End Sub

    Protected Sub txtusername_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtusername.TextChanged

    End Sub

    ''' <summary>
    ''' Repeats the project-path check from page load and opens the project database. If a username
    ''' is given, it validates the credentials against that connection. Success and failure are both
    ''' logged through RecordAction, and only success redirects.
    ''' </summary>
    Protected Sub btnlogin_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnlogin.Click

        'open project
        Dim strprojectsdirectory As String = GetProjectsPath(Request)
        Dim strprojectname As String = Request.QueryString("projectname")
        Dim strprojectpath As String = strprojectsdirectory + strprojectname + "\"
        Dim strhelpformat As String = Request.QueryString("helpformat")

        ' The project name comes from the query string, so it is confined to the projects
        ' directory before the database path is used.
        If Not IsInsideFolder(strprojectsdirectory, strprojectpath) Then
            Throw New System.Web.HttpException(400, "Invalid project name.")
        End If

        'open the database 
        Dim projconn As New SqlCeConnection("Data Source = " & strprojectpath & "data\project.sdf")
        projconn.Open()
        ' The Finally closes the connection on every path, including a blank username, where
        ' nothing else happens.
        Try

        If txtusername.Text <> "" Then
            ' Permissions are loaded into the session only after ValidLogin succeeds, and before
            ' the login is recorded.
            If ValidLogin(strprojectpath, strprojectname, txtusername.Text, txtpassword.Text, Session, projconn) = True Then
                'get user permissions
                GetProjectPermissions(strprojectname, strprojectpath, Session, projconn)
                'record action
                RecordAction(strprojectname, projconn, "", "Login", "Logged in as '" & txtusername.Text & "'", Session, Request)
                'redirect to appropriate help format
                Dim strScriptCode As String = "<SCRIPT type='text/javascript'>"

                ' A "frames" help format, in any casing, redirects the window two levels up
                ' (parent.parent). Any other value redirects the direct parent.
                If UCase(strhelpformat) = "FRAMES" Then
                    strScriptCode = strScriptCode & "parent.parent.window.location.href=""../" & System.Web.HttpUtility.JavaScriptStringEncode(strprojectname) & "/default.aspx"";"
                Else
                    strScriptCode = strScriptCode & "parent.window.location.href=""../" & System.Web.HttpUtility.JavaScriptStringEncode(strprojectname) & "/default.aspx"";"
                End If

                strScriptCode = strScriptCode & "</Script>"
                ' The script runs in the browser once the response renders. The type and key pair
                ' identifies the registration.
                ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", strScriptCode)
            Else
                spanErrorMsg.InnerHtml = "&nbsp;<img src=""../_engine/images/error.png"" align=""middle""/>&nbsp;The username or password is not valid."
                ' A failed attempt is logged with the typed username, and the user stays on this
                ' page with the error message shown.
                RecordAction(strprojectname, projconn, "", "Login", "Failed to Login as '" & txtusername.Text & "'", Session, Request)
            End If
        End If

        Finally
        'close DB
        projconn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' This is the same containment check as linkpage's. It normalizes both paths, requires a
    ''' separator-terminated base prefix without regard to case, and rejects a path equal to the
    ''' base.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal strbase As String, ByVal strpath As String) As Boolean
        Dim strfullbase As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(strbase), ".", strbase))
        Dim strfullpath As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(strpath), ".", strpath))
        If Not strfullbase.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            strfullbase = strfullbase & System.IO.Path.DirectorySeparatorChar.ToString()
        End If
        Return strfullpath.StartsWith(strfullbase, StringComparison.OrdinalIgnoreCase) AndAlso strfullpath.Length > strfullbase.Length
    End Function
End Class
