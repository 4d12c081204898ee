' Shows a project's users as server-built HTML and can delete one user first. Page_Load checks
' access and the project name, keeps a per-session delete token, calls DeleteUser only when the
' query string carries that token, then calls DisplayUsers. DisplayUsers reads the project
' database twice: once to count users, then again to render either a table or, past 300 users, a
' plain list. Every delete link it writes embeds the session token, so the next request passes the
' check in Page_Load.
Imports System.Data.SqlServerCe
''' <summary>
''' Lists the users of the project named in the query string and, when a deleterecord value is also
''' given with the list's token, deletes that user before the list is built.
''' </summary>
Public Class tools_users
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sProjectName As String
        sProjectName = Request.QueryString("projectname")
        
        Dim sProjectPath As String = _Misc.GetProjectsPath(Request)
        sProjectPath = sProjectPath & sProjectName & "\"

        ' The form stays hidden, and nothing is read or deleted, when the user may not view the
        ' manage-users form or the project name fails IsProjectFolderName.
        If _Misc.CanViewForm("manageusers", sProjectName, Response, Session) = False OrElse Not IsProjectFolderName(sProjectName) Then
            tblwrapper.Style("display") = "none"
        Else

            ' The deletion runs before the list is read, so the list shown no longer contains the
            ' deleted user. Only the list's own delete link carries the session's token.
            If Session("deletetoken") = "" Then Session("deletetoken") = Guid.NewGuid().ToString()
            ' Both conditions are evaluated. A deletion needs a non-empty deleterecord and a token
            ' equal to this session's token, which DisplayUsers writes into each delete link.
            If Request.QueryString("deleterecord") <> "" And Request.QueryString("token") = Session("deletetoken") Then
                DeleteUser(sProjectName, sProjectPath, Request.QueryString("deleterecord"))
            End If
            DisplayUsers(sProjectName, sProjectPath)
        End If
    End Sub

    Public Sub DisplayUsers(ByVal sProjectName As String, ByVal sProjectPath As String)


        ' Only these four fixed column names can reach the ORDER BY clause, and the sort value is
        ' compared case-insensitively. For example, sort=FullName gives [full name], while
        ' sort=xyz falls back to [username].
        Dim sSortField As String = "username"
        If UCase(Request.QueryString("sort")) = "FULLNAME" Then
            sSortField = "full name"
        ElseIf UCase(Request.QueryString("sort")) = "SECURITYGROUP" Then
            sSortField = "security group"
        ElseIf UCase(Request.QueryString("sort")) = "AUTHOR" Then
            sSortField = "author"
        End If


        Dim complexList As Boolean = False
        Dim cpt As Integer = 0
        Dim str As String = ""
        Dim cnCE As New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        cnCE.Open()

        Dim DataReader As SqlCeDataReader
        Dim sQuery As String = "Select * from [_users] order by [" & sSortField & "]"

        Dim queryCommand As SqlCeCommand = New SqlCeCommand(sQuery, cnCE)
        DataReader = queryCommand.ExecuteReader()
        ' This first pass only counts rows and stops at the 301st. Exactly 300 users still get the
        ' table layout, while 301 or more switch to the simple list with a notice.
        While DataReader.Read()
            cpt = cpt + 1
            If cpt > 300 Then
                complexList = True
                str = str & "There are more than 300 usernames. SolveFen has displayed the 'simple' username list format to reduce load time.<br/><br/>"
                Exit While
            End If
        End While
        DataReader.Close()
        queryCommand.Dispose()


        Dim sUsername As String
        Dim sFullName, sSecurityGroup As String
        Dim bAuthor As Boolean
        Dim sUserJs, sUserUrl, sUserHtml As String
        Dim sProjectJs As String = JsArg(sProjectName)
        Dim sProjectUrl As String = Server.HtmlEncode(Server.UrlEncode(sProjectName))
        ' The same query runs again on the still-open connection, because the first reader was
        ' used up by counting.
        queryCommand = New SqlCeCommand(sQuery, cnCE)
        DataReader = queryCommand.ExecuteReader()
        While DataReader.Read()
            sUsername = "" & DataReader("username")
            sFullName = "" & DataReader("full name")
            sSecurityGroup = "" & DataReader("security group")

            ' Concatenating with an empty string turns a database null into an empty string. A
            ' null author therefore counts as not an author instead of failing the Boolean
            ' conversion.
            If "" & DataReader("author") = "" Then
                bAuthor = False
            Else
                bAuthor = DataReader("author")
            End If

            sUserJs = JsArg(sUsername)
            ' The name is URL-encoded for the query string, then HTML-encoded because the link
            ' sits in an attribute. The display text needs only HTML encoding.
            sUserUrl = Server.HtmlEncode(Server.UrlEncode(sUsername))
            sUserHtml = Server.HtmlEncode(sUsername)

            If complexList = True Then
                str = str & "<a href=""#"" onclick=""DeleteRecord('" & sUserJs & "','" & sProjectJs & "','" & Session("deletetoken") & "');return false;""><span style=""color:red;font-weidht:bold"">X</span></a>&nbsp;&nbsp;"
                str = str & "<a class=""no_underline"" href=""tools_userdetail.aspx?username=" & sUserUrl & "&amp;projectname=" & sProjectUrl & """>" & sUserHtml & "&nbsp;&nbsp;&nbsp;(" & Server.HtmlEncode(sFullName) & ", " & Server.HtmlEncode(sSecurityGroup) & ")</a>"
                If bAuthor = True Then
                    str = str & ", Author"
                End If
                str = str & "<br/>"
            Else
                str = str & "<tr style=""background-color:white;height:25px;"">"

                '' -------- COPY button
                str = str & "<td style=""width:20px;border-bottom:1px solid #DDDDDD"">"
                str = str & "<a href=""#"" onclick=""CopyRecord('" & sUserJs & "','" & sProjectJs & "');return false;"">"
                str = str & "<img src=""images/copy.gif"" border=""0"" style=""width:16px;height:16px"" alt=""Copy this User"" title=""Copy this User"" hspace=""4""/>"
                str = str & "</a>"
                str = str & "</td>"

                '' -------- DELETE button
                str = str & "<td style=""width:24px;border-bottom:1px solid #DDDDDD"">"
                str = str & "<a href=""#"" onclick=""DeleteRecord('" & sUserJs & "','" & sProjectJs & "','" & Session("deletetoken") & "');return false;"">"
                str = str & "<img src=""images/delete.gif"" border=""0"" style=""width:16px;height:16px"" alt=""Delete this User"" title=""Delete this User"" />"
                str = str & "</a>"
                str = str & "</td>"

                str = str & "<td style=""width:175px;border-bottom:1px solid #DDDDDD"">"
                str = str & "<a class=""no_underline"" href=""tools_userdetail.aspx?username=" & sUserUrl & "&amp;projectname=" & sProjectUrl & """ title=""Click to edit this user"">" & sUserHtml & "</a>"
                str = str & "</td>"

                str = str & "<td style=""width:175px;border-bottom:1px solid #DDDDDD"">"
                str = str & Server.HtmlEncode(sFullName)
                str = str & "</td>"

                str = str & "<td style=""width:100px;border-bottom:1px solid #DDDDDD"">"
                str = str & bAuthor
                str = str & "</td>"

                str = str & "<td style=""border-bottom:1px solid #DDDDDD"">"
                str = str & Server.HtmlEncode(sSecurityGroup)
                str = str & "</td>"

                str = str & "</tr>"
            End If
        End While
        DataReader.Close()
        queryCommand.Dispose()
        cnCE.Close()

        If complexList = True Then
            str = "<div style='width:100%;background-color:white'>" & str & "</div>"
        Else
            str = "<table id=""tblvariables"" style=""width:100%;table-layout:fixed"" CellSpacing=""0"" CellPadding=""0"">" & str & "</table>"
        End If
        divList.InnerHtml = str


        btnadd.Attributes("onclick") = "AddRecord('" & System.Web.HttpUtility.JavaScriptStringEncode(sProjectName) & "')"

    End Sub

    Public Sub DeleteUser(ByVal sProjectName As String, ByVal sProjectPath As String, ByVal sUserName As String)

        ' A project whose session lock flag equals TRUE, in any case, gets a warning written to
        ' the response. Nothing is deleted or recorded.
        If UCase(Session(sProjectName & "_locked")) = "TRUE" Then
            Response.Write("<img src=""../_engine/images/warning_icon.png"">&nbsp;" & _Misc.GetDemoMessage())
            Exit Sub
        End If

        Dim cnCE As New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        cnCE.Open()

        Dim sQuery As String
        sQuery = "Delete from [_users] where [username] = @username"

        Dim queryCommand As SqlCeCommand = New SqlCeCommand(sQuery, cnCE)
        ' A null user name is sent as an empty string. The name is passed as a parameter, not as
        ' SQL text.
        queryCommand.Parameters.AddWithValue("@username", If(sUserName, ""))
        queryCommand.ExecuteNonQuery()
        queryCommand.Dispose()

        ' if the project uses a security table then delete from it as well (the properties page saves " " for none)
        Dim sSecurityTable As String = Session(sProjectName & "_prop_usersdataset")
        If Trim(sSecurityTable) <> "" Then
            sQuery = "Delete from [" & sSecurityTable & "] where [username] = @username"
            queryCommand = New SqlCeCommand(sQuery, cnCE)
            queryCommand.Parameters.AddWithValue("@username", If(sUserName, ""))
            queryCommand.ExecuteNonQuery()
            queryCommand.Dispose()
        End If

        ' The action is recorded over the same connection, so this must run before the close
        ' below. It runs even when no row matched.
        _Vars.RecordAction(sProjectName, cnCE, "", "Delete User", "Deleted User '" & sUserName & "'", Session, Request)

        cnCE.Close()

    End Sub

    Private Shared Function JsArg(ByVal s As String) As String
        ' Encoding for JavaScript first and for the HTML attribute second matches the order in
        ' which the browser undoes them. It decodes the attribute, then parses the JavaScript
        ' string, so a quote or ampersand in a name reaches the click handler intact.
        Return System.Web.HttpUtility.HtmlAttributeEncode(System.Web.HttpUtility.JavaScriptStringEncode(s))
    End Function

    Private Shared Function IsProjectFolderName(ByVal sName As String) As Boolean
        ' A null or empty name passes. Otherwise the name fails if it contains any character not
        ' allowed in a file name (path separators included) or is exactly "." or "..", so it
        ' cannot name a parent or nested folder.
        If String.IsNullOrEmpty(sName) Then Return True
        Return sName.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) < 0 AndAlso sName <> "." AndAlso sName <> ".."
    End Function

End Class
