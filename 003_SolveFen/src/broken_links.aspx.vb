Imports System.Data.SqlServerCe
Imports System.Net

Public Class Broken_Links
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Dim sProjectName As String = Request.QueryString("projectname")

        ' When _Misc.CanViewForm returns False the handler stops before any report output is
        ' written.
        If _Misc.CanViewForm("tools", sProjectName, Response, Session) = False Then
            Exit Sub
        End If

        ' The report is streamed straight into the response, so it is built only on the first
        ' request and not on postbacks.
        If Not Page.IsPostBack Then
            DisplayReport(sProjectName)
        End If
    End Sub


    ''' <summary>
    ''' DisplayReport writes the heading and flushes it, so the browser shows it while the slower
    ''' link checks run. It then opens the project's SQL Server Compact database and hands the open
    ''' connection to BrokenPageLinks.
    ''' </summary>
    Public Sub DisplayReport(ByVal sProjectName As String)

        Dim sHTML As String = ""

        sHTML = sHTML & "<img src=""images/BrokenLink.png"" class=""ReportHeadingImage""/>"
        sHTML = sHTML & "<div id=""divBacktoReports"" runat=""server"" class=""BacktoReportsLink""><a href='../../" & Server.HtmlEncode(sProjectName) & "/page.aspx?pageid=reports'>Back to Reports</a></div>"
        sHTML = sHTML & "<span class=""ReportHeading"">Broken Links</span><br />"

        sHTML = sHTML & "<span class=""ReportDesc"">The following pages contain broken image or page links. Click a page to load it.</span><br/><br/><br/>"

        Response.Write(sHTML)
        Response.Flush()


        ' A missing name, a name with characters that are invalid in a file name (such as a path
        ' separator), or a name made only of dots (such as "..") ends the report after the
        ' heading. This keeps the database path below inside a direct child folder of the
        ' application root.
        If sProjectName Is Nothing OrElse sProjectName.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 OrElse sProjectName.Trim("."c) = "" Then
            Exit Sub
        End If

        Dim ApplicationPath As String = Request.PhysicalApplicationPath
        Dim ProjectPath As String = ApplicationPath & sProjectName & "\"

        Dim csb As New SqlCeConnectionStringBuilder()
        csb.DataSource = ProjectPath & "data\project.sdf"

        Dim cn As SqlCeConnection = New SqlCeConnection(csb.ConnectionString)

        ' The connection is closed in Finally even if a query or a link check throws.
        cn.Open()
        Try
            BrokenPageLinks(sProjectName, cn)
        Finally
            cn.Close()
        End Try



    End Sub


    ''' <summary>
    ''' BrokenPageLinks selects only pages whose HTML contains "href=" or "&lt;a". Each row goes to
    ''' GetBrokenLinks, which writes any broken entries itself and increments iCount by reference.
    ''' </summary>
    Public Sub BrokenPageLinks(ByVal sProjectName As String, ByVal cn As SqlCeConnection)

        Dim iCount As Integer = 0

        Dim sSQL As String = "Select * from [_HelpPages] WHERE [HTML] Like '%href=%' or [HTML] like '%<a%'"

        Dim cmd As SqlCeCommand = New SqlCeCommand(sSQL, cn)
        Dim dr As SqlCeDataReader = Nothing
        Try
        dr = cmd.ExecuteReader()
        Dim sHTML As String
        Dim sPageID As String
        Dim sPageName As String

        Dim sPageLinks As String



        While dr.Read
            sHTML = dr("html")
            sPageID = dr("id")
            sPageName = dr("pagename")

            sPageLinks = sPageLinks & GetBrokenLinks(sProjectName, sHTML, sPageID, sPageName, cn, iCount)
        End While

        Finally
            ' The reader and command are released even if GetBrokenLinks throws partway through
            ' the rows.
            If dr IsNot Nothing Then dr.Close()
            cmd.Dispose()
        End Try

        ' iCount stays 0 when no page yielded a broken link, including when no page matched the
        ' query.
        If iCount = 0 Then
            Response.Write("<span style=""font-size:8pt;font-family:Tahoma;"">No broken links found.</span>")
            Response.Flush()
        Else
            Response.Write("<br/><br/><span style=""font-size:8pt;font-family:Tahoma;"">Done.</span>")
            Response.Flush()
        End If
    End Sub


    ''' <summary>
    ''' GetBrokenLinks finds each "&lt;A" tag, ignoring case, and reads its href through
    ''' _Page.GetTagAttribute. Page-ID links are checked against the contents XML, "#" anchors
    ''' against named anchors in the same HTML, and other links by a web request. Each broken link
    ''' writes one row linking back to the page and adds 1 to iCount.
    ''' </summary>
    Public Function GetBrokenLinks(ByVal sProjectName As String, ByVal sHTML As String, ByVal sPageID As String, ByVal sPageName As String, ByVal cn As SqlCeConnection, ByRef iCount As Integer) As String

        '2011-05-27
        Dim sContentsXML As String = _Contents_Functions.GetContentsXML(cn)

        Response.Write("<link href=""images/Reports.css"" type=""text/css"" rel=""stylesheet""/>")
        Response.Flush()

        ' InStr is 1-based and returns 0 when nothing is found, which ends the While loop.
        Dim iPos As Integer = InStr(sHTML, "<A", CompareMethod.Text)

        While iPos
            Dim sLink As String = _Page.GetTagAttribute(sHTML, iPos, "a", "", "href")

            ' Empty or whitespace-only hrefs are skipped without being reported.
            If Trim(sLink) = "" Then
                'Do Nothing
            ElseIf UCase(Left(sLink, 20)) = "DEFAULT.ASPX?PAGEID=" Then

                '2011-05-27
                Dim sPageIDOnly As String = Mid(sLink, 21)

                ' Mid from position 21 keeps what follows the 20-character prefix, and the ID is
                ' then cut at the first "&", so "default.aspx?pageid=intro&x=1" yields "intro".
                If InStr(sPageIDOnly, "&") > 0 Then
                    sPageIDOnly = Mid(sPageIDOnly, 1, InStr(sPageIDOnly, "&") - 1)
                End If

                ' The ID counts as valid only if the contents XML contains the exact text
                ' Value="intro"; this match is case-sensitive.
                If InStr(sContentsXML, "Value=""" & sPageIDOnly & """") = 0 Then
                    Response.Write("<div class=""BrokenLinkPage""><a href=""../../" & Server.HtmlEncode(sProjectName) & "/page.aspx?pageid=" & Server.HtmlEncode(sPageID) & """>" & Server.HtmlEncode(sPageName) & "</a></div><div class=""BrokenLinkURL"">" & Server.HtmlEncode(sLink) & "</div><br/>")
                    Response.Flush()
                    iCount = iCount + 1
                End If

            ElseIf Left(sLink, 1) = "#" Then

                ' For "#top" the check looks for the literal tag <a name="top"> in the same page,
                ' ignoring case, so an anchor written with extra attributes or other quotes does
                ' not match.
                If InStr(sHTML, "<a name=""" & Microsoft.VisualBasic.Right(sLink, Len(sLink) - 1) & """>", CompareMethod.Text) = 0 Then
                    Response.Write("<div class=""BrokenLinkPage""><a href=""../../" & Server.HtmlEncode(sProjectName) & "/page.aspx?pageid=" & Server.HtmlEncode(sPageID) & """>" & Server.HtmlEncode(sPageName) & "</a></div><div class=""BrokenLinkURL"">" & Server.HtmlEncode(sLink) & "</div><br/>")
                    Response.Flush()
                    iCount = iCount + 1
                End If
            Else

                ' Links start as candidates for a web request; bracketed values such as "[x]" and
                ' mailto: links are excluded from the request but still pass through the
                ' relative-URL rewrite below.
                Dim bIsDroplink As Boolean = True

                If Left(sLink, 1) = "[" And Right(sLink, 1) = "]" Then
                    bIsDroplink = False
                End If

                If UCase(Microsoft.VisualBasic.Left(sLink, 7)) = "MAILTO:" Then
                    bIsDroplink = False
                End If

                ' Anything not starting with "http" or "www" is taken as relative to the project
                ' folder. For a request under ".../app/_engine/..." and project "p", "a.htm"
                ' becomes ".../app/p/a.htm". If "/_engine" is absent, LastIndexOf gives -1, the
                ' base is empty and the link becomes "p/a.htm".
                If UCase(Microsoft.VisualBasic.Left(sLink, 4)) <> "HTTP" And UCase(Microsoft.VisualBasic.Left(sLink, 3)) <> "WWW" Then

                    Dim sBaseUrl As String = Request.Url.AbsoluteUri.Substring(0, Request.Url.AbsoluteUri.LastIndexOf("/_engine") + 1)

                    sBaseUrl = sBaseUrl & sProjectName & "/"

                    sLink = sBaseUrl & sLink

                End If

                If bIsDroplink Then
                    If BrokenLink(sLink) Then
                        Response.Write("<div class=""BrokenLinkPage""><a href=""../../" & Server.HtmlEncode(sProjectName) & "/page.aspx?pageid=" & Server.HtmlEncode(sPageID) & """>" & Server.HtmlEncode(sPageName) & "</a></div><div class=""BrokenLinkURL"">" & Server.HtmlEncode(sLink) & "</div><br/>")
                        Response.Flush()
                        iCount = iCount + 1
                    End If
                End If
            End If

            ' Searching again from iPos + 1 moves past the current tag, so the same "<A" is not
            ' found twice.
            iPos = InStr(iPos + 1, sHTML, "<A", CompareMethod.Text)
        End While
    End Function

    ''' <summary>
    ''' BrokenLink requests sUrl and reports the link as broken whenever creating or completing the
    ''' request throws; any response obtained without an exception counts as working.
    ''' </summary>
    Public Function BrokenLink(ByVal sUrl As String) As String
        Try
            Dim oRequest As HttpWebRequest
            oRequest = DirectCast(WebRequest.Create(sUrl), HttpWebRequest)

            Dim oResponse As HttpWebResponse
            oResponse = DirectCast(oRequest.GetResponse(), HttpWebResponse)
            oResponse.Close()

            Return False
        Catch ex As WebException
            ' A WebException for an HTTP error status carries the error response, which is closed
            ' here to release the connection.
            If ex.Response IsNot Nothing Then ex.Response.Close()
            Return True
        Catch ex As Exception
            Return True
        End Try
    End Function
End Class
