Imports System.Data.SqlServerCe

Public Class Orphaned_Pages
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        Dim sProjectName As String = Request.QueryString("projectname")

        ' When _Misc.CanViewForm returns False, the wrapper table is hidden and nothing is loaded.
        If _Misc.CanViewForm("tools", sProjectName, Response, Session) = False Then
            tblwrapper.Style("display") = "none"
            Exit Sub
        End If

        divBacktoReports.InnerHtml = "<a href='../" & sProjectName & "/page.aspx?pageid=reports'>Back to Reports</a>"

        If Not Page.IsPostBack Then
            DisplayReport(sProjectName)
        End If

    End Sub

    ''' <summary>
    ''' DisplayReport lists every non-template page whose ID does not appear as Value="id" in the
    ''' contents XML. Each one goes into CheckBoxList1 with the page name as text and the ID as
    ''' value, which btnAddtoContents_Click later reads back.
    ''' </summary>
    Public Sub DisplayReport(ByVal sProjectName As String)

        Dim ApplicationPath As String = Request.PhysicalApplicationPath
        Dim ProjectPath As String = ApplicationPath & sProjectName & "\"
        ' When _Page.IsInsideFolder returns False for the joined path, the database is never
        ' opened and nothing is listed.
        If Not _Page.IsInsideFolder(ApplicationPath, ApplicationPath & sProjectName) Then Exit Sub

        Dim cn As SqlCeConnection = New SqlCeConnection("Data Source = " & ProjectPath & "data\project.sdf")
        Dim cmd As SqlCeCommand
        Dim dr As SqlCeDataReader

        cn.Open()

        Dim sContentsXML As String = _Contents_Functions.GetContentsXML(cn)

        Dim arrItems(0) As String

        Dim sSQL As String = "Select * from [_HelpPages]"
        cmd = New SqlCeCommand(sSQL, cn)
        dr = cmd.ExecuteReader()

        Dim sPageID As String
        Dim sPageName As String
        Dim sPageType As String

        While dr.Read
            ' Prefixing "" turns a DBNull column into an empty string instead of failing on
            ' conversion.
            sPageID = "" & dr("id")
            sPageName = "" & dr("pagename")
            sPageType = "" & dr("type")

            If UCase(sPageType) <> "TEMPLATE" Then
                ' The match ignores case here, unlike the page-ID check in the broken-links
                ' report.
                If InStr(sContentsXML, "Value=""" & sPageID & """", CompareMethod.Text) = 0 Then

                    Dim itm As New ListItem

                    itm.Text = sPageName
                    itm.Value = sPageID

                    CheckBoxList1.Items.Add(itm)

                End If
            End If
        End While

        dr.Close()
        cmd.Dispose()

        cn.Close()

        ' With no orphans, the list area is replaced by a message and both action buttons are
        ' hidden.
        If CheckBoxList1.Items.Count = 0 Then
            tdcontent.InnerHtml = "No Orphaned Pages Found..."
            btnSelectAll.Style("display") = "none"
            btnAddtoContents.Style("display") = "none"
        End If
    End Sub

    Protected Sub btnSelectAll_Click(sender As Object, e As System.EventArgs) Handles btnSelectAll.Click

        For x As Integer = CheckBoxList1.Items.Count - 1 To 0 Step -1
            CheckBoxList1.Items(x).Selected = True
        Next
    End Sub

    ''' <summary>
    ''' btnAddtoContents_Click inserts one Node element per checked item into the contents XML,
    ''' saves it back to the "help contents" row, and reloads the parent window at the project's
    ''' default page.
    ''' </summary>
    Protected Sub btnAddtoContents_Click(sender As Object, e As System.EventArgs) Handles btnAddtoContents.Click

        'Add Text for selected files to contents

        Dim sProjectName As String = Request.QueryString("projectname")
        Dim ApplicationPath As String = Request.PhysicalApplicationPath
        Dim ProjectPath As String = ApplicationPath & sProjectName & "\"
        If Not _Page.IsInsideFolder(ApplicationPath, ApplicationPath & sProjectName) Then Exit Sub


        Dim cn As SqlCeConnection = New SqlCeConnection("Data Source = " & ProjectPath & "data\project.sdf")

        cn.Open()

        Dim sContentsXML As String = _Contents_Functions.GetContentsXML(cn)

        ' New nodes go just before the Admin node when it is present, otherwise before the closing
        ' </Tree> tag. iPos is 1-based, hence Insert(iPos - 1, ...).
        Dim iPos As Integer = InStr(sContentsXML, "<Node Text=""Admin"" Value=""=admin=""", CompareMethod.Text)

        If iPos = 0 Then
            iPos = InStr(sContentsXML, "</Tree>", CompareMethod.Text)
        End If

        Dim iCount As Integer

        ' Looping backwards keeps RemoveAt(x) from shifting items not yet visited. Because every
        ' insert uses the same position, the selected items end up in the XML in their list order.
        For x As Integer = CheckBoxList1.Items.Count - 1 To 0 Step -1
            If CheckBoxList1.Items(x).Selected Then
                Dim sID As String = CheckBoxList1.Items(x).Value
                Dim sPageName As String = CheckBoxList1.Items(x).Text
                ' Escape turns &, <, > and quote characters in the page name into XML entities, so
                ' the Text attribute stays well-formed.
                sPageName = System.Security.SecurityElement.Escape(sPageName)

                sContentsXML = sContentsXML.Insert(iPos - 1, "<Node Text=""" & sPageName & """ Value=""" & sID & """ />")

                iCount = iCount + 1

                CheckBoxList1.Items.RemoveAt(x)
            End If
        Next


        Dim sSQL As String = "UPDATE [_Contents] SET [contents xml] = @contentsxml WHERE [name]='help contents'"

        Dim cmd As SqlCeCommand = New SqlCeCommand(sSQL, cn)
        ' The XML is passed as an NText parameter rather than being concatenated into the SQL
        ' text.
        cmd.Parameters.Add("@contentsxml", SqlDbType.NText).Value = sContentsXML
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        cmd = Nothing

        cn.Close()

        Dim sScript As String = "<SCRIPT type='text/javascript'>"

        sScript = sScript & "parent.window.location.href=""../" & sProjectName & "/default.aspx"";"

        sScript = sScript & "</Script>"
        ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", sScript)

    End Sub


End Class
