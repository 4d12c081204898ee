''' <summary>
''' The web host's start script serving a fresh copy of the install folder on a free loopback port,
''' shared by the web tests; each test browses in its own session.
''' </summary>
Public Class WebHost
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "solvefen-web-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly port As Integer
    Private ReadOnly host As Process

    Public Sub New()
        Dim install = InstallCopy.InstallFolder()
        InstallCopy.Run("cp", "-r """ & install & """ """ & Folder & """")
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim script = Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(install)), "start-web.sh")
        host = Process.Start(New ProcessStartInfo("bash", """" & script & """ " & port & " """ & Folder & """") With {.UseShellExecute = False})
        ' The first request waits for Mono to start the application and compile the page.
        Assert.True(InstallCopy.WaitUntil(Function() Reachable(), 120))
    End Sub

    Private Function Reachable() As Boolean
        Try
            Return New Browser(Me).Get("_engine/keyprompt.aspx").Contains("btnEvaluate")
        Catch ex As WebException
            Return False
        End Try
    End Function

    Public Function Url(ByVal relative As String) As String
        Return "http://127.0.0.1:" & port & "/solvefen6/" & relative
    End Function

    Public Function FilePath(ByVal relative As String) As String
        Return Path.Combine(Folder, relative)
    End Function

    ''' <summary>A new session in which the key prompt's Evaluate has started the evaluation.</summary>
    Public Function EvaluatingBrowser(Optional ByVal edition As String = "Enterprise Edition") As Browser
        Dim browser As New Browser(Me)
        browser.Get("_engine/keyprompt.aspx")
        browser.Post("__EVENTTARGET=btnEvaluate", "lstEvalEdition=" & edition)
        Return browser
    End Function

    ''' <summary>"Create project" on the manage page's New tab, from the Help System template.</summary>
    Public Function CreateProject(ByVal browser As Browser, ByVal name As String) As String
        browser.Get("_engine/default.aspx")
        Return browser.Post("txtTemplate=template_help system", "txtCreateProjectName=" & name, "btnCreateProject=Create")
    End Function

    ''' <summary>An admin in a new project made from the template, on its shell page.</summary>
    Public Function AdminBrowser(ByVal project As String) As Browser
        Dim browser = EvaluatingBrowser()
        CreateProject(browser, project)
        browser.Get(project & "/default.aspx?username=admin")
        Return browser
    End Function

    ''' <summary>Runs SQL with sqlite3 on a database of the served folder; returns what it prints.</summary>
    Public Function Sql(ByVal database As String, ByVal statement As String) As String
        Return InstallCopy.Run("sqlite3", """" & FilePath(database) & """ """ & statement.Replace("""", "\""") & """").Trim()
    End Function

    Public Function ApplicationProperty(ByVal name As String) As String
        Return Sql("_engine/config/Application.sdf", "SELECT value FROM _ApplicationProperties WHERE name = '" & name & "'")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        InstallCopy.Run("kill", "-TERM " & host.Id)
        host.WaitForExit(20000)
        Directory.Delete(Folder, True)
    End Sub

End Class

<CollectionDefinition("web host")>
Public Class WebHostCollection
    Implements ICollectionFixture(Of WebHost)
End Class

''' <summary>A browser session: gets pages and posts their forms back with their hidden fields.</summary>
Public Class Browser

    Private ReadOnly site As WebHost
    Private ReadOnly cookies As New CookieContainer
    Public Address As String
    Public Html As String

    Public Sub New(ByVal site As WebHost)
        Me.site = site
    End Sub

    Public Function [Get](ByVal relative As String) As String
        Return Send(site.Url(relative), Nothing)
    End Function

    ''' <summary>Posts the last page's form: its hidden fields, then the given "name=value" fields.</summary>
    Public Function Post(ParamArray ByVal fields() As String) As String
        Dim values = FormFields(fields)
        Dim action = Attribute(Regex.Match(Html, "<form[^>]*>").Value, "action")
        Return Send(New Uri(New Uri(Address), action).ToString(),
                    String.Join("&", values.Select(Function(v) Uri.EscapeDataString(v.Key) & "=" & Uri.EscapeDataString(v.Value))))
    End Function

    ''' <summary>The last page's hidden fields, then the given "name=value" fields.</summary>
    Private Function FormFields(ByVal fields() As String) As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(Html, "<input[^>]*type=""hidden""[^>]*>")
            values(Attribute(input.Value, "name")) = Attribute(input.Value, "value")
        Next
        For Each field In fields
            values(field.Substring(0, field.IndexOf("="))) = field.Substring(field.IndexOf("=") + 1)
        Next
        Return values
    End Function

    ''' <summary>A post to the engine's ajax page, as the project pages' ajaxaction() sends it.</summary>
    Public Function Ajax(ParamArray ByVal fields() As String) As String
        [Get]("_engine/ajaxaction.aspx")
        Return Post(fields)
    End Function

    Private Shared Function Attribute(ByVal tag As String, ByVal name As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(tag, "\s" & name & "=""([^""]*)""").Groups(1).Value)
    End Function

    Private Function Send(ByVal url As String, ByVal form As String) As String
        Dim request = CType(WebRequest.Create(url), HttpWebRequest)
        request.CookieContainer = cookies
        request.Timeout = 120000
        If form IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Using writer As New StreamWriter(request.GetRequestStream())
                writer.Write(form)
            End Using
        End If
        Dim response As WebResponse
        Try
            response = request.GetResponse()
        Catch ex As WebException When ex.Response IsNot Nothing
            response = ex.Response ' an error page, as a browser shows it
        End Try
        Using reader As New StreamReader(response.GetResponseStream())
            Address = response.ResponseUri.ToString()
            Html = reader.ReadToEnd()
        End Using
        response.Close()
        Return Html
    End Function

    ''' <summary>Posts the last page's form as multipart/form-data, as its upload control makes it, with a file when fileField is given; returns the response's bytes (a page is kept in Html).</summary>
    Public Function PostMultipart(ByVal fileField As String, ByVal fileName As String, ByVal content As Byte(), ParamArray ByVal fields() As String) As Byte()
        Dim values = FormFields(fields)
        Dim boundary = Guid.NewGuid().ToString("N"), body As New MemoryStream
        Dim write = Sub(s As String) body.Write(Text.Encoding.UTF8.GetBytes(s), 0, Text.Encoding.UTF8.GetByteCount(s))
        For Each v In values
            write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & v.Key & """" & vbCrLf & vbCrLf & v.Value & vbCrLf)
        Next
        If fileField IsNot Nothing Then
            write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & fileField & """; filename=""" & fileName & """" & vbCrLf & vbCrLf)
            body.Write(content, 0, content.Length)
            write(vbCrLf)
        End If
        write("--" & boundary & "--" & vbCrLf)
        Dim request = CType(WebRequest.Create(New Uri(New Uri(Address), Attribute(Regex.Match(Html, "<form[^>]*>").Value, "action"))), HttpWebRequest)
        request.CookieContainer = cookies
        request.Timeout = 120000
        request.Method = "POST"
        request.ContentType = "multipart/form-data; boundary=" & boundary
        Using stream = request.GetRequestStream()
            body.WriteTo(stream)
        End Using
        Dim bytes As New MemoryStream
        Using response = request.GetResponse()
            response.GetResponseStream().CopyTo(bytes)
            If response.ContentType.StartsWith("text/html") Then Html = Text.Encoding.UTF8.GetString(bytes.ToArray())
        End Using
        Return bytes.ToArray()
    End Function

End Class
