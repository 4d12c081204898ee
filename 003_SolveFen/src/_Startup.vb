Imports System.Data.SqlServerCe
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI


Module _Startup

    Public Function ValidatePageID(ByVal sProjectName As String, ByVal sProjectPath As String, _
        ByVal sStartPageID As String, ByVal sSkin As String, _
        ByVal Session As System.Web.SessionState.HttpSessionState, _
        ByRef cn As SqlCeConnection, ByRef sExternalURL As String) As String

        ' Description: 
        ' If no Page ID is specified in the querystring, then we need
        '   to determine a default page to display.

        Dim sXML As String = Nothing
        Dim sPageID As String = ""
        Dim sTempPageID As String = ""
        Dim aExtProjects(0) As String
        Dim sReturnPageID As String = ""
        Dim bIsAuthor As Boolean
        If UCase(sStartPageID) = "_SEARCH_" Then
            sReturnPageID = sStartPageID
            Return sReturnPageID
        End If

        sXML = _Contents_Functions.GetContentsXML(cn)

        ' Page to display is NOT specified in querystring, so 
        '  locate the first available page that user can access.
        If UCase(Session(sProjectName & "_perm_addpages")) = "TRUE" _
           Or UCase(Session(sProjectName & "_perm_deletepages")) = "TRUE" _
           Or UCase(Session(sProjectName & "_perm_editpageproperties")) = "TRUE" Then
            bIsAuthor = True
        End If
        If bIsAuthor = False Then
            ' add embedded projects
            sXML = _Contents_Functions.getEmbeddedProjects(sProjectPath, sProjectName, sXML, aExtProjects, Session, False)
            sXML = _Contents_Functions.GetXML_noLocked(sXML, sSkin)
            sXML = _Contents_Functions.GetXML_noAdmin(sXML)
        End If
        sTempPageID = _Contents_Functions.GetXMLPageID(sStartPageID, sPageID, sXML, sExternalURL)
        If sTempPageID <> "" Then
            sReturnPageID = sTempPageID
        Else
            sReturnPageID = sPageID
        End If
        Return sReturnPageID
    End Function

    Public Sub LoadSession(ByVal Session As System.Web.SessionState.HttpSessionState, _
                            ByVal Application As System.Web.HttpApplicationState, _
                            ByVal sProjectsPath As String, _
                            ByVal sProjectName As String, _
                            ByVal request As HttpRequest, _
                            ByRef cn As SqlCeConnection, _
                            ByVal sUsername As String, _
                            ByVal sPassword As String)

        Dim sSkin As String = ""
        Dim sEnginePath As String
        Dim sProjectPath As String
        Dim sKeyType As String

        ' Retrieve the Engine and Project paths
        sEnginePath = sProjectsPath & "_engine\"
        sProjectPath = sProjectsPath & sProjectName & "\"

        ' If not already done, read app.config file for global variables.
        If Application("AppName") = "" Then
            _Vars.Set_App_Variables(sEnginePath, Application)
        End If
        _Vars.GetProjProperties(sProjectPath, sProjectName, Session, Application, request, cn)

        If Session("appedition") = "" Then
            ValidateKey(sKeyType, "" & Application("key"), Session)
            ValidateKey(sKeyType, "" & Application("NamedUserskey"), Session)
            ValidateKey(sKeyType, "" & Application("Authorskey"), Session)
        End If

        ' Is this the hosted version?
        ' If so, then set the named user and author limits
        '  according to the edition.
        If UCase(Application("AppName")) = "SOLVEFEN.COM" Then
            If UCase(Session("appedition")) = "ENTERPRISE EDITION" Then
                Session("MaxNamedUsers") = "999"
                Session("MaxAuthors") = "999"
            Else
                Session("MaxNamedUsers") = "5"
                Session("MaxAuthors") = "5"
            End If

        End If

        If UCase(Session(sProjectName & "_username")) <> UCase(sUsername) Then
            ValidLogin(sProjectPath, sProjectName, sUsername, sPassword, Session, cn)
            GetProjectPermissions(sProjectName, sProjectPath, Session, cn)
        End If

        sSkin = Session(sProjectName & "_perm_skin")
        If sSkin = "" Then
            sSkin = request.QueryString("skin")
        End If
        If sSkin = "" Then
            sSkin = Session(sProjectName & "_skin")
        End If
        If sSkin = "" Then
            sSkin = Session(sProjectName & "_prop_defaultskin")
        End If

        ' Does the specified skin actually exist? 
        '  This may happen if user deleted a skin, 
        '  but is still using it as default skin.
        Dim sSkinFile As String = sProjectPath & "skin_" & sSkin & ".htm"
        If Not (File.Exists(sSkinFile)) Then
            Dim oSkinDir As New DirectoryInfo(sProjectPath)
            Dim aryFI() As FileInfo = oSkinDir.GetFiles("skin_*")
            For Each foundFile As FileInfo In aryFI
                sSkin = foundFile.Name
                sSkin = Left(sSkin, Len(sSkin) - 4)
                sSkin = Right(sSkin, Len(sSkin) - 5)
                Exit For
            Next
        End If

        Session(sProjectName & "_skin") = sSkin

        ' Is project locked
        If File.Exists(sProjectPath & "\data\locked.txt") Then
            Session(sProjectName & "_locked") = "true"
        Else
            Session(sProjectName & "_locked") = "false"
        End If


    End Sub

    Public Function ValidLogin(ByVal sProjectPath As String, _
                                ByVal sProjectName As String, _
                                ByVal sUserName As String, _
                                ByVal sPassword As String, _
                                ByVal Session As System.Web.SessionState.HttpSessionState, _
                                ByRef cn As SqlCeConnection) As Boolean
        Dim bGood As Boolean = False
        Dim cmd As SqlCeCommand = cn.CreateCommand

        cmd.CommandText = "Select * from [_Users] where username = @username"
        cmd.Parameters.Add("@username", Data.SqlDbType.NVarChar).Value = sUserName
        cmd.Prepare()


        Dim rdr As SqlCeDataReader = cmd.ExecuteReader
        If rdr.Read Then
            ' We have found the user, now lets verify the password provided by the user.
            Dim userPW As String = "" & rdr.Item("password")
            If userPW <> "" Then
                If Left(userPW, 1) = "#" Then
                    userPW = Mid(userPW, 2)
                    userPW = _Misc.base64Decode(userPW)
                End If
            End If
            If sPassword = userPW Then
                Session(sProjectName & "_username") = sUserName
                Session(sProjectName & "_fullname") = "" & rdr.Item("full name")
                Session(sProjectName & "_password") = sPassword
                Session(sProjectName & "_securitygroup") = "" & rdr.Item("Security Group")
                Session(sProjectName & "_author") = "" & rdr.Item("author")
                bGood = True
            End If
        End If
        rdr.Close()
        cmd.Dispose()
        Session(sProjectName & "_AdminHasPassword") = "true"
        Dim sSQL As String = "Select * from [_Users] where username='admin'"
        cmd = New SqlCeCommand(sSQL, cn)
        rdr = cmd.ExecuteReader()
        Do While rdr.Read()
            If "" & rdr.Item("password") = "" Then
                Session(sProjectName & "_AdminHasPassword") = "false"
            End If
        Loop

        rdr.Close()
        cmd.Dispose()
        Return bGood

    End Function

    Public Sub GetProjectPermissions(ByVal sProjectName As String, _
                                    ByVal sProjectPath As String, _
                                    ByVal Session As System.Web.SessionState.HttpSessionState, _
                                    ByRef cn As SqlCeConnection)

        ' Local vars
        Dim sSQL As String
        Dim cmd As SqlCeCommand
        Dim rdr As SqlCeDataReader

        ' Get permissions information
        sSQL = "Select * from [_SecurityGroups] where [Security Group]=@securitygroup"
        cmd = New SqlCeCommand(sSQL, cn)
        cmd.Parameters.Add("@securitygroup", Data.SqlDbType.NVarChar).Value = "" & Session(sProjectName & "_securitygroup")
        rdr = cmd.ExecuteReader()
        If rdr.Read Then
            Session(sProjectName & "_perm_tools") = rdr.Item("tools")
            Session(sProjectName & "_perm_publish") = rdr.Item("publish")
            Session(sProjectName & "_perm_editpages") = rdr.Item("edit pages")
            Session(sProjectName & "_perm_publishpages") = rdr.Item("publish pages")
            Session(sProjectName & "_perm_addpages") = rdr.Item("add pages")
            Session(sProjectName & "_perm_deletepages") = rdr.Item("delete pages")
            Session(sProjectName & "_perm_editpageproperties") = rdr.Item("edit page properties")
            Session(sProjectName & "_perm_approvecomments") = rdr.Item("approve comments")
            Session(sProjectName & "_perm_editvaluelists") = rdr.Item("edit value lists")
            Session(sProjectName & "_perm_manageusers") = rdr.Item("manage users")
            Session(sProjectName & "_perm_managesecuritygroups") = rdr.Item("manage security groups")
            Session(sProjectName & "_perm_managevariables") = rdr.Item("manage variables")
            Session(sProjectName & "_perm_managepagetemplates") = rdr.Item("manage page templates")
            Session(sProjectName & "_perm_managetranslations") = rdr.Item("manage translations")
            Session(sProjectName & "_perm_manageproperties") = rdr.Item("manage properties")
            Session(sProjectName & "_perm_manageskins") = rdr.Item("manage skins")
            Session(sProjectName & "_perm_managestyles") = rdr.Item("manage styles")
            If UCase(rdr.Item("defaultskin")) = "[DEFAULT]" Then
                Session(sProjectName & "_perm_skin") = ""
            Else
                Session(sProjectName & "_perm_skin") = "" & rdr.Item("defaultskin")
            End If
        End If

        If Session(sProjectName & "_username") = "" _
          Or IsNothing(Session(sProjectName & "_username")) = True Then
            Session(sProjectName & "_username") = "public"
            Session(sProjectName & "_perm_tools") = "false"
            Session(sProjectName & "_perm_publish") = "false"
            Session(sProjectName & "_perm_editpages") = "false"
            Session(sProjectName & "_perm_publishpages") = "false"
            Session(sProjectName & "_perm_addpages") = "false"
            Session(sProjectName & "_perm_deletepages") = "false"
            Session(sProjectName & "_perm_editpageproperties") = "false"
            Session(sProjectName & "_perm_approvecomments") = "false"
            Session(sProjectName & "_perm_editvaluelists") = "false"
            Session(sProjectName & "_perm_manageusers") = "false"
            Session(sProjectName & "_perm_managesecuritygroups") = "false"
            Session(sProjectName & "_perm_managevariables") = "false"
            Session(sProjectName & "_perm_managepagetemplates") = "false"
            Session(sProjectName & "_perm_managetranslations") = "false"
            Session(sProjectName & "_perm_manageproperties") = "false"
            Session(sProjectName & "_perm_manageskins") = "false"
            Session(sProjectName & "_perm_managestyles") = "false"
        ElseIf UCase(Session(sProjectName & "_username")) = "ADMIN" Then
            Session(sProjectName & "_perm_tools") = "true"
            Session(sProjectName & "_perm_publish") = "true"
            Session(sProjectName & "_perm_editpages") = "true"
            Session(sProjectName & "_perm_publishpages") = "true"
            Session(sProjectName & "_perm_addpages") = "true"
            Session(sProjectName & "_perm_deletepages") = "true"
            Session(sProjectName & "_perm_editpageproperties") = "true"
            Session(sProjectName & "_perm_approvecomments") = "true"
            Session(sProjectName & "_perm_editvaluelists") = "true"
            Session(sProjectName & "_perm_manageusers") = "true"
            Session(sProjectName & "_perm_managesecuritygroups") = "true"
            Session(sProjectName & "_perm_managevariables") = "true"
            Session(sProjectName & "_perm_managepagetemplates") = "true"
            Session(sProjectName & "_perm_managetranslations") = "true"
            Session(sProjectName & "_perm_manageproperties") = "true"
            Session(sProjectName & "_perm_manageskins") = "true"
            Session(sProjectName & "_perm_managestyles") = "true"
        End If

        rdr.Close()
        cmd.Dispose()
    End Sub

    Public Function ValidateKey(ByRef sKeyType As String, ByVal sKey As String, ByVal Session As System.Web.SessionState.HttpSessionState) As Boolean
        ' Purpose: To validate a key and record the edition and the
        '   named user and author limits it grants in the session.


        Dim iEdition As Long
        Dim sTemp As String
        If UCase(sKey) = "RESET" Then
            ValidateKey = True
            Exit Function
        End If

        ' Validate the key
        If Not IsNumeric(sKey) Then
            Exit Function
        End If
        If Len(sKey) > 18 Then
            Exit Function
        End If
        iEdition = Val(sKey) / 1314
        If Not Len(Trim(Str(iEdition))) = 12 Then
            Exit Function
        End If
        If Not Mid(iEdition, 6, 1) = "6" Then
            Exit Function
        End If
        If Mid(iEdition, 1, 1) = "2" Then
            Session("MaxNamedUsers") = Mid(iEdition, 2, 3)
            sKeyType = CInt(Session("MaxNamedUsers")) & " Named Users"
            ValidateKey = True
            Exit Function
        End If
        If Mid(iEdition, 1, 1) = "3" Then
            Session("MaxAuthors") = Mid(iEdition, 2, 3)
            sKeyType = CInt(Session("MaxAuthors")) & " Authors"
            ValidateKey = True
            Exit Function
        End If
        If Mid(iEdition, 1, 1) <> "1" Then
            Exit Function
        End If

        ' LITE EDITION
        sTemp = Mid(iEdition, 5, 1)
        If sTemp = "1" Then
            Session("appedition") = "Lite Edition"
            sKeyType = "Lite Edition"
            If Session("MaxNamedUsers") = "" Then
                Session("MaxNamedUsers") = "5"
            End If
            If Session("MaxAuthors") = "" Then
                Session("MaxAuthors") = "5"
            End If
            ValidateKey = True
            Exit Function
        End If

        ' STANDARD EDITION
        If sTemp = "2" Then
            Session("appedition") = "Standard Edition"
            sKeyType = "Standard Edition"
            If Session("MaxNamedUsers") = "" Then
                Session("MaxNamedUsers") = "5"
            End If
            If Session("MaxAuthors") = "" Then
                Session("MaxAuthors") = "5"
            End If
            ValidateKey = True
            Exit Function
        End If

        ' PRO EDITION
        If sTemp = "3" Then
            Session("appedition") = "Professional Edition"
            sKeyType = "Professional Edition"
            If Session("MaxNamedUsers") = "" Then
                Session("MaxNamedUsers") = "5"
            End If
            If Session("MaxAuthors") = "" Then
                Session("MaxAuthors") = "5"
            End If
            ValidateKey = True
            Exit Function
        End If

        ' ENTERPRISE EDITION
        If sTemp = "4" Then
            Session("appedition") = "Enterprise Edition"
            sKeyType = "Enterprise Edition"
            If Session("MaxNamedUsers") = "" Then
                Session("MaxNamedUsers") = "5"
            End If
            If Session("MaxAuthors") = "" Then
                Session("MaxAuthors") = "5"
            End If
            ValidateKey = True
            Exit Function
        End If

    End Function

    Public Function CurrentBrowser(ByVal request As HttpRequest) As String
        ' Purpose: To determine the browser into which the output is displayed.
        Dim sBrowser As String = ""
        Dim sType As String = request.Browser.Browser.ToLowerInvariant()
        If InStr(request.UserAgent, "firefox", CompareMethod.Text) > 0 Then
            If request.Browser.MajorVersion >= 1 Then
                sBrowser = "firefox"
            End If
        ElseIf InStr(request.UserAgent, "chrome", CompareMethod.Text) > 0 Then
            sBrowser = "chrome"
        ElseIf InStr(sType, "opera", CompareMethod.Text) > 0 Then
            If request.Browser.MajorVersion >= 9 Then
                sBrowser = "opera"
            End If
        ElseIf sType = "applemac-safari" Or sType = "safari" Then
            sBrowser = "safari"
        ElseIf InStr(sType, "netscape", CompareMethod.Text) > 0 Then
            If InStr(request.UserAgent, "firefox", CompareMethod.Text) > 0 Then
                ' i.e. technically we are still in a true netscape session
                sBrowser = "firefox"
            ElseIf InStr(request.UserAgent, "netscape/8", CompareMethod.Text) > 0 Then
                ' netscape 8 can advertise itself as IE6... so
                '  we need to detect netscape differently to get proper rendering of GUI.
                sBrowser = "netscape"
            ElseIf request.Browser.MajorVersion >= 8 Then
                sBrowser = "Netscape"
            End If
        ElseIf InStr(sType, "ie", CompareMethod.Text) > 0 Or InStr(sType, "internetexplorer", CompareMethod.Text) > 0 Then
            If request.Browser.MajorVersion > 5 Then
                sBrowser = "ie"
            End If
        End If


        If sBrowser = "" Then
            sBrowser = "chrome"
        End If

        Return sBrowser
    End Function

    Public Sub GetAccountInfo(ByVal sEnginePath As String, _
                                ByVal sAccountName As String, _
                                ByRef iHostedDaysLeft As Integer, _
                                ByRef sSubscriptionCode As String, _
                                ByRef sHostedEdition As String)
        Dim dateTrialStarted As Date
        Dim oCnAdmin As SqlCeConnection = Nothing
        Dim sSQL As String
        Dim daysdiff As Integer
        oCnAdmin = New SqlCeConnection("Data Source = " & sEnginePath & "config\Application.sdf")
        oCnAdmin.Open()
        sAccountName = Replace(sAccountName, "'", "''")
        sSQL = "Select * from [_Accounts] where [AccountName] = '" & sAccountName & "'"
        Dim cmd As New SqlCeCommand(sSQL, oCnAdmin)
        Dim rdr As SqlCeDataReader = cmd.ExecuteReader()
        If rdr.Read Then
            sHostedEdition = "" & rdr.Item("Hosted Edition")
            sSubscriptionCode = "" & rdr.Item("code")
            If IsDate(rdr.Item("Hosted Trial Start")) = False Then
                ' Register this date of this new account.
                sSQL = "UPDATE [_Accounts] SET [Hosted Trial Start] = '" & (Now).ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern) & "' WHERE [AccountName] = '" & sAccountName & "'"
                cmd = New SqlCeCommand(sSQL, oCnAdmin)
                cmd.ExecuteNonQuery()
                dateTrialStarted = Now()
            Else
                dateTrialStarted = CDate(rdr.Item("Hosted Trial Start"))
            End If
        End If
        rdr.Close()
        cmd.Dispose()
        oCnAdmin.Close()

        daysdiff = 15 - DateDiff(DateInterval.Day, dateTrialStarted, Now())
        iHostedDaysLeft = daysdiff
        If iHostedDaysLeft > 15 Then
            iHostedDaysLeft = 15
        End If
        If iHostedDaysLeft < 0 Then
            iHostedDaysLeft = 0
        End If

    End Sub

    Public Sub FixAppDomainRestartWhenTouchingFiles()
        'This disables the restarting of app on file touching. It allows projects to not go off-line when an author is entering information in an underlying directory...
        ' e.g. Project\images\myimage.jpg
        'This technique allows you to touch files under the physical folder of the app
        'without the app getting recycled.
        'This technique exploits the behavior of the FileChangesMonitor class
        '(which watches for file and directory touches in the app's physical folder) in 2 ways:
        'It doesn't actually add a directory or file to its StartMonitoring collections until
        'some code queries the HttpRuntime.FileChangesMonitor property.
        'It stores these additions to these collections in a field (that you can
        'null out via reflection) that is only read once on app start.
        'Note that you need to call this method BEFORE you add the file or directory to the appropriate collection,
        'Or it will get cleared out by the Nulling.
        'NOTE: This technique will also technically work for shadowCopied bin files.

        On Error GoTo L0

        'Get the DirMonSubdirs field via reflection
        ' OK to cache. This type is app-domain agile.
        Dim propInfo As Reflection.PropertyInfo = GetType(HttpRuntime). _
                  GetProperty("FileChangesMonitor", Reflection.BindingFlags.Public Or _
                        Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)

        Dim fcmTarget As Object = propInfo.GetValue(Nothing, Nothing)
        Dim fiDirMonSubdirs As Reflection.FieldInfo = fcmTarget.GetType(). _
              GetField("_dirMonSubdirs", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)

        If fiDirMonSubdirs IsNot Nothing Then

            'This is the call that gets the DirectoryMonitor object whose StopMonitoring() method you need to call
            'to stop the app from recycling when files and directories are touched under the physical directory of the app.
            Dim o As Object = fiDirMonSubdirs.GetValue(fcmTarget)

            'Call StopMonitoring()
            Dim mi As Reflection.MethodInfo = o.GetType. _
                GetMethod("StopMonitoring", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            mi.Invoke(o, New Object() {})

        End If

        Exit Sub
L0:
    End Sub

    Public Sub RecordProjectEmail(ByVal sProjectPath As String, ByVal sHostedAccount As String)
        ' Purpose: To add this project's hosted account to the hosting project list.

        If sHostedAccount = "" Then
            Exit Sub
        End If

        Dim cnCentral As New SqlCeConnection("Data Source = " & sProjectPath & "data\project.sdf")
        Dim cmd As SqlCeCommand = Nothing
        Try
            cnCentral.Open()
            Dim sSQL As String = "Delete from [_Properties] where [property]='Hosted Account'"
            cmd = New SqlCeCommand(sSQL, cnCentral)
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            sSQL = "INSERT INTO [_Properties] ([property],[value]) SELECT 'Hosted Account', '" & Replace(sHostedAccount, "'", "''") & "'"
            cmd = New SqlCeCommand(sSQL, cnCentral)
            cmd.ExecuteNonQuery()
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
            cmd = Nothing
            cnCentral.Close()
        End Try

    End Sub

End Module
