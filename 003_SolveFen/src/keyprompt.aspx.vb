Imports System
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Net.Mail
Imports System.Web.UI
Imports System.Data.SqlServerCe


Partial Public Class keyprompt
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shows how many of 30 evaluation days remain, counted from Application("Eval_Start") and
    ''' clamped to 0..30, and chooses which form rows are visible.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim nTodaysDate As Date
        Dim nEvaluationStartDate As Date
        Dim n As Integer

        'check what the evaluation date starts at, and calculate remaining days
        If Not IsDate(Application("Eval_Start")) Then
            ' With no valid start date recorded, the full 30 days are shown.
            n = 30
        Else
            nEvaluationStartDate = CDate(Application("Eval_Start"))
            ' A start 12 days ago gives 30 - 12 = 18; a start 45 days ago gives -15, which is
            ' raised to 0; a start in the future gives more than 30, which is capped at 30.
            n = 30 - DateDiff(DateInterval.Day, nEvaluationStartDate, Now)
            If n > 30 Then
                n = 30
            End If
            If n < 0 Then
                n = 0
            End If
        End If


        'if we're expired write it on the form.
        spanDaysRemaining.InnerHtml = n
        ' At zero days, only key entry is left: the edition list and the activation message rows
        ' are hidden.
        If n = 0 Then
            tdMessage.InnerHtml = "<font color=""red"">Your 30-day evaluation has expired.</font> Please enter your activation key or visit <a href=""http://www.vendor.example"" target=""_blank"">http://www.vendor.example</a> for ordering information."
            trEditionList.Style.Item("display") = "none"
            trActivateMessage.Style.Item("display") = "none"
        Else
            ' Runs on every load, including postbacks: with an empty product key box the edition
            ' list is shown, and once a key has been typed and posted, the two secondary key rows
            ' appear instead.
            If txtActivationKey.Value = "" Then
                trEditionList.Style.Item("display") = ""
                trNamedUsersKey.Style.Item("display") = "none"
                trAuthorsKey.Style.Item("display") = "none"
            Else
                trEditionList.Style.Item("display") = "none"
                trNamedUsersKey.Style.Item("display") = ""
                trAuthorsKey.Style.Item("display") = ""
            End If
        End If
    End Sub

    Protected Sub btnActivateNow_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnActivateNow.ServerClick
        Activate()
    End Sub

    ''' <summary>
    ''' Starts evaluation mode: sets session limits of 5 named users and 5 authors, marks the "Help
    ''' System" key as "eval" and stores the chosen edition in the session.
    ''' </summary>
    Sub Evaluate()
        Dim bSuccess As Boolean
        Dim sev As String
        Dim sTitle As String = "Help System"
        Dim s, sPhysPath As String
        Dim cn As SqlCeConnection
        Dim cm As SqlCeCommand
        Dim sProjectName As String = Request.QueryString("projectname")

        Session("MaxNamedUsers") = "5"
        Session("MaxAuthors") = "5"
        Application(sTitle & "_key") = "eval"
        Session("appedition") = lstEvalEdition.Value

        'check when the evaluation started
        sPhysPath = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        ' The start is recorded only when no valid date is held yet, so evaluating again later
        ' keeps the original start instead of restoring 30 days.
        If Not IsDate(Application("Eval_Start")) Then 'Date has not been registered, 
            'write the registersationdate to the application properties file.
            cn = Nothing
            ' sPhysPath is the requested page's folder with a trailing backslash (slashes
            ' normalised, cut after the last one), so the file is config\Application.sdf beside
            ' the page.
            cn = New SqlCeConnection("Data Source = " & sPhysPath & "config\Application.sdf")
            cn.Open()
            'clear the old value
            s = "DELETE from [_ApplicationProperties] where [name] = 'eval start'"
            ' The old 'eval start' row is deleted before inserting, so the table keeps a single
            ' row for that name.
            cm = New SqlCeCommand(s, cn)
            cm.ExecuteNonQuery()
            cm.Dispose()
            'write the new value
            s = "INSERT INTO [_ApplicationProperties] ([name],[value]) " & _
            "SELECT " & _
            "'eval start','" & Now() & "'"
            ' Now() is concatenated as text, so the stored value uses the current culture's date
            ' format.
            cm = New SqlCeCommand(s, cn)
            cm.ExecuteNonQuery()
            cm.Dispose()
            cm = Nothing
            cn.Close()
        End If

        'build a startup script so we can refresh
        s = "<SCRIPT type='text/javascript'>"
        ' With no project in the query string, the parent frame goes to default.aspx; otherwise it
        ' reloads. The registered script runs once the response reaches the browser.
        If sProjectName = "" Then
            s = s & "parent.window.location.href=""default.aspx"";"
        Else
            s = s & "parent.window.location.reload();"
        End If
        s = s & "</Script>"
        ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", s)
    End Sub

    ''' <summary>
    ''' Validates the product key, then each secondary key that was filled in, independently of one
    ''' another. A valid key is stored through WriteKey and in an application value; an invalid one
    ''' puts a red message in its span. Each success message uses sKeyType as it stands after its
    ''' ValidateKey call.
    ''' </summary>
    Sub Activate()
        Dim s, sLicense As String, sPhysPath As String
        sPhysPath = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        Dim sMsg As String, sKeyType As String
        Dim bSuccess As Boolean
        Dim sev As String
        Dim sProjectName As String = Request.QueryString("projectname")
        Dim sKey As String, sKey_Auth As String, sKey_NamedUsers As String


        sKey = txtActivationKey.Value
        sKey_Auth = txtAuthorsKey.Value
        sKey_NamedUsers = txtNamedUsersKey.Value

        ' The spans are cleared first because later, all three being empty is what signals
        ' success.
        spanProductKeyMsg.InnerHtml = ""
        spanNamedUserskeyMsg.InnerHtml = ""
        spanAuthorsKeyMsg.InnerHtml = ""
        bSuccess = _Startup.ValidateKey(sKeyType, sKey, Session)

        'validate the product key and then the secondary keys
        If Not bSuccess Then 'write a message to the screen
            spanProductKeyMsg.InnerHtml = "<font color=""red"">The key entered is not valid</font>"
        Else
            'if we're validated then write the key to the application.sdf file.
            WriteKey("Product Key", sKey)
            sMsg = sMsg & sKeyType & " Successfully Activated.\n"
            Application("key") = sKey
        End If
        ' An empty named-users box is skipped entirely, so it leaves its span empty and cannot
        ' block success.
        If txtNamedUsersKey.Value <> "" Then
            bSuccess = _Startup.ValidateKey(sKeyType, sKey_NamedUsers, Session)
            If Not bSuccess Then 'write a message to the screen
                spanNamedUserskeyMsg.InnerHtml = "<font color=""red"">The Named Users Key entered is not valid</font>"
            Else
                'write the key to config file and update the application var
                WriteKey("Named Users Key", sKey_NamedUsers)
                sMsg = sMsg & sKeyType & " Successfully Activated.\n"
                Application("NamedUsersKey") = sKey_NamedUsers
            End If
        End If

        If txtAuthorsKey.Value <> "" Then
            bSuccess = _Startup.ValidateKey(sKeyType, sKey_Auth, Session)
            If Not bSuccess Then 'write a message to the screen
                spanAuthorsKeyMsg.InnerHtml = "<font color=""red"">The Authors Key entered is not valid</font>"
            Else
                ' Only the authors key refreshes the application variables through
                ' Set_App_Variables.
                WriteKey("Authors Key", sKey_Auth)
                sMsg = sMsg & sKeyType & " Successfully Activated.\n"
                Application("AuthorsKey") = sKey_Auth
                'refresh the application variables so the change gets picked up.
                _Vars.Set_App_Variables(sPhysPath, Application)
            End If
        End If

        ' Success only if no span holds an error. Otherwise the page simply re-renders with the
        ' messages: with a valid product key and an invalid authors key, the product key is
        ' already written, but no alert is shown. The "\n" sequences become line breaks inside the
        ' JavaScript alert string.
        If spanProductKeyMsg.InnerHtml = "" And spanNamedUserskeyMsg.InnerHtml = "" And spanAuthorsKeyMsg.InnerHtml = "" Then
            'display the alert
            'and reload the page
            'build a startup script so we can refresh
            s = "<SCRIPT type='text/javascript'>"
            s = s & "alert(""" & sMsg & """);"
            If sProjectName = "" Then
                s = s & "parent.window.location.href=""default.aspx"";"
            Else
                ' With a project, the parent goes to ../<project>/default.aspx rather than
                ' reloading.
                s = s & "parent.window.location.href=""../" & sProjectName & "/default.aspx"";"
            End If
            s = s & "</Script>"
            ClientScript.RegisterStartupScript(GetType(String), "ServerGenCode", s)
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Replaces the _ApplicationProperties row for sKeyType by deleting any row with that name,
    ''' then inserting the new value. Each call opens and closes its own connection.
    ''' </summary>
    Sub WriteKey(ByVal sKeyType As String, ByVal sKey As String)
        Dim cn As SqlCeConnection = Nothing, cm As SqlCeCommand
        Dim s As String
        Dim sPhysPath As String

        'write the key to config file
        sPhysPath = Request.PhysicalPath.Replace("/", "\").Substring(0, Request.PhysicalPath.Replace("/", "\").LastIndexOf("\") + 1)
        cn = New SqlCeConnection("Data Source = " & sPhysPath & "config\Application.sdf")
        cn.Open()
        'clear the old value
        s = "DELETE from [_ApplicationProperties] where [name] = @name"
        cm = New SqlCeCommand(s, cn)
        cm.Parameters.AddWithValue("@name", sKeyType)
        cm.ExecuteNonQuery()
        cm.Dispose()

        ' If the product key box holds "RESET" in any case, the insert is skipped and the eval
        ' start and all three key rows are deleted instead. The check reads txtActivationKey on
        ' every call, including those for the secondary keys. Activate calls this method only
        ' after ValidateKey succeeds.
        If UCase(txtActivationKey.Value) = "RESET" Then
            'reset the eval start date field.
            s = "DELETE from [_ApplicationProperties] where [name] = 'eval start'"
            cm = New SqlCeCommand(s, cn)
            cm.ExecuteNonQuery()
            cm.Dispose()

            s = "DELETE from [_ApplicationProperties] where [name] = 'Named Users Key'"
            cm = New SqlCeCommand(s, cn)
            cm.ExecuteNonQuery()
            cm.Dispose()

            s = "DELETE from [_ApplicationProperties] where [name] = 'Product Key'"
            cm = New SqlCeCommand(s, cn)
            cm.ExecuteNonQuery()
            cm.Dispose()

            s = "DELETE from [_ApplicationProperties] where [name] = 'Authors Key'"
            cm = New SqlCeCommand(s, cn)
            cm.ExecuteNonQuery()
            cm.Dispose()
        Else
            'write the license
            s = "INSERT INTO [_ApplicationProperties] ([name],[value]) " & _
                    "VALUES (@name, @value)"
            cm = New SqlCeCommand(s, cn)
            cm.Parameters.AddWithValue("@name", sKeyType)
            cm.Parameters.AddWithValue("@value", sKey)
            cm.ExecuteNonQuery()
            cm.Dispose()
        End If
        cn.Close()
    End Sub

    Protected Sub btnEvaluate_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEvaluate.ServerClick
        Evaluate()
    End Sub
End Class
