Option Strict Off
Option Explicit On

Imports System.Data.SqlServerCe

Partial Public Class tools_more
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on every request, postbacks included, so each button click is checked twice: here and
    ''' again in its own handler. A refused check hides the whole tool table and stops the page.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim projectname As String = Request.QueryString("projectname")
        If Not _Misc.CanViewForm("tools", projectname, Response, Session) Then
            tblwrapper.Style("display") = "none"
            Exit Sub
        End If

        ' Fills the box only on the first load, so a value typed before a postback is not
        ' overwritten.
        If Not Page.IsPostBack Then ShowDefaultFontSize()
    End Sub

    Public Sub ShowDefaultFontSize()
        Dim projectname As String = Request.QueryString("projectname")

        Dim projectspath As String = _Misc.GetProjectsPath(Request)
        Dim projectpath As String = projectspath & projectname & "\"

        Dim s As String
        Dim fontsize As String
        ' Starts at "?" so the box shows that when the path check fails, the stylesheet is
        ' missing, or no numeric size is found.
        txtDefaultFontSize.Value = "?"
        ' Returns before any file is read, which also leaves the Global Search & Replace link
        ' unset.
        If Not IsWithinProjectsPath(projectspath, projectpath) Then Exit Sub
        If System.IO.File.Exists(projectpath & "pagestyles.css") Then
            Dim sr As New IO.StreamReader(projectpath & "pagestyles.css")
            s = sr.ReadToEnd
            sr.Close()
        End If

        fontsize = GetFontSize(s)
        If IsNumeric(fontsize) Then txtDefaultFontSize.Value = fontsize

        ' The project name from the query string is placed into the link as it is.
        tdGlobalReplace.InnerHtml = "<a href=""GlobalReplace.aspx?projectname=" & projectname & """>Global Search & Replace</a>"
    End Sub

    ''' <summary>
    ''' Resolves both paths to absolute form, which collapses segments such as "..", then requires
    ''' the project path to begin with the projects path, ignoring case. An empty projects path is
    ''' read as the current directory. Any exception from path resolution counts as outside.
    ''' </summary>
    Private Function IsWithinProjectsPath(ByVal projectspath As String, ByVal projectpath As String) As Boolean
        Try
            Dim basePath As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(projectspath), "." & IO.Path.DirectorySeparatorChar, projectspath))
            Dim fullPath As String = IO.Path.GetFullPath(projectpath)
            Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the bare number from the first font-size inside the first .page_body rule, or
    ''' Nothing. For example, ".page_body { font-size: 12pt; color:red }" gives the block "
    ''' font-size: 12pt; color:red ", then " 12pt", then "12".
    ''' </summary>
    Function GetFontSize(ByVal s As String) As String
        Dim temp As Integer = InStr(s, ".page_body", CompareMethod.Text)
        Dim p2, a, styles As String
        Dim r As Integer
        If temp > 0 Then
            ' The brace search starts from where the selector was found, so a brace in an earlier
            ' rule is not picked up.
            temp = InStr(temp, s, "{")
            If temp > 0 Then
                r = InStr(temp, s, "}")
                styles = Mid(s, temp + 1, r - temp - 1)
            End If
        End If

        If styles <> "" Then
            temp = InStr(styles, "font-size:", CompareMethod.Text)
            If temp > 0 Then
                r = InStr(temp, styles, ";")
                If r > 0 Then
                    ' Skips the 10 characters of "font-size:" and stops before the semicolon. A
                    ' size with no closing semicolon is not read.
                    p2 = Mid(styles, temp + 10, r - temp - 10)
                    p2 = Trim(p2)
                    p2 = Replace(p2, "px", "", , , CompareMethod.Text)
                    p2 = Replace(p2, "pt", "", , , CompareMethod.Text)
                    ' A value still not numeric once px or pt is removed, such as "1em", leaves
                    ' the result empty.
                    If IsNumeric(p2) Then a = p2
                End If
            End If
        End If
        GetFontSize = a
    End Function

    Protected Sub btnResetPageViews_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnResetPageViews.Click
        If _Misc.CanViewForm("tools", Request.QueryString("projectname"), Response, Session) = False Then Exit Sub
        Dim projectname As String = Request.QueryString("projectname")
        Dim projectspath As String = _Misc.GetProjectsPath(Request)
        Dim projectpath As String = projectspath & projectname & "\"
        If Not IsWithinProjectsPath(projectspath, projectpath) Then Exit Sub
        ' A project flagged as locked in the session shows the demo message and changes nothing.
        If UCase(Session(projectname & "_locked")) = "TRUE" Then
            spanMessage.InnerHtml = "<img src=""images/warning_icon.png"">&nbsp;" & _Misc.GetDemoMessage
            Exit Sub
        End If
        ' Each project keeps its own SQL Server Compact database in its data subfolder.
        Dim connstring As String = "Data Source = " & projectpath & "data\project.sdf"
        Dim conn As New SqlServerCe.SqlCeConnection(connstring)
        Try
        conn.Open()

        Dim sql As String = "UPDATE [_HelpPages] SET [_HelpPages].views = 0 WHERE [views]>0"
        Dim comm As New SqlServerCe.SqlCeCommand(sql, conn)
        comm.ExecuteNonQuery()
        comm.Dispose()

        spanMessage.InnerHtml = "<img style=""width:16px;height:16px"" src=""images/publish_success.gif""/>Successfully Reset Page Views."

        tblMoreTools.Style("display") = "none"
        ' Logged while the connection is still open, because the Finally block closes it
        ' afterwards.
        _Vars.RecordAction(projectname, conn, "", "Reset Page Views", "Reset Page Views", Session, Request)
        Finally
        ' Runs even when the update or the log call throws, so the database file is not left open.
        conn.Close()
        End Try
    End Sub

    Protected Sub btnSetDefaultFontSize_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSetDefaultFontSize.Click
        If _Misc.CanViewForm("tools", Request.QueryString("projectname"), Response, Session) = False Then Exit Sub
        Dim s As String
        Dim temp As Integer

        Dim projectname As String = Request.QueryString("projectname")
        Dim projectspath As String = _Misc.GetProjectsPath(Request)
        Dim projectpath As String = projectspath & projectname & "\"
        If Not IsWithinProjectsPath(projectspath, projectpath) Then Exit Sub

        If UCase(Session(projectname & "_locked")) = "TRUE" Then
            spanMessage.InnerHtml = "<img src=""images/warning_icon.png"">&nbsp;" & _Misc.GetDemoMessage
            Exit Sub
        End If

        If Not IsNumeric(txtDefaultFontSize.Value) Then
            spanMessage.InnerHtml = "Please specify a number"
            Exit Sub
        End If

        If System.IO.File.Exists(projectpath & "pagestyles.css") Then
            Dim sr As New IO.StreamReader(projectpath & "pagestyles.css")
            s = sr.ReadToEnd
            sr.Close()
        End If

        Dim fontsize As String
        Dim styles As String
        temp = InStr(s, ".page_body", CompareMethod.Text)
        Dim proceed As Boolean = True

        If temp > 0 Then
            Dim r As Integer = InStr(temp, s, "}")
            ' Unlike GetFontSize, this keeps the whole rule from the selector through its closing
            ' brace, so the text can be replaced within the file as one piece.
            styles = Mid(s, temp, r - temp + 1)
        Else
            proceed = False
        End If

        If Not proceed Then
            ' With no .page_body rule in the file, a new rule is put in front of the existing
            ' content, and the size is always written in pt.
            s = ".page_body { font-size: " & txtDefaultFontSize.Value & "pt }" & vbCrLf & vbCrLf & s
        Else
            Dim OldStyles, NewStyles As String
            fontsize = GetFontSize(s)

            ' A numeric size already present is rewritten in place. For example, with the value
            ' 14, ".page_body { font-size: 12pt; color:red }" becomes ".page_body { font-size:
            ' 14pt; color:red }", keeping everything from the semicolon onwards.
            If IsNumeric(fontsize) Then
                temp = InStr(styles, "font-size:", CompareMethod.Text)
                Dim r2 As Integer = InStr(temp, styles, ";")
                OldStyles = Left(styles, temp - 1) & "font-size: " & txtDefaultFontSize.Value & "pt" & Mid(styles, r2)
                s = Replace(s, styles, OldStyles)
            Else
                ' With no readable size, the declaration is inserted just after the rule's opening
                ' brace.
                NewStyles = Replace(styles, "{", "{ font-size: " & txtDefaultFontSize.Value & "pt; ", , , CompareMethod.Text)
                s = Replace(s, styles, NewStyles)
            End If
        End If

        ' Overwrites the whole stylesheet as UTF-8, creating it if it did not exist.
        Dim sw As New System.IO.StreamWriter(projectpath & "pagestyles.css", False, System.Text.Encoding.UTF8)
        sw.Write(s)
        sw.Close()
        spanMessage.InnerHtml = "<img style=""width:16px;height:16px"" src=""images/publish_success.gif""/>Successfully set default font size. You will need to refresh your browser for this change to take effect."
        tblMoreTools.Style("display") = "none"
    End Sub

    Protected Sub btnResetRatings_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnResetRatings.Click
        If _Misc.CanViewForm("tools", Request.QueryString("projectname"), Response, Session) = False Then Exit Sub
        Dim projectname As String = Request.QueryString("projectname")
        Dim projectspath As String = _Misc.GetProjectsPath(Request)
        Dim projectpath As String = projectspath & projectname & "\"
        If Not IsWithinProjectsPath(projectspath, projectpath) Then Exit Sub
        If UCase(Session(projectname & "_locked")) = "TRUE" Then
            spanMessage.InnerHtml = "<img src=""images/warning_icon.png"">&nbsp;" & _Misc.GetDemoMessage
            Exit Sub
        End If
        Dim connstring As String = "Data Source = " & projectpath & "data\project.sdf"
        Dim conn As New SqlServerCe.SqlCeConnection(connstring)
        Try
        conn.Open()

        ' Clears both the rating count and the total score together, so any average worked out
        ' from them starts over.
        Dim sql As String = "UPDATE [_HelpPages] SET [ratecount]=0, [ratescore]=0 WHERE [RateCount]>0"
        Dim comm As New SqlServerCe.SqlCeCommand(sql, conn)
        comm.ExecuteNonQuery()
        comm.Dispose()

        spanMessage.InnerHtml = "<img style=""width:16px;height:16px"" src=""images/publish_success.gif""/>Successfully Reset Page Ratings."

        tblMoreTools.Style("display") = "none"
        Finally
        ' Closes the connection whatever the outcome of the update. Unlike the page-view reset,
        ' this action is not logged.
        conn.Close()
        End Try
    End Sub
End Class
