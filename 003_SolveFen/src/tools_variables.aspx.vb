' Lists a project's variables with their values and lets higher editions delete one. Page_Load
' checks access and the project name, runs any requested deletion, and hides the add button for
' lite and standard editions. It then calls DisplayVariableList, so the list already reflects the
' deletion. DisplayVariableList renders names and values from _Vars.GetVariableValues into a
' table. DeleteVariable removes one row and records the action. Each of these two methods closes
' its connection in a Finally block.
Imports System.Data.SqlServerCe

Public Class tools_variables
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sProjectName As String
        sProjectName = Request.QueryString("projectname")

        Dim sProjectPath As String = _Misc.GetProjectsPath(Request)
        sProjectPath = sProjectPath & sProjectName & "\"
        Dim sTemplateName As String = Session(sProjectName & "_prop_TemplateName")

        Dim sEdition As String
        sEdition = Session("appedition")

        If _Misc.CanViewForm("managevariables", sProjectName, Response, Session) = False OrElse Not IsProjectFolderName(sProjectName) Then
            tblwrapper.Style("display") = "none"
        Else

            ' The deletion runs before the list is built, so the rendered list no longer contains
            ' the deleted variable.
            If Request.QueryString("deletevariable") <> "" Then
                DeleteVariable(sProjectName, sProjectPath, Request.QueryString("deletevariable"))
            End If

            If UCase(sEdition) = "LITE EDITION" Or UCase(sEdition) = "STANDARD EDITION" Then
                btnadd.Style("display") = "none"
                spanMessage.InnerHtml = "<img src=""../_engine/images/warning_icon.png"" width=""16"" height=""16""/>&nbsp;The professional or enterprise edition is required to add and delete variables."
            End If

            DisplayVariableList(sProjectPath, sProjectName)
        End If

    End Sub

    Public Sub DisplayVariableList(ByVal sProjectPath As String, ByVal sProjectName As String)

        Dim str As String
        Dim cnCE As New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        Try
        cnCE.Open()

        Dim i As Integer
        Dim sName, sValue As String
        Dim s(2, 1) As String

        s = CType(_Vars.GetVariableValues("", sProjectPath, "-default-", Session, Application, False, True, "dynamic", False, cnCE, Request, ""), String(,))

        ' The values arrive as a two-dimensional array, with row 1 holding names and row 2 holding
        ' values. Columns are read from index 1 upward, so column 0 is never shown.
        For i = 1 To UBound(s, 2)
            sName = s(1, i)

            ' Empty names, and names starting with TRANSLATION: in any letter case, are left out
            ' of the list.
            If sName <> "" And UCase(Left(sName, 12)) <> "TRANSLATION:" Then
                sValue = s(2, i)
                sValue = Server.HtmlEncode(sValue)
                ' Length is measured after HTML encoding. An encoded value of 130 characters shows
                ' its first 100 encoded characters followed by an ellipsis.
                If Len(sValue) > 100 Then
                    sValue = Left(sValue, 100) & "..."
                End If

                str = str & "<tr style=""background-color:white;height:20px;"">"

                ' This is the same edition test as in Page_Load: lite and standard editions get no
                ' delete column.
                If UCase(Session("appedition")) <> "LITE EDITION" And UCase(Session("appedition")) <> "STANDARD EDITION" Then
                    str = str & "<td style=""width:30px;border-bottom:1px solid #DDDDDD"">"
                    str = str & "<a href=""#"" onclick=""Delete('" & JsArg(sName) & "','" & JsArg(sProjectName) & "');return false;"">"
                    str = str & "<img src=""images/delete.gif"" border=""0"" alt=""Delete this variable"" />"
                    str = str & "</a>"
                    str = str & "</td>"
                End If

                str = str & "<td style=""width:200px;border-bottom:1px solid #DDDDDD"">"
                ' The project name is path-encoded as a URL folder segment and the variable name
                ' is query-encoded. Both are then HTML-encoded for the attribute.
                str = str & "<a class=""no_underline"" href=""../" & Server.HtmlEncode(System.Web.HttpUtility.UrlPathEncode(sProjectName)) & "/editor.aspx?variable=" & Server.HtmlEncode(Server.UrlEncode(sName)) & """ title=""Click to edit this variable"">" & Server.HtmlEncode(sName) & "</a>"
                str = str & "</td>"
                str = str & "<td style=""border-bottom:1px solid #DDDDDD"">"
                str = str & sValue

                str = str & "</td>"
                str = str & "</tr>"
            End If
        Next
        str = "<table id=""tblvariables"" style=""width:100%;table-layout:fixed"" CellSpacing=""0"" CellPadding=""4"">" & str & "</table>"
        divList.InnerHtml = str


        btnadd.Attributes("onclick") = "AddVariable('" & System.Web.HttpUtility.JavaScriptStringEncode(sProjectName) & "')"

        Finally
            ' This runs even when fetching or rendering throws, so the connection never stays
            ' open.
            cnCE.Close()
            cnCE.Dispose()
        End Try

    End Sub

    Public Sub DeleteVariable(ByVal sProjectName As String, ByVal sProjectPath As String, ByVal sVariable As String)

        ' A project whose session lock flag equals TRUE, in any case, only gets a warning written
        ' to the response. Nothing is deleted or recorded.
        If UCase(Session(sProjectName & "_locked")) = "TRUE" Then
            Response.Write("<img src=""../_engine/images/warning_icon.png"">&nbsp;" & _Misc.GetDemoMessage())
            Exit Sub
        End If

        Dim cnCE As New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        Try
        cnCE.Open()

        Dim sQuery As String
        sQuery = "Delete from [_variables] where [variable name]=@variablename"

        Dim queryCommand As SqlCeCommand = New SqlCeCommand(sQuery, cnCE)
        Try
            queryCommand.Parameters.AddWithValue("@variablename", If(sVariable, ""))
            queryCommand.ExecuteNonQuery()
        Finally
            queryCommand.Dispose()
        End Try

        ' The action is recorded on the still-open connection, after the command is disposed but
        ' before the Finally closes the connection.
        _Vars.RecordAction(sProjectName, cnCE, "", "Delete Variable", "Deleted Variable '" & sVariable & "'", Session, Request)

        Finally
            cnCE.Close()
            cnCE.Dispose()
        End Try

    End Sub

    Private Shared Function JsArg(ByVal s As String) As String
        Return System.Web.HttpUtility.HtmlAttributeEncode(System.Web.HttpUtility.JavaScriptStringEncode(s))
    End Function

    Private Shared Function IsProjectFolderName(ByVal sName As String) As Boolean
        If String.IsNullOrEmpty(sName) Then Return True
        Return sName.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) < 0 AndAlso sName <> "." AndAlso sName <> ".."
    End Function

End Class
