Partial Public Class MobilePreview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds two links from the query string. The iframe previews the project's default page as
    ''' the public user with the mobile skin, while the close element returns to that page with the
    ''' caller's own skin and username.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'get project name
        Dim strprojectname As String = Request.QueryString("projectname")
        Dim strcurrentskin As String = Request.QueryString("skin")
        Dim strusername As String = Request.QueryString("username")

        'set iframe location
        frame1.Attributes("src") = "../" & strprojectname & "/default.aspx?username=public&skin=mobile"
        ' Each value is JavaScript-encoded because it sits inside a single-quoted literal in the
        ' onclick handler, and '_self' replaces this page.
        divClose.Attributes("onclick") = "window.open('../" & System.Web.HttpUtility.JavaScriptStringEncode(strprojectname) & "/default.aspx?skin=" & System.Web.HttpUtility.JavaScriptStringEncode(strcurrentskin) & "&username=" & System.Web.HttpUtility.JavaScriptStringEncode(strusername) & "','_self')"
    End Sub
End Class
