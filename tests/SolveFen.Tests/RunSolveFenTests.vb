''' <summary>R1-R3: the launcher, RunSolveFen.exe, as a user runs it.</summary>
Public Class RunSolveFenTests

    <Fact>
    Public Sub R1_FirstRunStartsTheSetupWizard()
        Using app As New InstallCopy
            app.Start("RunSolveFen.exe")
            ' The wizard opens SetupResults.txt beside itself as its load runs.
            Assert.True(InstallCopy.WaitUntil(Function() File.Exists(app.FilePath("SetupResults.txt"))))
        End Using
    End Sub

    <Fact>
    Public Sub R1_FirstRunWithoutTheWizardSaysSo()
        Using app As New InstallCopy
            File.Delete(app.FilePath("SetupWizard.exe"))
            Dim launcher = app.Start("RunSolveFen.exe")
            ' "File not found: ..." in a message box, and the launcher still runs.
            InstallCopy.PressEnter(InstallCopy.WaitForWindow("RunSolveFen"))
            InstallCopy.WaitForWindow("SolveFen Startup")
            Assert.False(launcher.HasExited)
        End Using
    End Sub

    <Fact>
    Public Sub R2_RunSolveFenOpensTheWebAppInTheBrowserAndCloses()
        Using app As New InstallCopy
            File.WriteAllText(app.FilePath("SetupResults.txt"), "")
            Dim launcher = app.Start("RunSolveFen.exe")
            InstallCopy.Click(InstallCopy.WaitForWindow("SolveFen Startup"), 173, 142, 347, 287)
            Assert.True(launcher.WaitForExit(20000))
            Assert.Equal({"http://" & Environment.MachineName & "/solvefen6/default.htm"}, app.BrowserCalls())
        End Using
    End Sub

    <Fact>
    Public Sub R3_RunSetupWizardLinkStartsTheWizard()
        Using app As New InstallCopy
            File.WriteAllText(app.FilePath("SetupResults.txt"), "earlier run")
            app.Start("RunSolveFen.exe")
            InstallCopy.Click(InstallCopy.WaitForWindow("SolveFen Startup"), 170, 197, 347, 287)
            ' The wizard starts its log anew.
            Assert.True(InstallCopy.WaitUntil(Function() New FileInfo(app.FilePath("SetupResults.txt")).Length = 0))
        End Using
    End Sub

End Class
