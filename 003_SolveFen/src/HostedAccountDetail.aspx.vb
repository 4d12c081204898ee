Imports System.Data.SqlServerCe

''' <summary>
''' Lets a user view and edit one row of the _Accounts table in a SQL Server Compact file kept in a
''' config folder beside the page. On first load, ShowAccountDetails picks the account, fills the
''' form and hides the edition and code fields from non-admin users. The save button runs
''' SaveAccountDetails, which updates the row named in divAccountDetailsName. That div is how the
''' account chosen at load time reaches the save step. After saving, a startup script sends the
''' parent window to another page.
''' </summary>
Public Class HostedAccountDetail
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            ShowAccountDetails()
        End If
    End Sub

    Public Sub ShowAccountDetails()
        Dim conn As SqlCeConnection = Nothing
        Dim accountname As String
        ' An account named in the query string is used only when the session account is ADMIN in
        ' any letter case; everyone else sees their own session account.
        If (Request.QueryString("accountname") <> "" And UCase(Session("hosted_account")) = "ADMIN") Then
            accountname = Request.QueryString("accountname")
        Else
            accountname = Session("hosted_account")
            lblAccountEdition.Style("display") = "none"
            lstAccountEdition.Style("display") = "none"
            lblSubscriptionCode.Style("display") = "none"
            txtSubscriptionCode.Style("display") = "none"
        End If
        divAccountDetailsName.InnerText = accountname

        Dim dbPath As String

        ' Cuts the page's physical path after its last backslash: for example,
        ' C:\site\HostedAccountDetail.aspx gives C:\site\, so the database is
        ' C:\site\config\Application.sdf.
        dbPath = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        conn = New SqlCeConnection("Data Source = " & dbPath & "config\Application.sdf")
        conn.Open()

        Dim sql As String
        sql = "Select * from [_Accounts] where AccountName=@accountname"
        Dim sqlcmd As New SqlCeCommand(sql, conn)
        ' A Nothing account name is sent as an empty string.
        sqlcmd.Parameters.AddWithValue("@accountname", If(accountname, ""))
        Dim RStableElements As SqlCeDataReader = sqlcmd.ExecuteReader()

        ' Only the first matching row is read; with no match the form fields keep their initial
        ' values.
        If RStableElements.Read Then
            ' Concatenating with "" turns a DBNull column into an empty string.
            txtFullName.Value = "" & RStableElements("Full Name")
            txtCompany.Value = "" & RStableElements("Company")
            txtSubscriptionCode.Value = "" & RStableElements("code")
            Dim hostedEdition As String
            hostedEdition = "" & RStableElements("hosted edition")
            ' Matching ignores case; if several items match the last one stays selected, and if
            ' none match the selection is unchanged.
            For i As Integer = 0 To lstAccountEdition.Items.Count - 1
                If (UCase(lstAccountEdition.Items(i).Value) = UCase(hostedEdition)) Then
                    lstAccountEdition.SelectedIndex = i
                End If
            Next
        End If
        RStableElements.Close()
        sqlcmd.Dispose()
        conn.Close()
    End Sub

    Private Sub btnSaveAccountDetails_Click(sender As Object, e As EventArgs) Handles btnSaveAccountDetails.Click
        SaveAccountDetails()
    End Sub

    Public Sub SaveAccountDetails()
        Dim conn As SqlCeConnection = Nothing
        Dim sProtectedString As String
        Dim sCompany As String
        Dim dbPath As String

        dbPath = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        conn = New SqlCeConnection("Data Source = " & dbPath & "config\Application.sdf")
        conn.Open()

        Dim sql As String
        Dim sqlCmd As SqlCeCommand
        ' The stored password value is # followed by the result of _Misc.base64Encode on the typed
        ' text. It is only written when the box is not blank.
        sProtectedString = "#" & _Misc.base64Encode(txtPassword.Text)
        Dim txtName = txtFullName.Value
        sCompany = txtCompany.Value
        Dim txtSubCode = txtSubscriptionCode.Value
        sql = "UPDATE [_Accounts] SET "
        sql &= "[full name] = @fullname, "
        ' A blank password box leaves the stored password untouched. Each optional clause carries
        ' its own comma, so the SET list stays valid in every combination.
        If txtPassword.Text <> "" Then
            sql &= "[password] = @password, "
        End If
        sql &= "[company] = @company"
        If UCase(Session("hosted_account")) = "ADMIN" Then
            sql &= ", [hosted edition] = @edition, "
            sql &= "[code] = @code"
        End If
        sql &= " WHERE [accountname]=@accountname"
        sqlCmd = New SqlCeCommand(sql, conn)
        sqlCmd.Parameters.AddWithValue("@fullname", If(txtName, ""))
        ' Parameters are added under the same conditions as their clauses, so every placeholder in
        ' the built SQL has a value.
        If txtPassword.Text <> "" Then
            sqlCmd.Parameters.AddWithValue("@password", sProtectedString)
        End If
        sqlCmd.Parameters.AddWithValue("@company", If(sCompany, ""))
        If UCase(Session("hosted_account")) = "ADMIN" Then
            sqlCmd.Parameters.AddWithValue("@edition", If(lstAccountEdition.Items(lstAccountEdition.SelectedIndex).Value, ""))
            sqlCmd.Parameters.AddWithValue("@code", If(txtSubCode, ""))
        End If
        sqlCmd.Parameters.AddWithValue("@accountname", If(divAccountDetailsName.InnerText, ""))
        sqlCmd.ExecuteNonQuery()
        sqlCmd.Dispose()
        sqlCmd.Dispose()
        sqlCmd = Nothing
        conn.Close()
        Dim sScript As String
        sScript = "<SCRIPT type='text/javascript'>"
        ' The redirect uses the same test as the load step: an admin editing another account
        ' returns to HostedAccounts.aspx, and anyone else goes to default.aspx.
        If (Request.QueryString("accountname") <> "" And UCase(Session("hosted_account")) = "ADMIN") Then
            sScript &= "parent.window.location.href=""HostedAccounts.aspx"";"
        Else
            sScript &= "parent.window.location.href=""default.aspx"";"
        End If
        sScript &= "</Script>"
        ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", sScript)
    End Sub
End Class
