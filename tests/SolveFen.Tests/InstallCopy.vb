' The desktop programs run as a user runs them: from a fresh copy of the install folder, with
' MONO_IOMAP=all, under the X display that the test command starts, with a recording stand-in for
' xdg-open (the browser) first on PATH. xdotool finds their windows and presses their controls.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class InstallCopy
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "solvefen-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly BrowserLog As String = Folder & "-browser.log"
    Private ReadOnly browserFolder As String = Folder & "-bin"

    Public Sub New()
        Directory.CreateDirectory(Folder)
        For Each f In Directory.GetFiles(InstallFolder())
            File.Copy(f, Path.Combine(Folder, Path.GetFileName(f)))
        Next
        Directory.CreateDirectory(browserFolder)
        File.WriteAllText(Path.Combine(browserFolder, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$@"" >> '" & BrowserLog & "'" & vbLf)
        Run("chmod", "+x " & Path.Combine(browserFolder, "xdg-open"))
    End Sub

    ''' <summary>out/solvefen6, found upward from the test assembly.</summary>
    Friend Shared Function InstallFolder() As String
        Dim dir = Path.GetDirectoryName(GetType(InstallCopy).Assembly.Location)
        Do Until Directory.Exists(Path.Combine(dir, "out", "solvefen6"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return Path.Combine(dir, "out", "solvefen6")
    End Function

    Public Function FilePath(ByVal name As String) As String
        Return Path.Combine(Folder, name)
    End Function

    Public Function BrowserCalls() As String()
        Return If(File.Exists(BrowserLog), File.ReadAllLines(BrowserLog), New String() {})
    End Function

    ''' <summary>Starts a program; with emptyRegistry, Mono's registry is a new, empty one.</summary>
    Public Function Start(ByVal exe As String, Optional ByVal emptyRegistry As Boolean = False) As Process
        Dim info As New ProcessStartInfo("mono", FilePath(exe)) With {.UseShellExecute = False, .WorkingDirectory = Folder}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        If emptyRegistry Then info.EnvironmentVariables("MONO_REGISTRY_PATH") = browserFolder
        info.EnvironmentVariables("PATH") = browserFolder & ":" & Environment.GetEnvironmentVariable("PATH")
        Return Process.Start(info)
    End Function

    ''' <summary>Runs this test's own code with the browser stand-in first on PATH.</summary>
    Public Sub WithBrowserOnPath(ByVal action As Action)
        Dim path = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", browserFolder & ":" & path)
        Try
            action()
        Finally
            Environment.SetEnvironmentVariable("PATH", path)
        End Try
    End Sub

    Public Shared Function WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 30) As Boolean
        Dim timeout = Date.Now.AddSeconds(seconds)
        Do Until condition()
            If Date.Now > timeout Then Return False
            Threading.Thread.Sleep(200)
        Loop
        Return True
    End Function

    ''' <summary>The id of the visible window with this exact title, once it is shown.</summary>
    Public Shared Function WaitForWindow(ByVal title As String) As String
        Dim id = Run("timeout", "30 xdotool search --sync --onlyvisible --name ""^" & title & "$""").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.NotEmpty(id)
        Threading.Thread.Sleep(1000)
        Return id(0)
    End Function

    ''' <summary>Clicks a point given in the form's design size; Mono scales the form to its font.</summary>
    Public Shared Sub Click(ByVal window As String, ByVal x As Integer, ByVal y As Integer, ByVal designWidth As Integer, ByVal designHeight As Integer)
        Dim geometry = Run("xdotool", "getwindowgeometry --shell " & window)
        Dim width = CInt(geometry.Split({"WIDTH="}, StringSplitOptions.None)(1).Split(CChar(vbLf))(0))
        Dim height = CInt(geometry.Split({"HEIGHT="}, StringSplitOptions.None)(1).Split(CChar(vbLf))(0))
        Run("xdotool", "mousemove --window " & window & " " & (x * width \ designWidth) & " " & (y * height \ designHeight) & " click 1")
    End Sub

    Public Shared Sub PressEnter(ByVal window As String)
        Run("xdotool", "key --window " & window & " Return")
    End Sub

    Friend Shared Function Run(ByVal exe As String, ByVal args As String) As String
        Dim info As New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p = Process.Start(info)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Run("pkill", "-f " & Folder)
        WaitUntil(Function() Run("pgrep", "-f " & Folder) = "", 10)
        Directory.Delete(Folder, True)
        Directory.Delete(browserFolder, True)
        If File.Exists(BrowserLog) Then File.Delete(BrowserLog)
    End Sub

End Class
