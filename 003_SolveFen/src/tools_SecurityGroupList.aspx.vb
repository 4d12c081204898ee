Imports System.Data.SqlServerCe
Imports System.Web

''' <summary>
''' Lists a project's security groups from its SQL Server Compact database as an HTML table with
''' copy, delete and edit links, and deletes a group on request. Page_Load builds the project folder
''' from the projects path and the projectname query value, then checks the managesecuritygroups
''' permission; if that is denied, it hides the wrapper table and stops. A delete runs only when
''' deleterecord is non-empty and the token query value matches the per-session token. The delete
''' runs before DisplayGroups, so the rebuilt list no longer shows the removed group.
''' </summary>
Public Class tools_SecurityGroupList
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents tblwrapper As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents spanheading As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnadd As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents divList As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sProjectName As String = Request.QueryString("projectname")
        Dim sProjectPath As String
        Dim sPath As String = GetProjectsPath(Request)
        ' No separator is added between sPath and the project name, and the trailing backslash
        ' lets both methods append data\project.sdf directly.
        sProjectPath = sPath & sProjectName & "\"

        '------------------------------------------------------------------
        ' Do we have permission to view this form?
        '------------------------------------------------------------------
        If (CanViewForm("managesecuritygroups", sProjectName, Response, Session) = False) Then
            tblwrapper.Style("display") = "none"
            Exit Sub
        End If

        '------------------------------------------------------------------
        ' Do we have a group to delete? Only the list's own delete link carries the session's token
        '------------------------------------------------------------------
        If Session("deletetoken") = "" Then Session("deletetoken") = Guid.NewGuid().ToString()
        If Request.QueryString("deleterecord") <> "" And Request.QueryString("token") = Session("deletetoken") Then
            DeleteGroup(sProjectName, sProjectPath, Request.QueryString("deleterecord"))
        End If

        DisplayGroups(sProjectName, sProjectPath)
    End Sub

    Public Sub DisplayGroups(ByVal sProjectName As String, ByVal sProjectPath As String)

        Dim oConn As New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        Dim oCmd As SqlCeCommand = Nothing
        Dim oResults As SqlCeDataReader = Nothing
        Try
        oConn.Open()

        Dim sSQL As String
        sSQL = "Select * from [_SecurityGroups] order by [Security Group]"

        oCmd = New SqlCeCommand(sSQL, oConn)
        oResults = oCmd.ExecuteReader()

        Dim sList As String
        ' Each value gets the encoding for where it lands: JavaScript-string encoding inside the
        ' onclick quotes, URL encoding in the detail link's query string, and HTML encoding for
        ' visible text.
        Dim sProjectNameJs As String = HttpUtility.JavaScriptStringEncode(sProjectName)
        Dim sProjectNameUrl As String = HttpUtility.UrlEncode(sProjectName)
        While oResults.Read()

            Dim sKey As String = "" & oResults("Security Group")
            Dim sKeyJs As String = HttpUtility.JavaScriptStringEncode(sKey)
            Dim sKeyUrl As String = HttpUtility.UrlEncode(sKey)
            Dim sKeyHtml As String = HttpUtility.HtmlEncode(sKey)

            sList = sList & "<tr style=""background-color:white;height:20px;"">"
            sList = sList & "<td style=""width:40px;border-bottom:1px solid #DDDDDD"">"
            sList = sList & "<a href=""#"" onclick=""CopyRecord('" & sKeyJs & "','" & sProjectNameJs & "');return false;"">"
            sList = sList & "<img src=""images/copy.gif"" border=""0"" alt=""Copy this Security Group"" />"
            sList = sList & "</a>"
            ' The session token is passed to DeleteRecord so that the delete request it triggers
            ' can pass the token check in Page_Load.
            sList = sList & "<a href=""#"" onclick=""DeleteRecord('" & sKeyJs & "','" & sProjectNameJs & "','" & Session("deletetoken") & "');return false;"">"
            sList = sList & "<img src=""images/delete.gif"" border=""0"" alt=""Delete this Security Group"" />"
            sList = sList & "</a>"
            sList = sList & "</td>"
            sList = sList & "<td style=""border-bottom:1px solid #DDDDDD"">"
            sList = sList & "<a class=""no_underline"" href=""tools_SecurityGroupDetail.aspx?securitygroup=" & sKeyUrl & "&amp;projectname=" & sProjectNameUrl & """ title=""Click to edit this security group"">" & sKeyHtml & "</a>"
            sList = sList & "</td>"
            sList = sList & "</tr>"
        End While

        ' Rows are collected first and wrapped afterwards, so a project with no groups yields an
        ' empty table.
        sList = "<table id=""tblvariables"" style=""width:100%;table-layout:fixed"" CellSpacing=""0"" CellPadding=""4"">" & sList & "</table>"
        divList.InnerHtml = sList

        oResults.Close()
        oCmd.Dispose()
        oConn.Close()

        btnadd.Attributes("onclick") = "AddRecord('" & sProjectNameJs & "')"
        Finally
            ' Runs on both success and failure, so the reader, command and connection are released
            ' even if the query or rendering throws.
            If oResults IsNot Nothing Then oResults.Close()
            If oCmd IsNot Nothing Then oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Sub

    Public Sub DeleteGroup(ByVal sProjectName As String, ByVal sProjectPath As String, ByVal sSecurityGroup As String)

        ' When the session marks this project as locked, a warning is written to the response and
        ' nothing is deleted. UCase makes the comparison case-insensitive.
        If UCase(Session(sProjectName & "_locked")) = "TRUE" Then
            Response.Write("<img src=""../_engine/images/warning_icon.png"">&nbsp;" & GetDemoMessage())
            Exit Sub
        End If

        Dim oConn As New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        Try
        oConn.Open()

        Dim sSQL As String
        sSQL = "Delete from [_SecurityGroups] where [security group] = @securitygroup"
        Dim oCmd As New SqlCeCommand(sSQL, oConn)
        ' The group name is bound as a parameter rather than placed in the SQL text.
        oCmd.Parameters.AddWithValue("@securitygroup", sSecurityGroup)
        oCmd.ExecuteNonQuery()
        oCmd.Dispose()

        ' The log entry reuses the open connection after the delete and is written whether or not
        ' any row matched, since the affected count is ignored.
        RecordAction(sProjectName, oConn, "", "Delete Security Group", "Deleted Security Group '" & sSecurityGroup & "'", Session, Request)
        oConn.Close()
        Finally
            oConn.Dispose()
        End Try

    End Sub

End Class
