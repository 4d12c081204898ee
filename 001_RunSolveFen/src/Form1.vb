' Serves as a launcher form: on load it makes the executable's folder the working directory and,
' when SetupResults.txt is absent there, starts SetupWizard.exe from that folder or reports that
' it is missing. The link label starts the same wizard on demand, and the button opens the
' solvefen6 page on this machine's host name, then closes the form.
Imports Microsoft.VisualBasic

Public Class Form1

    Private Sub PicRunSolveFen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim comp As String = SystemInformation.ComputerName
        Process.Start("http://" & comp & "/solvefen6/default.htm")
        Me.Close()
    End Sub

    Private Sub lnkSetupWizard_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkSetupWizard.LinkClicked
        
        Dim appdir As String = System.Windows.Forms.Application.ExecutablePath.Replace("/", "\")
        ' Mid is 1-based and LastIndexOf is 0-based, so the cut drops the last backslash and file
        ' name: "C:\a\b.exe" gives index 4 and "C:\a".
        appdir = Mid(appdir, 1, appdir.LastIndexOf("\"))
        If Not IO.File.Exists(appdir & "\SetupWizard.exe") Then
            MsgBox("File not found: " & appdir & "\SetupWizard.exe")
        Else
            Process.Start((appdir & "\SetupWizard.exe").Replace("\", "/"))
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim appdir As String = System.Windows.Forms.Application.ExecutablePath.Replace("/", "\")
        appdir = Mid(appdir, 1, appdir.LastIndexOf("\"))
        ' Relative paths used by this process then resolve against the executable's folder.
        IO.Directory.SetCurrentDirectory(appdir & "\")

        If Not IO.File.Exists(appdir & "\SetupResults.txt") Then
            If Not IO.File.Exists(appdir & "\SetupWizard.exe") Then
                MsgBox("File not found: " & appdir & "\SetupWizard.exe")
            Else
                Process.Start((appdir & "\SetupWizard.exe").Replace("\", "/"))
            End If
        End If
    End Sub

    Private Sub btnRunSolveFen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRunSolveFen.Click
        Dim comp As String = SystemInformation.ComputerName
        ' xdg-open passes the URL to the desktop's default handler.
        Process.Start("xdg-open", "http://" & comp & "/solvefen6/default.htm")
        Me.Close()
    End Sub
End Class
