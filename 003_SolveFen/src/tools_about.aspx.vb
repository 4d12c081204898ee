''' <summary>
''' An About page for the tools area, plus a way to enter an activation key. On the first load, if
''' CanViewForm allows it, DisplayAboutInfo fills the spans with the edition, the evaluation days
''' left, the app name and version, the named-user and author limits, and the service pack, all read
''' from Application and Session state. The activate button passes the typed key to ValidateKey and
''' sorts it into a key type by its text. It then replaces that type's row in _ApplicationProperties
''' in config\Application.sdf, or, for RESET, clears the evaluation start and all key rows. Finally
''' it calls Set_App_Variables to reload Application state and DisplayAboutInfo to redraw with the
''' new values.
''' </summary>
Public Class tools_about
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only the first GET fills the display; on an activation postback the click handler
        ' redraws after Application state has been reloaded.
        If Not Page.IsPostBack Then
            DisplayAboutInfo()
        End If
    End Sub

    Sub DisplayAboutInfo()
        Dim daysleft As Integer
        Dim evalstart As Date
        Dim projectname As String
        projectname = Request.QueryString("projectname")

        Dim projectspath As String = GetProjectsPath(Request)
        ' When access is denied, the whole wrapper table is hidden and no Application or Session
        ' values are read.
        If CanViewForm("tools", projectname, Response, Session) = False Then
            tblwrapper.Style("display") = "none"
        Else

            ' No "key" in Application means evaluation mode, so the remaining-days countdown is
            ' appended to the edition.
            If IsNothing(Application("key")) = True Then

                ' A missing or non-date Eval_Start shows the full 30 days.
                If IsDate(Application("Eval_Start")) = False Then
                    daysleft = 30
                Else
                    evalstart = Application("Eval_Start")
                    ' Example: a start 12 days ago gives 30 - 12 = 18. The clamps below turn a
                    ' future start (negative difference) into 30 and an expired one into 0.
                    daysleft = 30 - DateDiff(DateInterval.Day, evalstart, Now)
                    If daysleft > 30 Then
                        daysleft = 30
                    End If
                    If daysleft < 0 Then
                        daysleft = 0
                    End If

                End If
                spanEdition.InnerHtml = Session("appedition") & " Evaluation: " & daysleft & " Days Left"
            Else
                spanEdition.InnerHtml = Session("appedition")

            End If

            spanAppName.InnerHtml = Application("appname") & " " & Application("appversion")

            ' "999" stands for unlimited; any other value goes through CInt, so it must be
            ' numeric.
            If Session("MaxNamedUsers") = "999" Then
                spanNamedUsers.InnerHtml = "Unlimited Named Users"
            Else
                spanNamedUsers.InnerHtml = CInt(Session("MaxNamedUsers")) & " Named Users"
            End If

            If Session("MaxAuthors") = "999" Then
                spanAuthors.InnerHtml = "Unlimited Authors"
            Else
                spanAuthors.InnerHtml = CInt(Session("MaxAuthors")) & " Authors"
            End If

            spanServicePack.InnerHtml = Application("AppServicePack")

            spanCompany.InnerHtml = "<a href=""http://www.vendor.example"" target=""_blank"" style=""text-decoration:none"">" & "© Sample Vendor Ltd.</a>"
        End If

    End Sub

    Protected Sub btnActivate_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnActivate.ServerClick
        Dim SqlceConnection As System.Data.SqlServerCe.SqlCeConnection = Nothing
        Dim SqlCeCommand As System.Data.SqlServerCe.SqlCeCommand
        Dim reader As System.Data.SqlServerCe.SqlCeDataReader
        Dim sqlText As String
        Dim keytype As String
        Dim keytext As String = txtActivationKey.Value
        Dim key As String

        Dim projectname As String = Request.QueryString("projectname")
        ' Keeps the folder of the requested page, e.g. C:\site\_engine\tools_about.aspx becomes
        ' C:\site\_engine\, so the database path below is relative to it.
        Dim phypath As String = Request.PhysicalPath.Replace("/", "\")
        phypath = phypath.Substring(0, phypath.LastIndexOf("\") + 1)

        ' key is read after this call, holding the text that the type tests and the success
        ' message use.
        If ValidateKey(key, keytext, Session) = False Then

            spanMessage.InnerHtml = "<img src=""images/warning_icon.png""/>" & "The key entered is not valid"
        Else
            ' The test is a case-insensitive substring match checked in order, so text containing
            ' both phrases counts as a Named Users Key, and text with neither counts as a Product
            ' Key.
            If InStr(key, "named users", CompareMethod.Text) > 0 Then
                keytype = "Named Users Key"
            ElseIf InStr(key, "authors", CompareMethod.Text) > 0 Then
                keytype = "Authors Key"
            Else
                keytype = "Product Key"
            End If

            ' Set_App_Variables below reads the product key back from Application.sdf; a RESET or another key type leaves none there.
            Application.Remove("key")


            SqlceConnection = New System.Data.SqlServerCe.SqlCeConnection("Data Source = " & phypath & "config\Application.sdf")
            SqlceConnection.Open()


            ' Deleting the existing row of this type first leaves at most one row per key type
            ' after the insert.
            sqlText = "DELETE from [_ApplicationProperties] where [name] = '" & keytype & "'"
            SqlCeCommand = New System.Data.SqlServerCe.SqlCeCommand(sqlText, SqlceConnection)
            SqlCeCommand.ExecuteNonQuery()
            SqlCeCommand.Dispose()
            ' RESET removes the evaluation start and all three key rows, so the next
            ' Set_App_Variables finds no key and restarts the 30-day countdown.
            If UCase(keytext) = "RESET" Then
                sqlText = "DELETE from [_ApplicationProperties] where [name] = '" & "eval start" & "'"
                SqlCeCommand = New System.Data.SqlServerCe.SqlCeCommand(sqlText, SqlceConnection)
                SqlCeCommand.ExecuteNonQuery()
                SqlCeCommand.Dispose()
                sqlText = "DELETE from [_ApplicationProperties] where [name] = '" & "Named Users Key" & "'"
                SqlCeCommand = New System.Data.SqlServerCe.SqlCeCommand(sqlText, SqlceConnection)
                SqlCeCommand.ExecuteNonQuery()
                SqlCeCommand.Dispose()
                sqlText = "DELETE from [_ApplicationProperties] where [name] = '" & "Product Key" & "'"
                SqlCeCommand = New System.Data.SqlServerCe.SqlCeCommand(sqlText, SqlceConnection)
                SqlCeCommand.ExecuteNonQuery()
                SqlCeCommand.Dispose()
                sqlText = "DELETE from [_ApplicationProperties] where [name] = '" & "Authors Key" & "'"
                SqlCeCommand = New System.Data.SqlServerCe.SqlCeCommand(sqlText, SqlceConnection)
                SqlCeCommand.ExecuteNonQuery()
                SqlCeCommand.Dispose()
                spanMessage.InnerHtml = "<img src=""images/checkmark.png""/>" & "Evaluation has been reset to 30 days."
            Else
                ' The raw entered text is stored, not the validated key; If(keytext, "") stores an
                ' empty string when the field value is Nothing.
                sqlText = "INSERT INTO [_ApplicationProperties] ([name],[value]) " & "VALUES (@name, @value)"
                SqlCeCommand = New System.Data.SqlServerCe.SqlCeCommand(sqlText, SqlceConnection)
                SqlCeCommand.Parameters.AddWithValue("@name", keytype)
                SqlCeCommand.Parameters.AddWithValue("@value", If(keytext, ""))
                SqlCeCommand.ExecuteNonQuery()
                SqlCeCommand.Dispose()
                ' The "999" limits are shown as Unlimited, matching how DisplayAboutInfo shows
                ' them.
                If UCase(key) = "999 NAMED USERS" Then
                    key = "Unlimited Named Users"
                End If
                If UCase(key) = "999 AUTHORS" Then
                    key = "Unlimited Authors"
                End If

                spanMessage.InnerHtml = "<img src=""images/checkmark.png""/>" & key & " Successfully Activated."

            End If


            ' Closed before Set_App_Variables reads the same database file.
            SqlceConnection.Close()

            '' Reset App Variables
            Set_App_Variables(phypath, Application)
            DisplayAboutInfo()

        End If

    End Sub

End Class
