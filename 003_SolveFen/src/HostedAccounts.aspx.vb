' Admin page that lists hosted accounts from the site's Application.sdf database with a computed
' billing or trial status, lets the admin switch the session into a selected account, and purges
' accounts that no project folder refers to. Page_Load rejects any session whose hosted account is
' not ADMIN; otherwise it fills the grid through ShowAccounts. DeleteEmptyAccounts reads each
' project's hosted account through GetHostedProjectEmail, deletes unmatched account rows, then
' calls ShowAccounts again. ShowProjects overwrites Session("hosted_account"), so the admin check
' on this page fails afterwards unless ADMIN was the account picked.
Imports System.Data
Imports System.Data.SqlServerCe

Public Class HostedAccounts
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Make sure this is being called from an admin account
        If UCase(Session("hosted_account")) <> "ADMIN" Then
            ' Replacing the form's whole content and returning means no grid is loaded for other
            ' accounts.
            form1.InnerHtml = "Access Denied."
            Return
        End If

        ShowAccounts()
    End Sub

    Public Sub ShowAccounts()
        Dim sQuery, sPath, sStatus As String
        Dim oCn As SqlCeConnection = Nothing
        Dim ocout As SqlCeCommand
        Dim oDtr As SqlCeDataReader
        Dim sProjectName(4), sMessage, sAccountName, sEdition As String
        Dim sTrialStart As Date
        Dim sFullname, sCompany, sColor, sCode As String
        Dim iTrialDays As Integer
        Dim odt As New DataTable
        Dim ods As New DataSet

        ' connect to projects database
        sPath = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        ' The database sits in a config folder beside the requested page: for
        ' C:\site\HostedAccounts.aspx the path becomes C:\site\ and the file
        ' C:\site\config\Application.sdf.
        oCn = New SqlCeConnection("Data Source = " & sPath & "config\Application.sdf")
        oCn.Open()

        ' query projects by account
        sQuery = "Select * from [_Accounts] order by [AccountName]"

        ' Column order must match the array built for each row below: account, status, fullname,
        ' company.
        odt.Columns.Add("account")
        odt.Columns.Add("status")
        odt.Columns.Add("fullname")
        odt.Columns.Add("company")

        ocout = New SqlCeCommand(sQuery, oCn)
        oDtr = ocout.ExecuteReader()
        While oDtr.Read
            ' Concatenating with "" turns a DBNull column into an empty string instead of failing.
            sAccountName = "" & oDtr("accountname")
            sFullname = "" & oDtr("full name")
            sCompany = "" & oDtr("company")
            sCode = "" & oDtr("code")
            sEdition = "" & oDtr("hosted edition")

            ' convert to days left
            If IsDBNull(oDtr("hosted trial start")) Then
                ' A missing start date counts as starting now, which yields the full 15 trial
                ' days.
                sTrialStart = Now
            Else
                sTrialStart = oDtr("hosted trial start")
            End If

            ' Precedence is a FREE code first, then any other code shown as paid with the code in
            ' a tooltip, and only accounts without a code get a trial countdown.
            If UCase(sCode) = "FREE" Then
                sStatus = "<span>" & sEdition & " (Free)</span>"
            Else
                If sCode <> "" Then
                    sStatus = "<span title=""PayPal Code:" + sCode + """>" + sEdition + "</span>"
                Else
                    ' DateDiff counts day boundaries crossed: a trial started 3 days ago gives 12,
                    ' one started 20 days ago gives -5.
                    iTrialDays = 15 - DateDiff(DateInterval.Day, sTrialStart, Now) ' trials end after 15 days
                    ' A start date later than now makes the difference negative and the result
                    ' above 15, so it is clamped.
                    If iTrialDays > 15 Then iTrialDays = 15 ' correct issue with time zone
                    ' Zero days left counts as expired.
                    If iTrialDays > 0 Then
                        sStatus = "<span style=""color:#65bb61"">Trial " & iTrialDays & " days left</span>"
                    Else
                        ' Expired up to 5 days (0 to -5) shows red; -6 or lower shows orange.
                        If iTrialDays < -5 Then
                            sColor = "orange"
                        Else
                            sColor = "#bf4343"
                        End If
                        sStatus = "<span style=""color:" & sColor & """>Expired " & iTrialDays & " days</span>"
                    End If
                End If
            End If

            sProjectName = {sAccountName, sStatus, sFullname, sCompany}
            odt.Rows.Add(sProjectName)
        End While
        ods.Tables.Add(odt)

        grid_accounts.DataSource = ods

        oDtr.Close()
        oDtr = Nothing
        ocout.Dispose()
        ocout = Nothing
        oCn.Close()
    End Sub

    Public Sub ShowProjects()
        Dim sAccount As String

        ' make sure an account is selected
        If grid_accounts.SelectedItems.Count = 0 Then Return

        ' Takes the account name from the third cell of the first selected row, so it depends on
        ' the grid's column layout.
        sAccount = grid_accounts.SelectedItems.Item(0).Cells(2).Text ' AccountName
        If sAccount = "" Then
            divMessage.InnerHtml = "Please select an account."
            Return
        End If
        ' Switching the session account makes the rest of the site act as that account after the
        ' redirect.
        Session("hosted_account") = sAccount
        Response.Redirect("default.aspx")
    End Sub

    Public Sub DeleteEmptyAccounts()
        Dim sDBPath, sQuery As String
        Dim oCn As SqlCeConnection = Nothing
        Dim ocout As SqlCeCommand
        Dim oDtr As SqlCeDataReader
        ' These arrays are filled from index 1; index 0 stays unused, so UBound of 0 means the
        ' list is empty.
        Dim sProjDirs(0), sAccounts(0), sAccountName, sProjEmail As String
        Dim oDir As System.IO.DirectoryInfo
        Dim sProjectsPath As String
        Dim sProjectName As String
        Dim j As Integer
        Dim bFound As Boolean
        Dim sMessage As String

        ' get list of project accounts
        sDBPath = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        sProjectsPath = _Misc.GetProjectsPath(Request)

        ' connect to projects database
        oCn = New SqlCeConnection("Data Source = " & sDBPath & "config\Application.sdf")
        oCn.Open()

        ' enumerate projects directories
        oDir = New System.IO.DirectoryInfo(sProjectsPath)
        For Each dirProj As System.IO.DirectoryInfo In oDir.GetDirectories
            sProjectName = dirProj.Name

            ' skip template projects
            If UCase(Left(sProjectName, 9)) <> "TEMPLATE_" And System.IO.File.Exists(sProjectsPath & sProjectName & "\data\project.sdf") Then
                sProjEmail = GetHostedProjectEmail(sProjectsPath & sProjectName & "\")
                ' One unreadable project aborts the whole run before any delete, so an account
                ' cannot be removed just because its project failed to open.
                If sProjEmail = "~Error~" Then
                    oCn.Close()
                    divMessage.InnerHtml = "<br/><br/>Unable to read project " & sProjectName & ". No accounts were deleted.<br/>"
                    Return
                End If
                ' Projects without a Hosted Account property add nothing to the list.
                If sProjEmail <> "" Then
                    j = UBound(sProjDirs) + 1
                    ReDim Preserve sProjDirs(j)
                    sProjDirs(j) = sProjEmail
                End If
            End If
        Next

        ' query projects by account
        sQuery = "Select * from [_Accounts]"
        ocout = New SqlCeCommand(sQuery, oCn)
        oDtr = ocout.ExecuteReader()
        While oDtr.Read
            sAccountName = "" & oDtr("accountname")

            bFound = False
            ' Matching ignores case and starts at 1 to skip the unused slot.
            For j = 1 To UBound(sProjDirs)
                If UCase(sAccountName) = UCase(sProjDirs(j)) Then
                    bFound = True
                End If
            Next

            ' The ADMIN account is kept even when no project refers to it.
            If Not bFound And UCase(sAccountName) <> "ADMIN" Then
                j = UBound(sAccounts) + 1
                ReDim Preserve sAccounts(j)
                sAccounts(j) = sAccountName
            End If
        End While
        oDtr.Close()
        ocout.Dispose()

        If UBound(sAccounts) = 0 Then
            sMessage += "<br/><br/>No empty accounts found.<br/>"
        Else
            sMessage += "<br/><br/>The following accounts were deleted:<br/>"
            For j = 1 To UBound(sAccounts)
                sQuery = "Delete from [_Accounts] where [AccountName]=@AccountName"
                ocout = New SqlCeCommand(sQuery, oCn)
                ' The name goes in as a parameter, so quotes in account names do not break the
                ' statement.
                ocout.Parameters.AddWithValue("@AccountName", sAccounts(j))
                ocout.ExecuteNonQuery()
                ocout.Dispose()
                sMessage += sAccounts(j) + "<br/>"
            Next
        End If

        oDtr = Nothing
        ocout.Dispose()
        ocout = Nothing
        oCn.Close()

        divMessage.InnerHtml = sMessage

        ' Reloads the grid so deleted accounts disappear from the list.
        ShowAccounts()
    End Sub

    ''' <summary>
    ''' Returns the Hosted Account property of the project database at sProjectPath, "" when the
    ''' property is absent, or the sentinel "~Error~" when any step fails, which DeleteEmptyAccounts
    ''' checks to abort.
    ''' </summary>
    Public Function GetHostedProjectEmail(sProjectPath As String) As String
        Dim oCn As SqlCeConnection
        Dim ocout As SqlCeCommand
        Dim odtr As SqlCeDataReader
        Dim sQuery As String

        ' The result stays "" when the project has no hosted account property.
        GetHostedProjectEmail = ""

        ' get the project email associated with this hosted project
        On Error GoTo bad
        oCn = New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        oCn.Open()

        sQuery = "Select * from [_Properties] where [property] = 'Hosted Account'"

        ocout = New SqlCeCommand(sQuery, oCn)
        odtr = ocout.ExecuteReader
        If odtr.Read Then
            ' Only the first matching property row is used.
            GetHostedProjectEmail = "" & odtr("value") ' project email
        End If

        odtr.Close()
        ocout.Dispose()
        ocout = Nothing
        oCn.Close()
        ' Returning here keeps the success path from falling through into the error handler.
        Return GetHostedProjectEmail
bad:
        ' Each object is checked because the failure may happen before it was created.
        If odtr IsNot Nothing Then odtr.Close()
        If ocout IsNot Nothing Then ocout.Dispose()
        If oCn IsNot Nothing Then oCn.Close()
        Return "~Error~"
    End Function

    Private Sub btnClearEmptyAccounts_Click(sender As Object, e As EventArgs) Handles btnClearEmptyAccounts.Click
        DeleteEmptyAccounts()
    End Sub

    Private Sub btnShowAccountProjects_Click(sender As Object, e As EventArgs) Handles btnShowAccountProjects.Click
        ShowProjects()
    End Sub
End Class
