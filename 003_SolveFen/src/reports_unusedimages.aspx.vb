Imports System.Data.SqlServerCe

''' <summary>The system report "Unused Images": the images under the project's images\ that no page's HTML names.</summary>
Public Class reports_unusedimages
    Inherits System.Web.UI.Page

    Protected WithEvents divReport As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sProjectName As String = Request.QueryString("projectname")
        If _Misc.CanViewForm("tools", sProjectName, Response, Session) = False Then Exit Sub

        Dim sProjectPath As String = GetProjectsPath(Request) & sProjectName & "\"
        ' Every page's HTML is joined into one string, so each image name is searched for only
        ' once.
        Dim sPagesHTML As String = ""
        Dim cn As New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        cn.Open()
        Dim cmd As New SqlCeCommand("Select [html] from [_HelpPages]", cn)
        Dim dr As SqlCeDataReader = cmd.ExecuteReader()
        While dr.Read
            sPagesHTML = sPagesHTML & dr("html")
        End While
        dr.Close()
        cmd.Dispose()
        cn.Close()

        Dim sHTML As String = ""
        ' Without an images folder nothing is listed, and the report says no unused images were
        ' found.
        If Directory.Exists(sProjectPath & "images\") Then
            ' Only files directly in images\ are checked; subfolders are not searched.
            For Each oFile As FileInfo In New DirectoryInfo(sProjectPath & "images\").GetFiles()
                ' This is a case-insensitive substring test. InStr gives 0 only when the name
                ' appears nowhere, so "a.png" counts as used if the HTML contains "data.png".
                If InStr(sPagesHTML, oFile.Name, CompareMethod.Text) = 0 Then
                    ' The link opens the image file itself in a new window.
                    sHTML = sHTML & "<div><a href=""../" & sProjectName & "/images/" & oFile.Name & """ target=""_blank"">" & Server.HtmlEncode(oFile.Name) & "</a></div>"
                End If
            Next
        End If
        If sHTML = "" Then sHTML = "No unused images found."
        divReport.InnerHtml = sHTML
    End Sub

End Class
