Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Web

''' <summary>
''' Code-behind for a dialog that builds skin, user or free-text conditional markup and hands it
''' back to the opening editor through a client-side script.
''' </summary>
Public Class InsertCondition
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Resolves the project folder, stops early for project names that leave the projects root and
    ''' for Lite or Standard editions, and fills both check lists only on the first request so
    ''' postbacks keep the user's selections.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sProjectsPath As String
        sProjectsPath = _Misc.GetProjectsPath(Request)

        Dim sProjectName As String
        sProjectName = Request.QueryString("projectname")

        ' The trailing separator makes the prefix test match whole folder names, so a root "C:\p\"
        ' cannot accept "C:\p2\x\"; a name like "..\x" resolves to "C:\x\" and fails StartsWith.
        Dim sProjectsRoot As String = Path.GetFullPath(sProjectsPath)
        If Not sProjectsRoot.EndsWith(Path.DirectorySeparatorChar) Then sProjectsRoot &= Path.DirectorySeparatorChar
        Dim sFullProjectPath As String = Path.GetFullPath(sProjectsRoot & sProjectName & "\")
        ' The length test rejects an empty or "." project name, which resolves to the root itself.
        If Not sFullProjectPath.StartsWith(sProjectsRoot, StringComparison.OrdinalIgnoreCase) OrElse sFullProjectPath.Length <= sProjectsRoot.Length Then
            Exit Sub
        End If

        ' UCase makes the edition test case-insensitive; Or evaluates both calls even when the
        ' first matches.
        If UCase(_Vars.AppEdition(sProjectName, Session)) = "LITE EDITION" Or UCase(_Vars.AppEdition(sProjectName, Session)) = "STANDARD EDITION" Then
            Me.divInsertCondition.InnerHtml = "<img src=""images/warning_icon.png"" hspace=""5"" align=""left""><font size=2 face=arial>The 'insert condition' function is not available in the Lite or standard editions of SolveFen.</font>"
            Exit Sub
        End If

        If Me.Page.IsPostBack = False Then
            ListSkins(sProjectsPath, sProjectName)
            ListUsers(sProjectsPath, sProjectName)
        End If
    End Sub

    ''' <summary>
    ''' Adds one check box per "skin_*" file in the project folder, trimming a four-character
    ''' extension and the five-character prefix, so "skin_dark.htm" becomes "dark"; each name needs
    ''' at least nine characters for both trims to work.
    ''' </summary>
    Sub ListSkins(ByVal sProjectsPath As String, ByVal sProjectName As String)
        Dim di As DirectoryInfo
        Dim fiSkin As FileInfo
        Dim sProjectPath As String
        Dim sDispName As String

        sProjectPath = sProjectsPath & sProjectName & "\"
        di = New DirectoryInfo(sProjectPath)

        Dim afi() As FileInfo = di.GetFiles("skin_*")
        For Each fiSkin In afi
            sDispName = fiSkin.Name
            sDispName = Microsoft.VisualBasic.Left(sDispName, Len(sDispName) - 4)
            sDispName = Microsoft.VisualBasic.Right(sDispName, Len(sDispName) - 5)
            CheckBoxList1.Items.Add(sDispName)
        Next
    End Sub

    ''' <summary>
    ''' Reads every row of the project's _users table from data\project.sdf and lists its username
    ''' column.
    ''' </summary>
    Sub ListUsers(ByVal sProjectsPath As String, ByVal sProjectName As String)
        Dim sProjectPath As String
        Dim SQLConn As SqlCeConnection
        Dim SQLCmd As SqlCeCommand
        Dim SqlRdr As SqlCeDataReader
        Dim sSQL As String

        sProjectPath = sProjectsPath & sProjectName & "\"
        SQLConn = New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        SQLConn.Open()

        sSQL = "Select * from [_users]"
        SQLCmd = New SqlCeCommand(sSQL, SQLConn)
        SqlRdr = SQLCmd.ExecuteReader

        While SqlRdr.Read
            chkUsers.Items.Add(SqlRdr("username"))
        End While

        ' Closes reader, command and connection in that order.
        SqlRdr.Close()
        SQLCmd.Dispose()
        SQLConn.Close()
    End Sub

    ''' <summary>
    ''' Joins the checked skin values with commas, drops the final comma ("blue,dark," to
    ''' "blue,dark") and wraps them as an "IF SKIN" conditional block.
    ''' </summary>
    Protected Sub btnInsert_Click(sender As Object, e As System.EventArgs) Handles btnInsert.Click
        Dim i As Integer
        Dim sSkinList As String
        For i = 0 To CheckBoxList1.Items.Count - 1
            If CheckBoxList1.Items(i).Selected Then
                sSkinList += CheckBoxList1.Items(i).Value & ","
            End If
        Next

        If Right(sSkinList, 1) = "," Then
            sSkinList = Microsoft.VisualBasic.Left(sSkinList, Len(sSkinList) - 1)
        End If
        Dim sConditionalCode As String
        sConditionalCode = "<SPAN class=conditional_start>"
        sConditionalCode += "IF SKIN " & sSkinList
        sConditionalCode += "</SPAN>"
        sConditionalCode += " Enter Conditional Content Here "
        sConditionalCode += "<SPAN class=conditional_end>End</SPAN>"

        ' With nothing checked the list is still Nothing, which VB compares equal to "", so no
        ' script is emitted and the dialog stays open.
        If sSkinList <> "" Then
            Dim sScript As String
            sScript = "<SCRIPT type='text/javascript'>"
            ' JavaScriptStringEncode escapes quotes and angle brackets so the markup fits inside a
            ' double-quoted literal within the script element.
            sScript += "getRadWindow().close(""" & HttpUtility.JavaScriptStringEncode(sConditionalCode) & """);"
            sScript += "</Script>"
            ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", sScript)
        End If
    End Sub

    ''' <summary>
    ''' Same flow as btnInsert_Click, but the list comes from checked user names and the block
    ''' starts with "IF USER".
    ''' </summary>
    Protected Sub btnInsertUserCondition_Click(sender As Object, e As System.EventArgs) Handles btnInsertUserCondition.Click
        Dim i As Integer
        Dim sUserList As String
        For i = 0 To chkUsers.Items.Count - 1
            If chkUsers.Items(i).Selected Then
                sUserList += chkUsers.Items(i).Value & ","
            End If
        Next

        If Right(sUserList, 1) = "," Then
            sUserList = Microsoft.VisualBasic.Left(sUserList, Len(sUserList) - 1)
        End If

        Dim sConditionalCode As String
        sConditionalCode = "<SPAN class=conditional_start>"
        sConditionalCode += "IF USER " & sUserList
        sConditionalCode += "</SPAN>"
        sConditionalCode += " Enter Conditional Content Here "
        sConditionalCode += "<SPAN class=conditional_end>End</SPAN>"

        If sUserList <> "" Then
            Dim sScript As String
            sScript = "<SCRIPT type='text/javascript'>"
            sScript += "getRadWindow().close(""" & HttpUtility.JavaScriptStringEncode(sConditionalCode) & """);"
            sScript += "</Script>"
            ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", sScript)
        End If

    End Sub

    ''' <summary>
    ''' Emits the typed statement as an "IF USER" condition after a case-insensitive "[username]" to
    ''' "username" swap and turning double quotes into single ones, so [UserName] = "bob" becomes
    ''' username = 'bob'.
    ''' </summary>
    Protected Sub btnInsertSQLCondition_Click(sender As Object, e As System.EventArgs) Handles btnInsertSQLCondition.Click
        Dim sSql As String
        sSql = txtSQLStatement.Value
        sSql = Replace(sSql, "[username]", "username", , , CompareMethod.Text)
        sSql = Replace(sSql, """", "'")

        Dim sConditionalCode As String
        sConditionalCode = "<SPAN class=conditional_start>"
        sConditionalCode += "IF USER " & sSql
        sConditionalCode += "</SPAN>"
        sConditionalCode += " Enter Conditional Content Here "
        sConditionalCode += "<SPAN class=conditional_end>End</SPAN>"

        ' Empty statement text registers no script.
        If sSql <> "" Then
            Dim sScript As String
            sScript = "<SCRIPT type='text/javascript'>"
            sScript += "getRadWindow().close(""" & HttpUtility.JavaScriptStringEncode(sConditionalCode) & """);"
            sScript += "</Script>"
            ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", sScript)
        End If
    End Sub
End Class
