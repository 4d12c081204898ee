''' <summary>
''' An SMTP server on a loopback port for the mail the web app sends: Python's standard smtpd
''' debugging server, which prints each message it receives.
''' </summary>
Public Class MailSink
    Implements IDisposable

    Public ReadOnly Port As Integer
    Private ReadOnly server As Process
    Private ReadOnly received As New Text.StringBuilder

    ''' <summary>On the given port, or on a free one.</summary>
    Public Sub New(Optional ByVal port As Integer = 0)
        If port = 0 Then
            Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            port = CType(listener.LocalEndpoint, IPEndPoint).Port
            listener.Stop()
        End If
        Me.Port = port
        server = Process.Start(New ProcessStartInfo("python3", "-u -W ignore -m smtpd -n -c DebuggingServer 127.0.0.1:" & port) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        AddHandler server.OutputDataReceived, Sub(sender, e)
                                                  SyncLock received
                                                      received.AppendLine(e.Data)
                                                  End SyncLock
                                              End Sub
        server.BeginOutputReadLine()
        Assert.True(InstallCopy.WaitUntil(Function() Listening(), 10))
    End Sub

    Private Function Listening() As Boolean
        Try
            Using client As New Sockets.TcpClient("127.0.0.1", Port)
                Return True
            End Using
        Catch ex As Sockets.SocketException
            Return False
        End Try
    End Function

    ''' <summary>Everything received so far, headers and bodies, once it holds the given text.</summary>
    Public Function WaitFor(ByVal text As String, Optional ByVal seconds As Integer = 20) As String
        InstallCopy.WaitUntil(Function() Messages().Contains(text), seconds)
        Return Messages()
    End Function

    Public Function Messages() As String
        SyncLock received
            Return received.ToString()
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        server.WaitForExit(5000)
    End Sub

End Class
