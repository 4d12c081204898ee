Imports System.Data.SqlServerCe

''' <summary>The system report "Pending Comments": the comments waiting for approval, with links to their pages.</summary>
Public Class reports_pendingcomments
    Inherits System.Web.UI.Page

    Protected WithEvents divReport As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sProjectName As String = Request.QueryString("projectname")
        ' When the check fails, the page stops here before any database is opened.
        If _Misc.CanViewForm("tools", sProjectName, Response, Session) = False Then Exit Sub

        Dim sHTML As String = ""
        ' Each project has its own database at data\project.sdf under its folder. The projectname
        ' query value chooses which one.
        Dim cn As New SqlCeConnection("Data Source = " & GetProjectsPath(Request) & sProjectName & "\data\project.sdf")
        cn.Open()
        ' The contents XML is read once, so the loop below finds every comment's page name without
        ' another query.
        Dim sContentsXML As String = _Contents_Functions.GetContentsXML(cn)
        ' The oldest pending comments come first.
        Dim cmd As New SqlCeCommand("Select * from [_Comments] where [status] = 'Pending' order by [created date]", cn)
        Dim dr As SqlCeDataReader = cmd.ExecuteReader()
        While dr.Read
            ' Concatenating with an empty string turns a null pageid into an empty string.
            Dim sPageID As String = "" & dr("pageid")
            Dim sPageName As String = _Contents_Functions.GetXMLPageName(sPageID, sContentsXML)
            ' A page that is missing from the contents still gets a link, labelled with its ID.
            If sPageName = "" Then sPageName = sPageID
            sHTML = sHTML & "<div><a href=""../" & sProjectName & "/default.aspx?pageid=" & Server.UrlEncode(sPageID) & """ target=""_top"">" & Server.HtmlEncode(sPageName) & "</a> "
            sHTML = sHTML & Server.HtmlEncode("" & dr("fullname")) & ": " & dr("comment") & "</div>"
        End While
        dr.Close()
        cmd.Dispose()
        cn.Close()

        ' sHTML is still empty only when the reader returned no rows.
        If sHTML = "" Then sHTML = "No pending comments found."
        divReport.InnerHtml = sHTML
    End Sub

End Class
