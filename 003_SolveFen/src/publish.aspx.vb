Imports System.IO
Imports System.Web
Imports System.Web.HttpContext
''' <summary>
''' A publishing page that checks access, lists what a project has already published, and sends the
''' user on to the page that does the chosen kind of publishing. Page_Load builds the project folder
''' path, confirms the session is still populated and holds the project's publish permission, then
''' lists an existing PDF manual and static help folders. The three button handlers read form
''' choices and the session's current page ID, and redirect to publish_pdf.aspx or
''' publish_static.aspx with those choices in the query string. All session keys are prefixed with
''' the project name, so one session can hold flags for several projects.
''' </summary>
Public Class publish
Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim strProjectName As String = Request.QueryString("projectname")
        Dim strProjectPath As String = _Misc.GetProjectsPath(Request)
        Dim strPath As String = strProjectPath & strProjectName & "\"
        ' A missing or empty projectname ends the request with a refusal and hides the whole form,
        ' even though the path has already been built.
        If strProjectName = "" Then Response.Write("You do not have permission to view this form.") : tblwrapper.Style("display") = "none" : Exit Sub
        ' Fewer than five session entries is taken to mean the session was lost, so the browser is
        ' asked to reload the session and then return to this page for the same project.
        If Session.Contents.Count < 5 Then
            Dim sScript As String = "<SCRIPT type='text/javascript'>"
            sScript += "ReloadSessionandPage(""" & HttpUtility.JavaScriptStringEncode(strProjectName) & """, """ & HttpUtility.JavaScriptStringEncode("../_engine/publish.aspx?projectname=" & strProjectName) & """);"
            sScript += "</Script>"
            ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", sScript)
            'IMPORTANT - Hides form when program redirects for re-authentication, this prevents double questions
            tblwrapper.Style("display") = "none"
            Exit Sub
        End If
        ' The permission flag is compared in upper case, so "true" or "True" pass, and an absent
        ' flag becomes an empty string and is refused.
        If UCase(Session(strProjectName & "_perm_publish")) <> "TRUE" Then Response.Write("You do not have permission to view this form.") : tblwrapper.Style("display") = "none" : Exit Sub
        Dim strOptions_PDF As String = ""
        ' The link goes up one level from this page into the project folder, matching the
        ' docs\manual.pdf file that was checked on disk.
        If IO.File.Exists(strPath & "docs\manual.pdf") Then strOptions_PDF += "<a class=""greylink"" href=""../" & strProjectName & "/docs/manual.pdf"" target=""_blank"" title=""Open Previously Published PDF Manual"">Open PDF Manual</a>"
        divPDFOptions.InnerHtml = strOptions_PDF
        'Previously Published Static Help
        Dim ioDir As New DirectoryInfo(strPath) : Dim strOptions As String
        Dim ioInfo As DirectoryInfo
        For Each ioInfo In ioDir.GetDirectories()
            ' A subfolder counts as a published help system only if it holds both default.htm and
            ' AppStyles.css, and the _TEMP_PUBLISHPDF folder is always skipped.
            If IO.File.Exists(strPath & ioInfo.Name & "\default.htm") And IO.File.Exists(strPath & ioInfo.Name & "\AppStyles.css") And UCase(ioInfo.Name) <> "_TEMP_PUBLISHPDF" Then
                ' The folder name is JavaScript-encoded and then attribute-encoded because it sits
                ' in a script string inside an onclick attribute, while the href uses URL
                ' escaping.
                strOptions += "<img src=""images/publish_delete.gif"" alt=""Delete This Folder"" style=""cursor:pointer"" hspace=""3"" onclick=""DeletePublishFolder('" & strProjectName & "','" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(ioInfo.Name)) & "')""><a class=""greylink"" href=""../" & strProjectName & "/" & Uri.EscapeDataString(ioInfo.Name) & "/default.htm"" target=""_blank"" title=""Open " & HttpUtility.HtmlAttributeEncode(ioInfo.Name) & " Static Help System"">" & HttpUtility.HtmlEncode(ioInfo.Name) & "</a><br>"
            End If
        Next
        ' strOptions starts as Nothing, which VB treats as equal to "", so the heading is added
        ' only when at least one folder matched.
        If strOptions <> "" Then divStaticOptions.InnerHtml = "Previously Published:<br>" & strOptions
        'Disable Features not available in LITE Edition
        If UCase(Session("appedition")) = "LITE EDITION" Then
            trPublishPDF.Style("display") = "none"
        End If
        'Populate form fields with most recently used options.
        If Page.IsPostBack = False Then
            ' When the stored help format is FLAT, the second entry of the format list is
            ' preselected.
            If UCase(Session(strProjectName & "_prop_helpformat")) = "FLAT" Then
                lstHelpFormat.SelectedIndex = 1
            End If
            chkPublishSelected.Attributes("title") = "Selected Node: " & Session(strProjectName & "_CurrentPageID")
            chkPublishSelected_PDF.Attributes("title") = "Selected Node: " & Session(strProjectName & "_CurrentPageID")
            txtPDFTitle.Value = strProjectName
        End If
    End Sub

    Protected Sub btnPublishPDF_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPublishPDF.Click
        Dim strProjectName As String = Request.QueryString("projectname")
        Dim strFilterPageID As String
        ' If the box is unchecked the filter stays Nothing, so FilterPageID is sent empty.
        If chkPublishSelected_PDF.Checked = True Then strFilterPageID = Session(strProjectName & "_CurrentPageID")
        ' The checkbox value goes into the query string as True or False.
        Response.Redirect("publish_pdf.aspx?projectname=" & strProjectName & "&type=PDF" _
                          & "&FilterPageID=" & strFilterPageID _
                          & "&pdftitle=" & HttpUtility.UrlEncode(txtPDFTitle.Value) _
                          & "&topicnewpage=" & chkTopicOnNewPage.Checked)
    End Sub

    Protected Sub btnPublishStatic_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPublishStatic.Click
        Dim strProjectName As String = Request.QueryString("projectname")
        Dim strPublishFolder As String = txtPublishFolder.Text
        Dim strFormat As String = lstHelpFormat.Items(lstHelpFormat.SelectedIndex).Text
        Dim strFilterPageID As String
        If chkPublishSelected.Checked = True Then strFilterPageID = Session(strProjectName & "_CurrentPageID")
        ' The Single HTML File format goes to the PDF publishing page with its own type, and every
        ' other format goes to the static publisher with the list entry's text as the format.
        If UCase(strFormat) = "SINGLE HTML FILE" Then
            Response.Redirect("publish_pdf.aspx?projectname=" & strProjectName & "&type=SingleHTMLFile" _
                              & "&FilterPageID=" & strFilterPageID _
                              & "&publishfolder=" & HttpUtility.UrlEncode(strPublishFolder))
        Else
            Response.Redirect("publish_static.aspx?projectname=" & strProjectName _
                              & "&FilterPageID=" & strFilterPageID _
                              & "&publishfolder=" & HttpUtility.UrlEncode(strPublishFolder) _
                              & "&format=" & strFormat)
        End If
    End Sub

    Protected Sub btnPublishWord_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPublishWord.Click
        Dim strFilterPageID As String = ""
        Dim strProjectName As String = Request.QueryString("projectname")
        ' The Word export uses the same current-page filter as the other buttons, with its own
        ' checkbox.
        If chkPublishSelected_Word.Checked = True Then strFilterPageID = Session(strProjectName & "_CurrentPageID")
        Response.Redirect("publish_pdf.aspx?projectname=" & strProjectName & "&type=Word" _
                          & "&FilterPageID=" & strFilterPageID)
    End Sub
End Class
