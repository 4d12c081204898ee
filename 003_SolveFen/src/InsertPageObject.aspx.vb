Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Data.SqlServerCe

Partial Public Class InsertPageObject
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the project path, exits unless _Page.IsInsideFolder accepts it under the projects
    ''' root, and renders the page object list while a connection to the project database is open.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sProjectName As String
        sProjectName = Request.QueryString("projectname")

        Dim sProjectsPath As String
        sProjectsPath = _Misc.GetProjectsPath(Request)

        Dim sProjectPath As String
        sProjectPath = sProjectsPath & sProjectName & "\"
        If Not _Page.IsInsideFolder(sProjectsPath, sProjectsPath & sProjectName) Then Exit Sub

        Dim SQL As SqlCeConnection
        SQL = New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        SQL.Open()

        DisplayPageObjects()

        SQL.Close()

    End Sub

    ''' <summary>
    ''' Builds one HTML table listing page objects from the project folder first, then from the
    ''' shared _engine folder, and puts it into divPageObjects.
    ''' </summary>
    Sub DisplayPageObjects()
        'Desc: Iterates a folder to display the page objects (found in the _engine) directory

        Dim sConfigItem As String

        Dim sEnginePath As String
        sEnginePath = _Misc.GetProjectsPath(Request) & "_engine\"

        Dim sPageObjectName As String

        Dim sProjectName As String
        sProjectName = Request.QueryString("projectname")

        Dim sProjectPath As String
        Dim sProjectsPath As String = _Misc.GetProjectsPath(Request)

        sProjectPath = sProjectsPath & sProjectName & "\"

        Dim di As DirectoryInfo
        Dim fiPageObject As FileInfo

        Dim sLine As String
        Dim sSource As String
        Dim sReader As StreamReader

        di = New DirectoryInfo(sProjectPath)
        For Each fiPageObject In di.GetFiles("PageObject_*")
            sPageObjectName = fiPageObject.Name
            ' Drops a four-character extension and the eleven-character "PageObject_" prefix, so
            ' "PageObject_Menu.htm" becomes "Menu".
            sPageObjectName = Microsoft.VisualBasic.Left(sPageObjectName, Len(sPageObjectName) - 4)
            sPageObjectName = Microsoft.VisualBasic.Right(sPageObjectName, Len(sPageObjectName) - 11)

            sReader = New StreamReader(sProjectPath & fiPageObject.Name)

            sSource = sReader.ReadToEnd
            sReader.Close()

            sLine = ""
            Dim towerIndex As Integer
            ' A leading HTML comment supplies the description: for "<!--Shows menu-->", InStr
            ' finds "-->" at 15 and Mid(s, 5, 10) yields "Shows menu"; files without one get an
            ' empty description.
            If Microsoft.VisualBasic.Left(sSource, 4) = "<!--" Then
                towerIndex = InStr(sSource, "-->")
                If towerIndex > 0 Then
                    sLine = Microsoft.VisualBasic.Mid(sSource, 5, towerIndex - 5)
                End If
            End If

            ' the source goes into a JavaScript string too: its line breaks and quotes escaped there
            Dim sScriptSource As String = Server.HtmlEncode(HttpUtility.JavaScriptStringEncode(sSource))
            ' The raw source is HTML-encoded separately for the hidden input's value attribute.
            sSource = Server.HtmlEncode(sSource)

            sConfigItem += "<tr>"
            ' Project rows pass the source as a string argument; the browser undoes the HTML
            ' encoding before the script sees the JavaScript-escaped literal.
            sConfigItem += "<td class=""InsertItemName"" onclick=""insertObject('" & sScriptSource & "')"">"
            sConfigItem += "<input type=""hidden"" value=""" & sSource & """/>"
            sConfigItem += sPageObjectName
            sConfigItem += "</td>"
            sConfigItem += "<td class=""InsertItemDesc"" >"
            sConfigItem += sLine
            sConfigItem += "</td>"
            sConfigItem += "</tr>"
        Next

        di = New DirectoryInfo(sEnginePath)
        For Each fiPageObject In di.GetFiles("PageObject_*")
            sPageObjectName = fiPageObject.Name
            sPageObjectName = Microsoft.VisualBasic.Left(sPageObjectName, Len(sPageObjectName) - 4)
            sPageObjectName = Microsoft.VisualBasic.Right(sPageObjectName, Len(sPageObjectName) - 11)


            ' Outside the Enterprise edition, the Report, Bug Reports and Feature Requests objects
            ' are left out, compared in upper case.
            Dim bVisible As Boolean = True
            If UCase(_Vars.AppEdition(sProjectName, Session)) <> "ENTERPRISE EDITION" Then
                If UCase(sPageObjectName) = "REPORT" Or UCase(sPageObjectName) = "BUG REPORTS" Or UCase(sPageObjectName) = "FEATURE REQUESTS" Then
                    bVisible = False
                End If
            End If

            If bVisible = True Then
                sReader = New StreamReader(sEnginePath & fiPageObject.Name)

                sSource = sReader.ReadToEnd
                sReader.Close()

                sLine = ""
                Dim towerIndex As Integer
                If Microsoft.VisualBasic.Left(sSource, 4) = "<!--" Then
                    towerIndex = InStr(sSource, "-->")
                    If towerIndex > 0 Then
                        sLine = Microsoft.VisualBasic.Mid(sSource, 5, towerIndex - 5)
                    End If
                End If

                    ' Removes CR, LF and each pair of spaces so the source sits on one line; four
                    ' spaces vanish, three leave one.
                    sSource = Replace(sSource, Chr(13), "")
                    sSource = Replace(sSource, Chr(10), "")
                    sSource = Replace(sSource, "  ", "")
                    sSource = Server.HtmlEncode(sSource)

                sConfigItem += "<tr style=""background-color:white;height:25px;"">"
                    ' Engine rows pass the cell itself to insertObject and show the description as
                    ' a tooltip.
                    sConfigItem += "<td class=""InsertItemName"" onclick=""insertObject(this)"" title=""" & sLine & """>"
                    sConfigItem += "<input type=""hidden"" value=""" & sSource & """/>"
                    sConfigItem += sPageObjectName
                sConfigItem += "</td>"
                sConfigItem += "</tr>"
            End If
        Next

        ' With no matching files the div still gets an empty table.
        sConfigItem = "<table style=""width:100%;table-layout:fixed"" CellSpacing=""0"" CellPadding=""0"">" & sConfigItem & "</table>"

        divPageObjects.InnerHtml = sConfigItem
    End Sub

End Class
