''' <summary>
''' Runs the installer console program under mono and checks the settings file it writes, then tests
''' authlogic against a local TCP listener that plays both web proxy and sign-in server.
''' RunInstaller is shared by the two installer tests. The third test changes process-wide web
''' settings (the default proxy and a prefix route through ToListener), and its Finally block
''' restores the proxy and zeroes ToListener.Port.
''' </summary>
Public Class Tests

    Private Shared Function RunInstaller(ByVal argument As String) As Process
        ' The whole argument is wrapped in quotes so that mono passes it to the program as one
        ' argument, with the path and the comma-separated fields together.
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ConsoleApplication1.exe") & """ """ & argument & """")
        start.UseShellExecute = False
        start.RedirectStandardInput = True
        start.RedirectStandardOutput = True
        Dim installer As Process = Process.Start(start)
        ' Closing stdin at once means any console read in the installer gets end of input instead
        ' of waiting forever.
        installer.StandardInput.Close()
        Return installer
    End Function

    <Fact>
    Public Sub InstallerWritesTheSettingsThatCalveRixReads()
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Dim settingsfile As String = Path.Combine(folder, "settings.ini")
        ' Ten values follow the path, yet the expected settings list below has thirteen entries.
        Dim installer As Process = RunInstaller(settingsfile & ",2,1,0,7,1,0,1,0,1,1")
        Assert.True(installer.WaitForExit(30000))
        Assert.Equal(New String() {"0", "0", "60", "0", "1", "0", "0", "1", "0", "1", "0", "1", "1"},
                     getsettings(settingsfile).ToArray())
    End Sub

    <Fact>
    Public Sub InstallerReportsTooFewFieldsAndWritesNothing()
        Dim settingsfile As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        ' Only one field follows the path, which the installer must reject.
        Dim installer As Process = RunInstaller(settingsfile & ",2")
        ' Output is read to the end before waiting, so a full output pipe cannot stall the child
        ' while the test waits on it.
        Dim output As String = installer.StandardOutput.ReadToEnd()
        Assert.True(installer.WaitForExit(30000))
        Assert.Contains("problem saving settings", output)
        Assert.False(File.Exists(settingsfile))
    End Sub

    ' A proxy that answers the plain-http reachability check with 200 and refuses the https
    ' tunnel to the sign-in server. Sent here by ToListener, the sign-in request for
    ' user@example.com with key "key" gets the reply that the sign-in server gives on success.
    Private Shared Sub Answer(ByVal listener As TcpListener)
        Try
            Do
                Using client As TcpClient = listener.AcceptTcpClient()
                    Dim stream As NetworkStream = client.GetStream()
                    Dim requestline As String = New StreamReader(stream).ReadLine()
                    ' A CONNECT request is how an https request asks a proxy for a tunnel, so
                    ' refusing it makes every https request through this proxy fail.
                    Dim reply As String = If(requestline.StartsWith("CONNECT"), "HTTP/1.1 403 Forbidden", "HTTP/1.1 200 OK")
                    ' The trailing space matches the space before the HTTP version, so a longer
                    ' password value does not match.
                    Dim body As String = If(requestline.Contains("/public/auth.aspx?usr=user%40example.com&pwd=key "), "<?xml version=""1.0""?><auth><user><email/><valid>True</valid></user></auth>", "")
                    ' The text is ASCII, so body.Length is also the body's byte count.
                    Dim bytes As Byte() = Text.Encoding.ASCII.GetBytes(reply & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & body)
                    stream.Write(bytes, 0, bytes.Length)
                End Using
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    ' While Port is set, sends requests for the sign-in server to that local port over plain http.
    Private Class ToListener
        Implements IWebRequestCreate
        ''' <summary>
        ''' Zero leaves each URI unchanged.
        ''' </summary>
        Public Shared Port As Integer
        Public Function Create(ByVal uri As Uri) As WebRequest Implements IWebRequestCreate.Create
            Return WebRequest.CreateDefault(If(Port = 0, uri, New Uri("http://127.0.0.1:" & Port & uri.PathAndQuery)))
        End Function
    End Class

    <Fact>
    Public Sub AuthlogicSignsInAndTellsNoServerFromNoInternet()
        ' Port 0 lets the system pick a free port, which is then read back from LocalEndpoint.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim proxy As IWebProxy = WebRequest.DefaultWebProxy
        Try
            WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port & "/")
            Dim answering As New Thread(Sub() Answer(listener))
            answering.IsBackground = True
            answering.Start()
            ' The plain http check succeeds but the https tunnel is refused, and that case returns
            ' 2.
            Assert.Equal(2, authlogic("user@example.com", "key"))
            WebRequest.RegisterPrefix("https://secure.jalvolio.com/", New ToListener())
            ToListener.Port = CType(listener.LocalEndpoint, IPEndPoint).Port
            For attempt As Integer = 1 To 3
                ' Each call runs as a task, so a hang fails the test after 20 seconds. Three calls
                ' also catch a hang that only shows up after earlier sign-ins.
                Dim signin As Tasks.Task(Of Integer) = Tasks.Task.Run(Function() authlogic("user@example.com", "key"))
                Assert.True(signin.Wait(20000), "sign-in " & attempt & " hangs")
                Assert.Equal(0, signin.Result)
            Next
            listener.Stop()
            ' With the listener stopped, the plain http check fails as well, and that case returns
            ' 1.
            Assert.Equal(1, authlogic("user@example.com", "key"))
        Finally
            ' A registered prefix cannot be removed, so zeroing Port is what turns the route back
            ' into a pass-through.
            ToListener.Port = 0
            listener.Stop()
            WebRequest.DefaultWebProxy = proxy
        End Try
    End Sub

End Class
