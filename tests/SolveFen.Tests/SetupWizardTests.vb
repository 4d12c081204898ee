''' <summary>S1-S3: the setup wizard, SetupWizard.exe.</summary>
Public Class SetupWizardTests

    <Fact>
    Public Sub S1_SetupRunsToItsIISCheckLogsItShowsItsMessageAndCloses()
        Using app As New InstallCopy
            ' The wizard's load runs up to its IIS check. Enter dismisses its message box, and the
            ' process must then exit within 20 seconds.
            Dim wizard = app.Start("SetupWizard.exe")
            InstallCopy.PressEnter(InstallCopy.WaitForWindow("SetupWizard"))
            Assert.True(wizard.WaitForExit(20000))
            ' Index 1 holds the install folder with backslashes, and everything from index 4 on is
            ' the IIS check's two lines. The browser is opened once, with the help page on
            ' installing IIS.
            Dim log = File.ReadAllLines(app.FilePath("SetupResults.txt"))
            Assert.Equal("Install Folder: " & app.Folder.Replace("/", "\"), log(1))
            Assert.Equal({"Checking to see if IIS is installed and running.", "IIS is not installed or running."}, log.Skip(4))
            Assert.Equal({"http://www.docs.example/product%206/default.aspx?pageid=installing_iis"}, app.BrowserCalls())
        End Using
    End Sub

    <Fact>
    Public Sub S1_WithoutTheASPNETFeatureSetupStopsBeforeItsLog()
        Using app As New InstallCopy
            ' With an empty registry the wizard opens the same help page but writes no log.
            Dim wizard = app.Start("SetupWizard.exe", emptyRegistry:=True)
            InstallCopy.PressEnter(InstallCopy.WaitForWindow("SetupWizard"))
            Assert.True(wizard.WaitForExit(20000))
            Assert.False(File.Exists(app.FilePath("SetupResults.txt")))
            Assert.Equal({"http://www.docs.example/product%206/default.aspx?pageid=installing_iis"}, app.BrowserCalls())
        End Using
    End Sub

    ' On this machine the wizard's load ends at its IIS check, so these buttons are pressed on a
    ' form whose load has not run.
    Private Shared Sub Press(ByVal form As Form, ByVal button As String)
        ' Reads the named non-public instance property holding the button, then invokes Button's
        ' protected OnClick on it, raising Click without showing the form.
        Dim control = form.GetType().GetProperty(button, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
        GetType(Button).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {EventArgs.Empty})
    End Sub

    Private Shared Function NewWizardForm(ByVal app As InstallCopy) As Form
        ' Loads the wizard executable as an assembly and creates its Form1 without showing it, so
        ' its Load event does not fire.
        Return CType(Activator.CreateInstance(Assembly.LoadFrom(app.FilePath("SetupWizard.exe")).GetType("SetupWizard.Form1")), Form)
    End Function

    <Fact>
    Public Sub S2_ViewResultsOpensSetupResults()
        Using app As New InstallCopy
            Dim current = Environment.CurrentDirectory
            ' The button is pressed with the install folder as the current directory, and Finally
            ' restores the old one for other tests.
            Environment.CurrentDirectory = app.Folder
            Try
                app.WithBrowserOnPath(Sub() Press(NewWizardForm(app), "btnViewResults"))
            Finally
                Environment.CurrentDirectory = current
            End Try
            Assert.True(InstallCopy.WaitUntil(Function() app.BrowserCalls().Length > 0))
            Assert.Equal({app.FilePath("SetupResults.txt")}, app.BrowserCalls())
        End Using
    End Sub

    <Fact>
    Public Sub S3_CloseClosesTheWizard()
        Using app As New InstallCopy
            Dim form = NewWizardForm(app)
            Press(form, "btnClose")
            Assert.True(form.IsDisposed)
        End Using
    End Sub

End Class
