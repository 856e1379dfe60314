Public Class Tests

    Private Shared Function RunInstaller(ByVal argument As String) As Process
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ConsoleApplication1.exe") & """ """ & argument & """")
        start.UseShellExecute = False
        start.RedirectStandardInput = True
        start.RedirectStandardOutput = True
        Dim installer As Process = Process.Start(start)
        installer.StandardInput.Close()
        Return installer
    End Function

    <Fact>
    Public Sub InstallerWritesTheSettingsThatCalveRixReads()
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Dim settingsfile As String = Path.Combine(folder, "settings.ini")
        Dim installer As Process = RunInstaller(settingsfile & ",2,1,0,7,1,0,1,0,1,1")
        Assert.True(installer.WaitForExit(30000))
        Assert.Equal(New String() {"0", "0", "60", "0", "1", "0", "0", "1", "0", "1", "0", "1", "1"},
                     getsettings(settingsfile).ToArray())
    End Sub

    <Fact>
    Public Sub InstallerReportsTooFewFieldsAndWritesNothing()
        Dim settingsfile As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim installer As Process = RunInstaller(settingsfile & ",2")
        Dim output As String = installer.StandardOutput.ReadToEnd()
        Assert.True(installer.WaitForExit(30000))
        Assert.Contains("problem saving settings", output)
        Assert.False(File.Exists(settingsfile))
    End Sub

    ' A proxy that answers the plain-http reachability check with 200 and refuses the https
    ' tunnel to the sign-in server.
    Private Shared Sub Answer(ByVal listener As TcpListener)
        Try
            Do
                Using client As TcpClient = listener.AcceptTcpClient()
                    Dim stream As NetworkStream = client.GetStream()
                    Dim requestline As String = New StreamReader(stream).ReadLine()
                    Dim reply As String = If(requestline.StartsWith("CONNECT"), "HTTP/1.1 403 Forbidden", "HTTP/1.1 200 OK")
                    Dim bytes As Byte() = Text.Encoding.ASCII.GetBytes(reply & vbCrLf & "Content-Length: 0" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                    stream.Write(bytes, 0, bytes.Length)
                End Using
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    <Fact>
    Public Sub AuthlogicTellsNoServerFromNoInternet()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim proxy As IWebProxy = WebRequest.DefaultWebProxy
        Try
            WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port & "/")
            Dim answering As New Thread(Sub() Answer(listener))
            answering.IsBackground = True
            answering.Start()
            Assert.Equal(2, authlogic("user@example.com", "key"))
            listener.Stop()
            Assert.Equal(1, authlogic("user@example.com", "key"))
        Finally
            listener.Stop()
            WebRequest.DefaultWebProxy = proxy
        End Try
    End Sub

End Class
