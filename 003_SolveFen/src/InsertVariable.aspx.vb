Imports System.Data.OleDb
Imports System.Data.SqlServerCe
Imports System.IO

Partial Public Class InsertVariable
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sProjectName As String = Request.QueryString("projectname")
        Dim sPath As String = _Misc.GetProjectsPath(Request)
        Dim sProjectPath As String = sPath & sProjectName & "\"

        ' A projectname such as "..\other" resolves to a full path that no longer starts with the
        ' projects path, so the request stops with a 404 before any database file is opened.
        If Not IsInsideFolder(sPath, sProjectPath) Then
            Throw New HttpException(404, "Project not found")
        End If

        ' The connection is opened once and passed to both display methods, so both must run
        ' between Open and Close.
        Dim cnProject As New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        cnProject.Open()

        DisplayUserVariables(cnProject, sProjectName, sProjectPath)
        DisplaySystemVariables(cnProject, sProjectName, sProjectPath)

        cnProject.Close()
    End Sub

    ''' <summary>
    ''' Both paths go through Path.GetFullPath so that ".." and relative parts are resolved before
    ''' comparing, and a null or empty path is treated as ".". A separator is added to the base so
    ''' that a sibling such as "C:\projects2\" does not pass as inside "C:\projects\". The
    ''' comparison ignores case.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal sBase As String, ByVal sTarget As String) As Boolean
        Dim sFullBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(sBase), ".", sBase))
        If Not sFullBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            sFullBase = sFullBase & Path.DirectorySeparatorChar.ToString()
        End If
        Dim sFullTarget As String = Path.GetFullPath(If(String.IsNullOrEmpty(sTarget), ".", sTarget))
        Return sFullTarget.StartsWith(sFullBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Fills divUserVariables with a one-column table of clickable user variables, or with a notice
    ''' and an early return for two editions.
    ''' </summary>
    Public Sub DisplayUserVariables(ByVal cn As SqlCeConnection, ByVal sProjectName As String, ByVal sProjectPath As String)
        Dim s As String
        Dim i As Integer
        Dim arrVars(2, 1) As String
        Dim sVar As String, sDesc As String

        ' The edition is compared after UCase, so differences in letter case do not change the
        ' outcome.
        If UCase(_Vars.AppEdition(sProjectName, Session)) = "LITE EDITION" Or UCase(_Vars.AppEdition(sProjectName, Session)) = "STANDARD EDITION" Then
            Me.divUserVariables.InnerHtml = "<img src=""images/warning_icon.png"" hspace=""5"" align=""left""><font size=2 face=arial>The 'insert variable' function is not available in the Lite Edition or Standard Edition of SolveFen.</font>"
            Exit Sub
        End If

        'variables 
        'get the user variables 
        arrVars = _Vars.GetVariableValues("", sProjectPath, "", Session, Application, False, True, "dynamic", False, cn, Request, "")

        ' Row 1 of the returned array holds each variable name and row 2 its description; the loop
        ' starts at column 1, so column 0 is never shown. If the upper bound is 0, no rows are
        ' built and an empty table is written.
        For i = 1 To UBound(arrVars, 2)
            sVar = arrVars(1, i)
            ' Skips empty names, names ending in " HEADER" (e.g. "Customer Header") and names
            ' starting with "TRANSLATION:", all compared without regard to case.
            If sVar <> "" And UCase(Right(sVar, 7)) <> " HEADER" And UCase(Left(sVar, 12)) <> "TRANSLATION:" Then
                sDesc = arrVars(2, i)
                ' The description is HTML-encoded because it is placed inside a quoted title
                ' attribute.
                sDesc = Server.HtmlEncode(sDesc)
                s = s & "<tr style=""background-color:white;height:25px;"">"
                ' Clicking the cell passes it to the client-side insertObject, and the hidden
                ' input carries the bracketed token, e.g. variable Total becomes "[Total]".
                s = s & "<td class=""InsertItemName"" onclick=""insertObject(this)"" title=""" & sDesc & """>"
                s = s & "<input type=""hidden"" value=""[" & sVar & "]""/>"
                s = s & sVar
                s = s & "</td>"
                s = s & "</tr>"
            End If
        Next i
        ' Rows are wrapped only after the loop, so the div's contents are replaced even when no
        ' rows were built.
        s = "<table style=""width:100%;table-layout:fixed"" CellSpacing=""0"" CellPadding=""0"">" & s & "</table>"

        divUserVariables.InnerHtml = s
    End Sub
    ''' <summary>
    ''' Builds two tables in turn, application variables into divAppVariables and page variables
    ''' into divPageVariables, reusing s, which is reset before each.
    ''' </summary>
    Public Sub DisplaySystemVariables(ByVal cn As SqlCeConnection, ByVal sProjectName As String, ByVal sProjectPath As String)
        Dim s As String
        Dim i As Integer
        Dim arrVars(2, 1) As String
        Dim sVar As String, sDesc As String

        ' Prepare system Variables DIV
        '-----------------------------------------'
        'application variables
        '----------------------
        s = ""

        ' Same routine as for user variables, but with the two boolean flags swapped (True, False)
        ' to select the other set.
        arrVars = _Vars.GetVariableValues("", sProjectPath, "", Session, Application, True, False, "dynamic", False, cn, Request, "")

        For i = 1 To UBound(arrVars, 2)

            sVar = arrVars(1, i)
            ' Descriptions here come from GetVarDesc by name rather than from row 2 of the array.
            sDesc = _Vars.GetVarDesc(sVar, False)
            ' Only empty and "TRANSLATION:" names are filtered here; names ending in " HEADER" are
            ' kept.
            If arrVars(1, i) <> "" And UCase(Left(sVar, 12)) <> "TRANSLATION:" Then

                s = s & "<tr style=""background-color:white;height:25px;"">"
                s = s & "<td class=""InsertItemName"" onclick=""insertObject(this)"" title=""" & sDesc & """>"
                s = s & "<input type=""hidden"" value=""[" & sVar & "]""/>"
                s = s & sVar
                s = s & "</td>"
                s = s & "</tr>"
            End If
        Next i
        s = "<table style=""width:100%;table-layout:fixed"" CellSpacing=""0"" CellPadding=""0"">" & s & "</table>"
        divAppVariables.InnerHtml = s

        ' Prepare Page Variables DIV
        '---------------------------
        'page variables
        '---------------
        s = ""
        ' Page variables come from a separate routine that also takes the project name; only the
        ' name in row 1 is used, and titles again come from GetVarDesc.
        arrVars = _Vars.GetPageVariableValues("", sProjectName, sProjectPath, "", "", "", Session, "dynamic", cn, Request)
        For i = 1 To UBound(arrVars, 2)
            If arrVars(1, i) <> "" Then
                sVar = arrVars(1, i)

                s = s & "<tr style=""background-color:white;height:25px;"">"
                s = s & "<td class=""InsertItemName"" onclick=""insertObject(this)"" title=""" & _Vars.GetVarDesc(sVar, False) & """>"
                s = s & "<input type=""hidden"" value=""[" & sVar & "]""/>"
                s = s & sVar
                s = s & "</td>"
                s = s & "</tr>"
            End If
        Next i
        s = "<table style=""width:100%;table-layout:fixed"" CellSpacing=""0"" CellPadding=""0"">" & s & "</table>"
        divPageVariables.InnerHtml = s

    End Sub

End Class
