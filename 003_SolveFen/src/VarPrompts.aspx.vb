Imports System
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls

Imports Microsoft.VisualBasic
Imports System.Data.SqlServerCe

''' <summary>
''' Shows one text box for each project variable whose stored value starts with "prompt:", and on OK
''' writes the submitted values back to those variables. Page_Load takes the project name from the
''' query string, and GetVariablePrompts reads that project's data\project.sdf SQL CE file to build
''' a table of prompt labels and inputs named var_&lt;variable name&gt; inside tdVarPrompts.
''' btnOK_Click finds every posted field with the var_ prefix, strips the prefix to get the variable
''' name and runs a parameterised UPDATE for each. It then registers a script that shows the
''' parent's tbltransparency element and sends the parent window to the project's default.aspx.
''' </summary>
Public Class VarPrompts
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sProjectName As String

        sProjectName = Request.QueryString("projectname")
        GetVariablePrompts(sProjectName)
    End Sub

    Sub GetVariablePrompts(ByVal sProjectName As String)
        Dim SqlString As String
        Dim sProjectsPath As String
        Dim sProjectsCap As String
        Dim sSQLCEConnectionCaption As String
        Dim conProjectCE As SqlCeConnection
        Dim cmd As SqlCeCommand
        Dim dr As SqlCeDataReader
        Dim sHTMLtoDisplay As String
        Dim tbl_Variables As String
        Dim sVarName As String
        Dim sVarValue As String
        Dim sVarPrompt As String

        Dim sTextPromptDefault As String

        sHTMLtoDisplay = Nothing
        tbl_Variables = "_variables"
        sProjectsCap = ""
        sProjectsPath = _Misc.GetProjectsPath(Request)
        ' Builds the folder as root plus name plus a backslash, so the database opened below is
        ' <root><name>\data\project.sdf.
        sProjectsCap = sProjectsPath & sProjectName & "\"

        'PROJECTS CONNECTION
        sSQLCEConnectionCaption = "Data Source = " & sProjectsCap & "data\project.sdf"
        conProjectCE = New SQLCEConnection(sSQLCEConnectionCaption)
        conProjectCE.Open()

        ' The % wildcard matches any text after "prompt:", so only variables whose value begins
        ' with that marker become inputs.
        SqlString = "Select * from [" & tbl_Variables & "] WHERE [Variable Value] Like 'prompt:%'"
        cmd = New SqlCeCommand(SqlString, conProjectCE)
        dr = cmd.ExecuteReader()

        Do While dr.Read
            sVarName = CStr("" & dr("Variable Name"))
            sVarValue = CStr("" & dr("Variable Value"))

            ' Mid is 1-based, so starting at 8 skips the seven characters of "prompt:";
            ' "prompt:Your name" gives "Your name".
            sVarPrompt = Mid(sVarValue, 8)

            ' InStr is case-insensitive here; when "example:" is absent it returns 0, so Mid
            ' starts at 8 and the result matches the prompt text.
            sTextPromptDefault = Mid(sVarValue, InStr(sVarValue, "example:", vbTextCompare) + 8)

            sHTMLtoDisplay = sHTMLtoDisplay & "<tr><td><font color=""#737373"">" & sVarPrompt & "</font></td></tr>"
            ' The var_<variable name> id and name are what btnOK_Click uses to recognise posted
            ' fields and map them back to rows.
            sHTMLtoDisplay = sHTMLtoDisplay & "<tr><td width=""100%""><input id='var_" & sVarName & "' name='var_" & sVarName & "' style=""width:100%""><br><br></td></tr>"

        Loop


        ' With no prompt rows the string is still Nothing, which VB treats as equal to "", so no
        ' empty table is emitted.
        If sHTMLtoDisplay <> "" Then
            sHTMLtoDisplay = "<table style=""width:100%"" cellpadding=2 cellspacing=0 border=0>" & sHTMLtoDisplay & "</table>"
        End If

        dr.Close()
        cmd.Dispose()
        conProjectCE.Close()

        ' The generated markup replaces the cell's content, leaving it empty when there are no
        ' prompts.
        tdVarPrompts.InnerHtml = sHTMLtoDisplay


    End Sub

    Protected Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim SqlString As String
        Dim sProjectsPath As String
        Dim sProjectsCap As String
        Dim sSQLCEConnectionCaption As String
        Dim conProjectCE As SqlCeConnection
        Dim cmd As SqlCeCommand
        Dim sScript As String
        Dim sFieldName As String
        Dim sProjectName As String
        Dim sVarValue As String

        Dim i As Integer


        sProjectName = Request.QueryString("projectname")

        sProjectsPath = _Misc.GetProjectsPath(Request)
        sProjectsCap = sProjectsPath & sProjectName & "\"
        sSQLCEConnectionCaption = "Data Source = " & sProjectsCap & "data\project.sdf"
        conProjectCE = New SQLCEConnection(sSQLCEConnectionCaption)

        conProjectCE.Open()
        Try

        ' Walks every posted field by index so that AllKeys(i) and Item(i) refer to the same
        ' field.
        For i = 0 To Request.Form.Count - 1
            ' Case-insensitive prefix test, so other posted fields are skipped.
            If UCase(Left(Request.Form.AllKeys(i), 4)) = "VAR_" Then

                'update variable no data
                sFieldName = Request.Form.AllKeys(i)

                ' Removes the four-character prefix; "var_City" becomes "City".
                sFieldName = Right(sFieldName, Len(sFieldName) - 4)
                sVarValue = Request.Form.Item(i)

                If UCase(Left(sVarValue, 4)) = "WWW." Then
                    sVarValue = "http://" & sVarValue
                End If
                ' & is replaced first so the entities added by the later replacements are not
                ' escaped a second time; values are stored HTML-encoded.
                sVarValue = Replace(sVarValue, "&", "&amp;")
                sVarValue = Replace(sVarValue, """", "&quot;")
                sVarValue = Replace(sVarValue, "<", "&lt;")
                sVarValue = Replace(sVarValue, ">", "&gt;")

                SqlString = "UPDATE [_variables] SET "
                SqlString = SqlString & "[variable value] = @varvalue"
                SqlString = SqlString & " WHERE [variable name] = @varname"

                cmd = New SqlCeCommand(SqlString, conProjectCE)
                ' If(x, "") passes an empty string whenever the value is Nothing.
                cmd.Parameters.AddWithValue("@varvalue", If(sVarValue, ""))
                cmd.Parameters.AddWithValue("@varname", If(sFieldName, ""))
                cmd.ExecuteNonQuery()
                cmd.Dispose()

            End If
        Next

        Finally
            ' The connection is closed even when an UPDATE throws; the exception then propagates,
            ' so no redirect script is registered.
            conProjectCE.Close()
        End Try


        sScript = "<SCRIPT type='text/javascript'>"
        sScript = sScript & "parent.document.getElementById('tbltransparency').style.display='';"
        ' JavaScriptStringEncode keeps the project name from ending the quoted script string
        ' early.
        sScript = sScript & "parent.window.location.href=""../" & HttpUtility.JavaScriptStringEncode(sProjectName) & "/default.aspx"";"
        sScript = sScript & "</Script>"
        ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", sScript)

    End Sub
End Class
