' Runs a setup wizard when the form loads. It checks the operating system and that IIS with
' ASP.NET is present, creates an IIS application for the install folder, grants the Users group
' rights on that folder, and on Windows Server 2003 makes sure ASP.NET 2.0 is script-mapped. All
' work runs on the UI thread, so progress is shown by toggling label and image visibility and
' calling DoEvents between steps. Every step writes to SetupResults.txt through one StreamWriter,
' which Form1_Load opens and passes to each helper, so helpers can only be called while it is
' open.
Imports System.DirectoryServices
Imports System.IO

Public Class Form1

Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Showing the form and pumping messages before the blocking checks below lets the window
        ' paint, so the user sees it while the work proceeds.
        Me.Show()
        Me.Visible = True

        Application.DoEvents()

        ' Any OS name containing "XP" stops setup here, before the log file is created.
        If My.Computer.Info.OSFullName.ToString.Contains("XP") Then
            MsgBox("SolveFen does not support Windows XP.")
            Me.Close()
            Exit Sub
        End If

        'check if ASP.NET IIS feature is installed
        Dim installed As Object = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\InetStp\Components", "ASPNET", Nothing)
        ' The ASPNET value under InetStp\Components must equal 1; any other value closes the form
        ' after pointing the user to the help page.
        If installed <> 1 Then
            'gracefully exit
            MsgBox("the 'ASP.NET' IIS feature is not enabled. Refer to the following help page to ensure that all required IIS options are enabled.")
            Process.Start("xdg-open", "http://www.docs.example/product%206/default.aspx?pageid=installing_iis")
            Me.Close()
            Exit Sub
        End If

        Dim sComputerName As String
        Dim sInstallFolder As String
        Dim sAppName As String
        Dim textfile As StreamWriter

        'get computer name
        sComputerName = System.Windows.Forms.SystemInformation.ComputerName

        'get install folder
        sInstallFolder = Application.ExecutablePath.Replace("/", "\")
        ' Mid is 1-based while LastIndexOf is 0-based, so the index works as a length that drops
        ' the last backslash and the file name; for example C:\App\Setup.exe has its last "\" at
        ' index 6, and Mid(..., 1, 6) gives "C:\App".
        sInstallFolder = Mid(sInstallFolder, 1, sInstallFolder.LastIndexOf("\"))
        ' btnViewResults_Click later builds the log path from Environment.CurrentDirectory, so
        ' this setting is what lets it find SetupResults.txt.
        System.IO.Directory.SetCurrentDirectory(sInstallFolder & "\")

        'open text file
        textfile = New StreamWriter(sInstallFolder & "\SetupResults.txt")
        textfile.WriteLine("Computer Name: " & sComputerName)
        textfile.WriteLine("Install Folder: " & sInstallFolder)
        textfile.WriteLine("Operating System: " & My.Computer.Info.OSFullName)
        textfile.WriteLine()

        'set application name
        sAppName = "solvefen6"

        textfile.WriteLine("Checking to see if IIS is installed and running.")
        ' IISInstalled only checks that the World Wide Web Publishing service appears in the list
        ' of started services.
        If IISInstalled() = False Then
            'gracefully exit
            textfile.WriteLine("IIS is not installed or running.")
            MsgBox("IIS is not installed, or the 'World Wide Web Publishing' service is not running.")
            Process.Start("xdg-open", "http://www.docs.example/product%206/default.aspx?pageid=installing_iis")
            textfile.Close()
            Me.Close()
            Exit Sub
        End If
        textfile.WriteLine("IIS is installed and running.")

        'update screen
        lblcreatingvdir.Visible = True
        imgprogress_createvdir.Visible = True
        ' Several DoEvents calls in a row give the newly visible label and progress image a chance
        ' to repaint before the next blocking step.
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()

        ' Matching is case-insensitive and by substring, so any OS name containing "2008" takes
        ' the ServerManager route. Every other name, such as Windows Server 2003, goes through the
        ' IIS metabase instead.
        If InStr(My.Computer.Info.OSFullName, "windows server 2012", CompareMethod.Text) > 0 _
         Or InStr(My.Computer.Info.OSFullName, "windows 8", CompareMethod.Text) > 0 _
         Or InStr(My.Computer.Info.OSFullName, "vista", CompareMethod.Text) > 0 _
         Or InStr(My.Computer.Info.OSFullName, "windows 7", CompareMethod.Text) > 0 _
         Or InStr(My.Computer.Info.OSFullName, "windows 10", CompareMethod.Text) > 0 _
         Or InStr(My.Computer.Info.OSFullName, "windows server 2016", CompareMethod.Text) > 0 _
         Or InStr(My.Computer.Info.OSFullName, "2008", CompareMethod.Text) > 0 Then

            'for vista/2008, create virtual dirs with managed code
            CreateVirtualDir_Vista(sAppName, sInstallFolder, sComputerName, textfile)

        Else

            'for XP/2000/2003, create virtual dirs with WMI
            CreateVirtualDir("LocalHost", sAppName, sInstallFolder, textfile)

        End If

        'update screen
        imgprogress_createvdir.Visible = False
        imgcheck_creatingvdir.Visible = True
        lblAssignWritePerm.Visible = True
        imgprogress_assignwrite.Visible = True
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()

        ' Runs whatever the result of the virtual directory step, because both creation routines
        ' trap their own errors and return normally.
        AssignWritePermissions(sInstallFolder, sComputerName, textfile)

        'update screen
        imgprogress_assignwrite.Visible = False
        imgcheck_assignwrite.Visible = True
        lblVerifyRegistration.Visible = True
        imgprogress_verifyregistration.Visible = True
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        'check to see if ASPNET is configured with IIS
        If InStr(My.Computer.Info.OSFullName, "windows server 2003", CompareMethod.Text) > 0 Then
            CheckScriptMap(textfile)
        End If

        imgprogress_verifyregistration.Visible = False
        imgcheck_verifyregistration.Visible = True

        textfile.Close()

        lblMessage.Visible = True

    End Sub

    ''' <summary>
    ''' Lists ASP.NET registrations with aspnet_regiis -lk and logs the output. If "2.0." appears
    ''' nowhere in it, the method runs aspnet_regiis -i and logs that output too.
    ''' </summary>
    Public Sub CheckScriptMap(ByVal textfile As StreamWriter)

        'on windows 2008 (or vista), skip this step, as it is unneccessary
        'the setup.exe downloaded from the solvefen site has  code to silently install .NET 4.0,
        'which when it runs automatically registers ASPNET
        If InStr(My.Computer.Info.OSFullName, "vista", CompareMethod.Text) > 0 Or _
           InStr(My.Computer.Info.OSFullName, "2008", CompareMethod.Text) > 0 Then
            Exit Sub
        End If

        Dim strCheckScriptRegis As String

        textfile.WriteLine("Checking to see if .NET Framework 2.0 is scriptmapped to IIS.")

        'check if ASPNET is configured with IIS
        Dim windir As String = Environment.GetEnvironmentVariable("windir", EnvironmentVariableTarget.Machine)
        strCheckScriptRegis = ExecuteDOSCmd(windir & "\Microsoft.NET\Framework\v2.0.50727\aspnet_regiis.exe", " -lk")
        strCheckScriptRegis = Replace(strCheckScriptRegis, vbLf, vbNewLine)
        textfile.WriteLine(strCheckScriptRegis)
        ' Case-insensitive substring test, so any line of the listing that mentions a 2.0.x
        ' version counts as registered.
        If InStr(strCheckScriptRegis, "2.0.", CompareMethod.Text) > 0 Then
            textfile.WriteLine(".NET Framework 2.0 is scriptmapped to IIS.")
        Else
            'script map aspenet
            textfile.WriteLine(".NET Framework 2.0 is not scriptmapped to IIS. Running utility to apply scriptmap.")
            strCheckScriptRegis = ExecuteDOSCmd(windir & "\Microsoft.NET\Framework\v2.0.50727\aspnet_regiis.exe", " -i")
            textfile.WriteLine(strCheckScriptRegis)
        End If

        textfile.WriteLine()
        textfile.WriteLine()

    End Sub

    ''' <summary>
    ''' Runs "net start", which prints the display names of started services, and returns True only
    ''' if the web publishing service name appears in that output. An error string from
    ''' ExecuteDOSCmd simply fails to match.
    ''' </summary>
    Public Function IISInstalled() As Boolean

        Dim startfolder As String
        Dim strCheckIIS As String

        'check to see if IIS is installed
        startfolder = Environment.GetFolderPath(Environment.SpecialFolder.System)
        strCheckIIS = ExecuteDOSCmd(startfolder & "\cmd.exe", " /c net start")

        'check if the World Wide Web Publishing service is running
        If InStr(strCheckIIS, "World Wide Web Publishing", CompareMethod.Text) > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Uses Microsoft.Web.Administration to remove any existing application with the same path
    ''' under "Default Web Site" and then add one that points at the install folder. On 64-bit
    ''' processes it first switches DefaultAppPool to 32-bit.
    ''' </summary>
    Public Sub CreateVirtualDir_Vista(ByVal AppName As String, ByVal sInstallFolder As String, ByVal sComputerName As String, ByVal textfile As StreamWriter)
        'Removed .NET Framework dependency from Setupwizard
        'http://stackoverflow.com/questions/13319966/referencing-microsoft-web-administration-but-getting-could-not-be-found

        Dim mgr As Microsoft.Web.Administration.ServerManager
        Dim strResults As String = ""
        Dim strResults2 As String = ""
        Dim i As Integer
        Dim aSite As Microsoft.Web.Administration.Site

        ' Any failure from here jumps to err_proc, which logs the error description and number and
        ' returns, so the wizard carries on with the later steps.
        On Error GoTo err_proc

		'IIS 7 and Windows Server 2008 are  optimized to run WPF-based applications in 64 bit mode. 
		'You can override IIS' optimization feature in configuration and run an application in 32 bit mode, if required.
		'The ¨Enable32BitAppOnWin64¨ property exposed on ApplicationPool object, induces IIS to generate an appropriate 
		'CLR host (64bit or 32 bit) and run the application accordingly.
		'http://social.technet.microsoft.com/Forums/en-US/winserver8gen/thread/3fa21b09-f8dd-4f22-bb37-537385058de3


        'on 64 bit windows, change DefaultAppPool to 32bit (or else configuration will error)
        If IntPtr.Size = 8 Then
            'http://reddevnews.com/2009/01/06/tip-configuring-application-pools/
            mgr = New Microsoft.Web.Administration.ServerManager()
            mgr.ApplicationPools("defaultapppool").Enable32BitAppOnWin64 = True
            mgr.CommitChanges()
            textfile.WriteLine("64bit Windows detected. Enable32BitAppOnWin64 set to 'True' for 'DefaultAppPool'")
        End If

        textfile.WriteLine("Attempting to Create Virtual Directory '" & AppName & "'.")

        'check to see if virtual dir exists
        mgr = New Microsoft.Web.Administration.ServerManager()
        For i = 0 To mgr.Sites("Default Web Site").Applications.Count - 1
            ' Paths are compared in upper case; for example AppName "solvefen6" matches an
            ' existing path "/SolveFen6". The loop exits right after Remove because removal shifts
            ' the later indexes and the loop bound was fixed at the start.
            If UCase(mgr.Sites("Default Web Site").Applications.Item(i).Path) = UCase("/" & AppName) Then

                'if VDIR exists, DELETE IT
                textfile.WriteLine("Attempting to Delete existing Virtual Directory: '" & AppName & "'.")
                mgr.Sites("Default Web Site").Applications.Remove(mgr.Sites("Default Web Site").Applications.Item(i))
                textfile.WriteLine("Successfully Deleted Virtual Directory: '" & AppName & "'.")
                Exit For

            End If

        Next

        'create virtual dir
        aSite = mgr.Sites("Default Web Site")
        aSite.Applications.Add("/" & AppName, sInstallFolder)
        ' One CommitChanges saves both the removal above and this Add.
        mgr.CommitChanges()

        textfile.WriteLine("Successfully Created Virtual Directory '" & AppName & "'.")
        textfile.WriteLine()
        textfile.WriteLine()

        Exit Sub

err_proc:
        textfile.WriteLine("Error Occurred: " & Err.Description & " (" & Err.Number & ")")

    End Sub

    ''' <summary>
    ''' Uses ADSI against the IIS metabase of the given host. It deletes any virtual directory with
    ''' the same name under W3SVC/1/Root, then creates one with read, script and execute access and
    ''' NTLM authentication, and makes it an isolated application.
    ''' </summary>
    Public Sub CreateVirtualDir(ByVal WebSite As String, ByVal AppName As String, ByVal Path As String, ByVal textfile As StreamWriter)

        Dim IIsWebVirtualDir As DirectoryEntry
        Dim IIsWebVirtualDirHome As DirectoryEntry
        Dim IISApp As DirectoryEntry
        Dim sParam(1) As String

        On Error GoTo err_proc

        textfile.WriteLine("Attempting to Create Virtual Directory '" & AppName & "'.")

        Dim isAppIsolatedBool = False
        Dim folderSchema = New DirectoryEntry("IIS://" & WebSite & "/Schema/AppIsolated")
        ' Reads the Syntax of the AppIsolated schema property, and the creation branch runs only
        ' when that syntax is not "BOOLEAN".
        isAppIsolatedBool = folderSchema.Properties("Syntax").Value.ToString.ToUpper <> "BOOLEAN"
        folderSchema.Dispose()

        If isAppIsolatedBool Then 'Folder

            'check to see if virtual dir exists
            IIsWebVirtualDirHome = New DirectoryEntry("IIS://" & WebSite & "/W3SVC/1/Root")
            For Each IIsWebVirtualDir In IIsWebVirtualDirHome.Children
                If UCase(IIsWebVirtualDir.Name) = UCase(AppName) Then

                    'if VDIR exists, DELETE IT
                    textfile.WriteLine("Attempting to Delete existing Virtual Directory: '" & AppName & "'.")
                    sParam(0) = IIsWebVirtualDir.SchemaClassName
                    sParam(1) = AppName
                    ' The metabase Delete method is called on the parent with the child's schema
                    ' class and name, and then committed.
                    IIsWebVirtualDirHome.Invoke("Delete", sParam)
                    IIsWebVirtualDirHome.CommitChanges()
                    textfile.WriteLine("Successfully Deleted Virtual Directory: '" & AppName & "'.")
                    Exit For

                End If
            Next

            'Create the new VDIR
            IISApp = IIsWebVirtualDirHome.Children.Add(AppName, "IIsWebVirtualDir")

            'Add the properties that are required
            IISApp.Properties("Path").Item(0) = Path
            IISApp.Properties("AppFriendlyName").Item(0) = AppName
            IISApp.Properties("EnableDirBrowsing").Item(0) = False
            IISApp.Properties("AccessRead").Item(0) = True
            IISApp.Properties("AccessExecute").Item(0) = True
            IISApp.Properties("AccessWrite").Item(0) = False
            IISApp.Properties("AccessScript").Item(0) = True
            IISApp.Properties("AuthNTLM").Item(0) = True
            IISApp.Properties("EnableDefaultDoc").Item(0) = True
            IISApp.Properties("DefaultDoc").Item(0) = "default.htm,default.aspx,default.asp"
            IISApp.Properties("AspEnableParentPaths").Item(0) = True
            ' The new entry is committed before AppCreate is invoked, so the virtual directory
            ' exists in the metabase when it is made an application.
            IISApp.CommitChanges()

            'Call AppCreate with True (1) so that it runs within it's own memory space (Isolated)
            IISApp.Invoke("AppCreate", 1)

        Else
            textfile.WriteLine("Error: Unable to Create Virtual Directory '" & AppName & "'.")
        End If

        textfile.WriteLine("Successfully Created Virtual Directory '" & AppName & "'.")
        textfile.WriteLine()
        textfile.WriteLine()

        Exit Sub

err_proc:
        textfile.WriteLine("Error Occurred: " & Err.Description & " (" & Err.Number & ")")

    End Sub

    ''' <summary>
    ''' Grants the local Users group rights on the install folder and its subfolders, and logs the
    ''' tool output. The folder path is quoted so that paths with spaces stay a single argument.
    ''' </summary>
    Public Sub AssignWritePermissions(ByVal sInstallFolder As String, ByVal sComputerName As String, ByVal textfile As StreamWriter)

        Dim SchemaFileFolder As String
        Dim strResults As String = ""

        textfile.WriteLine("Assigning Write Permissions...")

        'Run CACLS as command line utility
        SchemaFileFolder = Environment.GetFolderPath(Environment.SpecialFolder.System)

        If InStr(My.Computer.Info.OSFullName, "vista", CompareMethod.Text) > 0 Then

            ' Only OS names containing "vista" use icacls. Here /grant:r replaces existing grants
            ' with full control, /c keeps going past errors and /t recurses; every other OS uses
            ' cacls.
            strResults = ExecuteDOSCmd(SchemaFileFolder & "\icacls.exe", """" & sInstallFolder & """ /grant:r Users:(f) /c /t")

        Else

            ' With cacls, /E edits the existing ACL instead of replacing it, Users:c grants
            ' Change, and /t recurses.
            strResults = ExecuteDOSCmd(SchemaFileFolder & "\cacls.exe", """" & sInstallFolder & """ /E /G Users:c /t")

        End If

        textfile.WriteLine(strResults)
        textfile.WriteLine()
        textfile.WriteLine()

    End Sub

    ''' <summary>
    ''' Starts a program without a window and returns everything it wrote to standard output;
    ''' standard error is not captured. Failures come back as an "Error: description (number)"
    ''' string instead of an exception, so callers that search the output just find no match.
    ''' </summary>
    Private Function ExecuteDOSCmd(ByVal exe As String, Optional ByVal args As String = "") As String

        Dim sTemp As String
        Dim myprocess As System.Diagnostics.Process

        On Error GoTo err_proc

        sTemp = ""

        myprocess = New System.Diagnostics.Process()
        myprocess.StartInfo.FileName = exe
        If args <> "" Then
            myprocess.StartInfo.Arguments = args
        End If
        ' Standard output can only be redirected when UseShellExecute is False.
        myprocess.StartInfo.UseShellExecute = False
        myprocess.StartInfo.RedirectStandardOutput = True
        myprocess.StartInfo.CreateNoWindow = True
        myprocess.Start()

        ' Reading to the end before WaitForExit stops the child from blocking on a full output
        ' pipe while this method waits for it to exit.
        sTemp = myprocess.StandardOutput.ReadToEnd()

        myprocess.WaitForExit()

        Return sTemp

err_proc:
        Return "Error: " & Err.Description & " (" & Err.Number & ")"

    End Function

    Private Sub btnViewResults_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnViewResults.Click

        Dim startfolder As String

        startfolder = Environment.CurrentDirectory
        ' The log path is rebuilt from the current directory set at load time, converted to
        ' forward slashes and quoted so that spaces survive, and then passed to xdg-open.
        System.Diagnostics.Process.Start("xdg-open", """" & (startfolder & "\SetupResults.txt").Replace("\", "/") & """")

    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

End Class
