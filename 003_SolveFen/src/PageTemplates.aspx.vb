Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Data.SqlClient
Imports Telerik.Web.UI
Imports System.Web.HttpContext
Imports System.Data.SqlServerCe

Partial Class tools_PageTemplates
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Lists a project's page templates (the `_HelpPages` rows whose type is 'template', read from
    ''' the project's own SQL Server Compact file) and lets the user delete one by passing its id in
    ''' the `deletetemplate` query string. On each load the page first checks the
    ''' managepagetemplates permission and hides the whole wrapper if it is refused. It then runs
    ''' any requested delete before building the list, so a deleted row no longer appears in the
    ''' rendered table.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim sProjectName As String = Request.QueryString("projectname")
        Dim sProjectPath As String
        ' The trailing backslash is added here, so `data\project.sdf` can be appended directly
        ' when the connection strings are built.
        sProjectPath = _Misc.GetProjectsPath(Request) & sProjectName & "\"

        If _Misc.CanViewForm("managepagetemplates", sProjectName, Response, Session) = False Then
            'hide all
            Me.tblwrapper.Style.Item("display") = "none"
            ' Leaving here skips both the delete and the listing, so a refused user can neither
            ' remove nor see templates.
            Exit Sub
        End If

        ' An absent parameter compares equal to "" in VB, so a plain page load skips the delete.
        If Request.QueryString("deletetemplate") <> "" Then
            Me.DeleteTemplate(sProjectName, sProjectPath, Request.QueryString("deletetemplate"))
        End If

        Me.DisplayTemplateList(sProjectPath, sProjectName)

    End Sub
    Sub DisplayTemplateList(ByVal sProjectPath As String, ByVal sProjectName As String)

        Dim myConnectionString As String
        Dim mycommand As String
        Dim sqlconnection1 As SqlCeConnection
        Dim sqlcommand1 As SqlCeCommand
        Dim datareader1 As SqlCeDataReader

        ' Each project has its own database file under its `data` folder.
        myConnectionString = "Data Source = " & sProjectPath & "data\project.sdf"


        sqlconnection1 = New SqlCeConnection(myConnectionString)

        sqlconnection1.Open()

        mycommand = "Select * from [_HelpPages] where [type] = 'template'"
        sqlcommand1 = New SqlCeCommand(mycommand, sqlconnection1)
        datareader1 = sqlcommand1.ExecuteReader()

        Dim sTemp As String
        Dim sID As String
        Dim sItemID As String
        ' The project name is encoded once and reused in every row's handlers and in the add
        ' button.
        Dim sJsProjectName As String = System.Web.HttpUtility.JavaScriptStringEncode(sProjectName)

        While datareader1.Read()

            sItemID = Convert.ToString(datareader1.Item("id"))

            sTemp &= "<tr style=""background-color:white;height:20px;"">"

            sTemp &= "<td style=""width:40px;border-bottom:1px solid #DDDDDD"">"

            ' The id is encoded as a JavaScript string first, then the whole handler is encoded
            ' for the HTML attribute; reversing the order would leave one layer unprotected.
            sTemp &= "<a href=""#"" onclick=""" & System.Web.HttpUtility.HtmlAttributeEncode("CopyTemplate('" & System.Web.HttpUtility.JavaScriptStringEncode(sItemID) & "','" & sJsProjectName & "');return false;") & """>"
            sTemp &= "<img src=""images/copy.gif"" border=""0"" alt=""Copy this template"" />"
            sTemp &= "</a>"

            sTemp &= "<a href=""#"" onclick=""" & System.Web.HttpUtility.HtmlAttributeEncode("DeleteTemplate('" & System.Web.HttpUtility.JavaScriptStringEncode(sItemID) & "','" & sJsProjectName & "');return false;") & """>"
            sTemp &= "<img src=""images/delete.gif"" border=""0"" alt=""Delete this template"" />"
            sTemp &= "</a>"

            sTemp &= "</td>"

            sTemp &= "<td style=""border-bottom:1px solid #DDDDDD"">"
            ' The project name is path-encoded, the id is encoded as a query value, and the
            ' finished href is attribute-encoded.
            sTemp &= "<a class=""no_underline"" href=""" & System.Web.HttpUtility.HtmlAttributeEncode("../" & System.Web.HttpUtility.UrlPathEncode(sProjectName) & "/editor.aspx?template=" & System.Web.HttpUtility.UrlEncode(sItemID)) & """ title=""Click to edit this template"">"
            sID = datareader1.Item("id")
            sTemp &= System.Web.HttpUtility.HtmlEncode(sID) & "</a>"
            sTemp &= "</td>"

            sTemp &= "</tr>"
        End While

        datareader1.Close()
        sqlcommand1.Dispose()
        sqlconnection1.Close()

        ' The rows are wrapped only after the loop; with no matching rows, the table is empty.
        sTemp = "<table id=""tbltemplates"" style=""width:100%;table-layout:fixed"" CellSpacing=""0"" CellPadding=""4"" border=""0"">" & sTemp & "</table>"

        Me.divList.InnerHtml = sTemp
        Me.btnadd.Attributes("onclick") = "AddTemplate('" & sJsProjectName & "')"

    End Sub
    Sub DeleteTemplate(ByVal sProjectName As String, ByVal sProjectPath As String, ByVal sTemplate As String)

        ' The lock flag is compared case-insensitively; when it is set, a message is written
        ' instead and the list is still rendered afterwards by `Page_Load`.
        If UCase(Session(sProjectName & "_locked")) = "TRUE" Then
            Response.Write("<img src=""../_engine/images/warning_icon.png"">&nbsp;" & _Misc.GetDemoMessage())
            Exit Sub
        End If

        Dim myConnectionString As String
        Dim mycommand As String
        Dim sqlconnection1 As SqlCeConnection
        Dim sqlcommand1 As SqlCeCommand

        myConnectionString = "Data Source = " & sProjectPath & "data\project.sdf"

        sqlconnection1 = New SqlCeConnection(myConnectionString)
        sqlconnection1.Open()

        mycommand = "Delete from [_HelpPages] where id=@id"

        sqlcommand1 = New SqlCeCommand(mycommand, sqlconnection1)
        ' The id is bound as a parameter rather than joined into the SQL text.
        sqlcommand1.Parameters.AddWithValue("@id", sTemplate)
        sqlcommand1.ExecuteNonQuery()

        sqlcommand1.Dispose()

        ' The action is logged on the still-open connection, so this call must come before the
        ' close.
        _Vars.RecordAction(sProjectName, sqlconnection1, "", "Delete Page Template", "Deleted Page Template '" & sTemplate & "'", Session, Request)

        sqlconnection1.Close()

    End Sub

End Class
