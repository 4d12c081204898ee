Imports System.Data.SqlServerCe
Imports Telerik.Web.UI
Imports System.IO
Imports Telerik.Web.UI.ContextMenuItemSessionStateMode
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web

Public Class page
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The page ID comes from the posted form or the query string. With no ID, a message is shown.
    ''' If the session looks expired, a client script restores it and reloads the page. Otherwise
    ''' the page is rendered from the project database with the session's skin stylesheet.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim strscriptname As String = ""
        Dim strpagecontents As String

        'get project name
        Dim strprojectpath As String = ProjPath(Request)
        Dim strprojectname As String = ProjName(strprojectpath)

        'get page ID
        Dim strpageid As String = Request.Form("pageid")
        ' A posted pageid takes precedence over one in the URL.
        If strpageid = "" Then
            strpageid = Request.QueryString("pageid")
        End If

        If strpageid = "" Then
            body.InnerHtml = "<br/><br/><br/>Page ID not specified"
        Else
            'check if session varibles exists
            If Session.Contents.Count = 0 And Request.QueryString("NoHighlight") = "" Then
                strscriptname = "<SCRIPT type='text/javascript'>"

                'reload the session and the page
                strscriptname = strscriptname + "ReloadSessionandPage(""" & HttpUtility.JavaScriptStringEncode(strprojectname) & """,""page.aspx?pageid=" & HttpUtility.JavaScriptStringEncode(strpageid) & """);"

                ' If the request was a save post, the record was not stored. The script warns the
                ' user and steps back so they can resubmit.
                If UCase(Request.Form("txtdatasetaction")) = "SAVE" Then
                    strscriptname = strscriptname + "alert('The record was not saved because your session timed out. Please click the save button again.');"
                    strscriptname = strscriptname + "history.back();"
                End If

                strscriptname = strscriptname + "</Script>"
                ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", strscriptname)
            Else
                'open project
                Dim projconn As New SqlCeConnection("Data Source = " & strprojectpath & "data\project.sdf")
                projconn.Open()
                Try

                'get the page contents
                Dim strcustomStyleSheet As String = ""

                ' Get skin specified in url
                If Request.QueryString("skin") <> "" Then
                    ' A skin in the URL is remembered per project in the session, so later
                    ' requests without it keep the same skin.
                    Session(strprojectname + "_skin") = Request.QueryString("skin")
                End If

                ' If the files exists then add it to the head section of the page
                If System.IO.File.Exists(strprojectpath + "style_" & Session(strprojectname + "_skin") & ".css") Then
                    Header.Controls.Add(New LiteralControl("<link id=""linkskinstyles"" href=""style_" & HttpUtility.HtmlAttributeEncode(CStr(Session(strprojectname + "_skin"))) & ".css"" rel=""StyleSheet"" type=""text/css""/>"))
                End If

                ' The live HTML is built while the connection is open, and the connection is
                ' closed in the Finally after rendering.
                strpagecontents = _Page.GetPage_Live(strprojectname, strprojectpath, _
                                                      strpageid, strcustomStyleSheet, "frames", _
                                                      Request, Response, Session, Application, projconn, Me.Server)

                'add html to header
                _Page.AddHeaderContent(strpagecontents, Header)
                'load the page
                body.InnerHtml = strpagecontents
                Finally
                'close DB
                projconn.Close()
                End Try
            End If
        End If
    End Sub
End Class
