Imports System.Data
Imports System.Data.SqlServerCe

Public Class ActivityLogSettings
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' An initial GET renders the stored settings, and any postback saves them and redirects away,
    ''' so this page has no postback that only re-renders.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Page.IsPostBack = False Then
            LoadSettings()
        Else
            SaveSettings()
        End If
    End Sub

    ''' <summary>
    ''' Returns 35 event names at indices 0 to 34. Each name is the [field] key in [_ListItems] and
    ''' the suffix of the posted form fields "Log_" and "Email_", so LoadSettings and SaveSettings
    ''' must use the same list. Renaming an entry makes its stored setting load as unchecked and
    ''' blank until the next save.
    ''' </summary>
    Function GetEventArray() As Array
        Dim EventArray(34) As String

        EventArray(0) = "View Page"
        EventArray(1) = "View Index"
        EventArray(2) = "Publish Draft"
        EventArray(3) = "Delete Draft"
        EventArray(4) = "Add Page"
        EventArray(5) = "Save Page"
        EventArray(6) = "Delete Page"
        EventArray(7) = "Search"
        EventArray(8) = "Rename Pageid"
        EventArray(9) = "Download Skin"
        EventArray(10) = "Edit Skin"
        EventArray(11) = "Delete Skin"
        EventArray(12) = "Copy Skin"
        EventArray(13) = "Rename Skin"
        EventArray(14) = "Edit Page Template"
        EventArray(15) = "Add Page Template"
        EventArray(16) = "Delete Page Template"
        EventArray(17) = "Edit Variable"
        EventArray(18) = "Add Variable"
        EventArray(19) = "Delete Variable"
        EventArray(20) = "login"
        EventArray(21) = "Create Backup"
        EventArray(22) = "Change Properties"
        EventArray(23) = "Add Security Group"
        EventArray(24) = "Edit Security Group"
        EventArray(25) = "Delete Security Group"
        EventArray(26) = "Edit Stylesheet"
        EventArray(27) = "Edit Translations"
        EventArray(28) = "Add User"
        EventArray(29) = "Edit User"
        EventArray(30) = "Delete User"
        EventArray(31) = "Rate Page"
        EventArray(32) = "Publish"
        EventArray(33) = "Reset Page Views"
        EventArray(34) = "Add Comment"

        Return EventArray
    End Function

    ''' <summary>
    ''' Both paths are resolved to absolute form and given one trailing separator before they are
    ''' compared. For example, a project name of "..\other" resolves outside the projects folder and
    ''' raises HTTP 400. An empty name resolves to the base itself and passes. The returned path is
    ''' the unnormalised concatenation plus a backslash.
    ''' </summary>
    Private Function GetProjectPath(ByVal sProjectsPath As String, ByVal sProjectName As String) As String
        Dim sBase As String = IO.Path.GetFullPath(If(sProjectsPath = "", ".", sProjectsPath)).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Dim sFull As String = IO.Path.GetFullPath(If(sProjectsPath & sProjectName = "", ".", sProjectsPath & sProjectName)).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        If Not sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then
            Throw New System.Web.HttpException(400, "Invalid project name.")
        End If
        Return sProjectsPath & sProjectName & "\"
    End Function

    ''' <summary>
    ''' Builds one table row per event from the stored [_ListItems] rows, fills the sender address
    ''' box, and points the back link to the reports page.
    ''' </summary>
    Public Sub LoadSettings()
        'Get settings for project        
        Dim sProjectName As String
        sProjectName = Request.QueryString("projectname")

        Dim sProjectPath As String
        Dim sProjectsPath As String
        sProjectsPath = _Misc.GetProjectsPath(Request)
        sProjectPath = GetProjectPath(sProjectsPath, sProjectName)

        Dim EventArray() As String
        EventArray = GetEventArray()

        'SQL Server CE connection (sdf)
        Dim oConn As New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        oConn.Open()
        Try

        Dim oCmd As SqlCeCommand
        Dim oRs As SqlCeDataReader

        Dim html As String
        Dim sEnabled As String
        Dim sEmail As String

        html = "<table cellpadding=""0"" cellspacing=""0"" style=""width:100%"">"

        Dim x As Integer
        For x = 0 To UBound(EventArray)
            Dim sSQL As String
            ' The event name is spliced into the SQL text. The names come only from GetEventArray,
            ' and "Rename Pageid" and "Add Comment" contain no quote characters.
            sSQL = "Select * from [_ListItems] where dataset='_ActivityLog' and field='" & EventArray(x) & "'"
            oCmd = New SqlCeCommand(sSQL, oConn)
            oRs = oCmd.ExecuteReader
            ' An event with no stored row renders unchecked with an empty address box.
            If oRs.Read Then
                ' A stored value packs the logging flag into its first character and the addresses
                ' after it. For example, "1admin@x" gives a checked box and the address "admin@x".
                If Left(oRs("value"), 1) = "1" Then
                    sEnabled = "checked"
                Else
                    sEnabled = ""
                End If

                sEmail = "" & oRs("value")
                ' Drops the flag character so that only the address part is shown.
                sEmail = Right(sEmail, Len(sEmail) - 1)
            Else
                sEnabled = ""
                sEmail = ""
            End If
            oRs.Close()
            oCmd.Dispose()

            Dim rowHTML As String
            rowHTML = ""
            rowHTML = rowHTML & "<tr>"
            rowHTML = rowHTML & "<td style=""width:180px; border-bottom:1px solid #dddddd; padding:2px"">" & EventArray(x) & "</td>"
            ' An unchecked checkbox is not posted at all. SaveSettings therefore treats a missing
            ' field the same as unchecked.
            rowHTML = rowHTML & "<td style=""width:30px; border-bottom:1px solid #dddddd; ""><input name=""Log_" & EventArray(x) & """ type=""checkbox"" " & sEnabled & " class=""LogCheckbox""/></td>"
            ' HtmlEncode keeps quotes in a stored address from breaking out of the value
            ' attribute.
            rowHTML = rowHTML & "<td style=""border-bottom:1px solid #dddddd; ""><input name=""Email_" & EventArray(x) & """ type=""text"" class=""EmailTextBox"" value=""" & Server.HtmlEncode(sEmail) & """/></td>"
            rowHTML = rowHTML & "</tr>"

            html += rowHTML

        Next


        html += "</table>"

        'Email From
        Dim sSQL2 As String
        ' The sender address lives in the same dataset under the reserved field 'FromEmail', next
        ' to the per-event rows.
        sSQL2 = "Select * from [_ListItems] where dataset='_ActivityLog' and field='FromEmail'"
        oCmd = New SqlCeCommand(sSQL2, oConn)
        oRs = oCmd.ExecuteReader
        If oRs.Read Then
            txtFromEmail.Text = "" & oRs("value")
        End If
        oRs.Close()
        oCmd.Dispose()


        'End Connection
        oConn.Close()

        'Back link
        lnkBacktoReports.HRef = "../" & sProjectName & "/page.aspx?pageid=reports&sys=Activity Log"

        'Return value
        divEvents.InnerHtml = html
        Finally
            oConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the whole '_ActivityLog' dataset. It deletes every existing row, then inserts 35
    ''' event rows plus the FromEmail row.
    ''' </summary>
    Public Sub SaveSettings()
        'Get settings for project 
        Dim sProjectName As String
        sProjectName = Request.QueryString("projectname")

        Dim sProjectPath As String
        Dim sProjectsPath As String
        sProjectsPath = _Misc.GetProjectsPath(Request)
        sProjectPath = GetProjectPath(sProjectsPath, sProjectName)

        Dim EventArray() As String
        EventArray = GetEventArray()

        'SQL Server CE connection (sdf)
        Dim oConn As New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        oConn.Open()
        ' The delete and every insert run in one transaction. If any insert fails, the rollback
        ' restores the previous settings, so none are left half-written.
        Dim oTrans As SqlCeTransaction = oConn.BeginTransaction()
        Try

        Dim sSQL As String
        Dim oCmd As SqlCeCommand
        Dim oRs As SqlCeDataReader

        'Clear current setting
        sSQL = "Delete from [_ListItems] where [Dataset]='_ActivityLog'"
        oCmd = New SqlCeCommand(sSQL, oConn, oTrans)
        oCmd.ExecuteNonQuery()

        Dim x As Integer
        Dim sVal As String

        For x = 0 To UBound(EventArray)
            ' Browsers post "on" for a checked box that has no value attribute. The comparison
            ' ignores case.
            If UCase(Request.Form("Log_" & EventArray(x))) = "ON" Then
                sVal = "1"
            Else
                sVal = "0"
            End If

            ' Forms the packed value that LoadSettings splits: for example, a checked box with the
            ' address "a@b" is stored as "1a@b".
            sVal &= Request.Form("Email_" & EventArray(x))

            sSQL = "INSERT INTO [_ListItems] ([dataset],[Field],[Value]) VALUES ('_ActivityLog', @Field, @Value)"
            oCmd = New SqlCeCommand(sSQL, oConn, oTrans)
            oCmd.Parameters.AddWithValue("@Field", EventArray(x))
            oCmd.Parameters.AddWithValue("@Value", sVal)
            oCmd.ExecuteNonQuery()
            oCmd.Dispose()

        Next

        'FromEmail
        sSQL = "INSERT INTO [_ListItems] ([dataset],[Field],[Value]) VALUES ('_ActivityLog', 'FromEmail', @Value)"
        oCmd = New SqlCeCommand(sSQL, oConn, oTrans)
        oCmd.Parameters.AddWithValue("@Value", "" & txtFromEmail.Text)
        oCmd.ExecuteNonQuery()

        oCmd.Dispose()

        oTrans.Commit()
        oConn.Close()
        Catch
            ' The rethrow keeps the original exception after the rollback, so the redirect below
            ' is skipped on failure.
            oTrans.Rollback()
            Throw
        Finally
            oConn.Close()
        End Try

        ' The redirect happens only after the commit and goes to the same reports page as the back
        ' link.
        Response.Redirect("../" & sProjectName & "/page.aspx?pageid=reports&sys=Activity Log")
    End Sub
End Class
