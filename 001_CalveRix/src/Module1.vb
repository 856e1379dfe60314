' Holds the shared helpers behind the windows: the settings list and its file beside the
' executable, credential checks against a remote endpoint, message boxes, browser launching and
' control of a Windows service. Authentication runs validateauthform first, then authlogic.
' authlogic probes connectivity before calling authenticate and folds the outcome, including any
' exception, into a numeric code. Each service helper opens a fresh ServiceController for the same
' service name, and the restart and toggle decisions rest on the service's current status.
Imports System.Xml
Imports System.Net
Imports System.IO
Imports System.ServiceProcess
Imports System.Reflection


Module Module1
    Public publicsettingsarray As ArrayList

    Public Function getappname() As String
        Return "CalveRix 1.0"
    End Function

    Public Function getsettingsfilepath() As String
        Return getinstalldir() + "\settings.ini"
    End Function

    ''' <summary>
    ''' Returns 0 on success, 1 when the probe fails, 2 when authenticate throws and 3 when it
    ''' returns False. The later checks require connected, so a failed probe keeps 1, and
    ''' authenticate is never called without a connection.
    ''' </summary>
    Public Function authlogic(ByVal email As String, ByVal apikey As String) As Integer
        Dim connected As Boolean = IsConnectionAvailable()
        Dim sentauth As Boolean = False
        Dim auth As Boolean = False
        If connected Then
            Try
                auth = authenticate(email, apikey)
                sentauth = True
            Catch ex As Exception
                auth = False
                sentauth = False
            End Try
        End If
        Dim returnvalue As Integer = 0
        If connected = False Then returnvalue = 1
        If connected = True And sentauth = False Then returnvalue = 2
        If connected = True And sentauth = True And auth = False Then returnvalue = 3
        Return returnvalue
    End Function

    ''' <summary>
    ''' Appends the optional exception text and defaults the title to the application name. For
    ''' example, errmsg("Failed", "timeout") shows "Failed Exception:timeout " in critical style.
    ''' </summary>
    Public Sub errmsg(ByVal msg As String, Optional ByVal ex As String = "", Optional ByVal title As String = "", Optional ByVal boxstyle As MsgBoxStyle = MsgBoxStyle.Critical)
        If title = "" Then title = getappname()
        Dim exception As String = ""
        If ex <> "" Then exception = " Exception:" + ex + " "
        MsgBox(msg + exception, boxstyle, title)
    End Sub

    Public Function validateauthform(ByVal email As String, ByVal apikey As String) As Boolean
        Dim output As Boolean = True
        ' When both fields are empty the user gets one combined prompt; otherwise each missing
        ' field gets its own prompt, so one or two boxes may appear before False is returned.
        If email = "" And apikey = "" Then
            MsgBox("Email Address and API Key are required.", vbInformation, "Authentication")
            output = False
        Else
            If email = "" Then
                MsgBox("Email Address is required.", vbInformation, "Authentication")
                output = False
            End If
            If apikey = "" Then
                MsgBox("API Key is required.", vbInformation, "Authentication")
                output = False
            End If
        End If
        Return output
    End Function

    Public Function authenticate(ByVal email As String, ByVal apikey As String) As Boolean
        Dim request As HttpWebRequest
        Dim response As HttpWebResponse = Nothing
        ' Both values are escaped into the query string. If(...) turns a Nothing argument into an
        ' empty string, so EscapeDataString does not throw.
        request = DirectCast(WebRequest.Create("https://secure.jalvolio.com/public/auth.aspx?usr=" & Uri.EscapeDataString(If(email, "")) & "&pwd=" & Uri.EscapeDataString(If(apikey, ""))), HttpWebRequest)
        ' Get response
        response = DirectCast(request.GetResponse(), HttpWebResponse)
        ' Get the response stream into a reader
        Dim xmlread As XmlTextReader = New XmlTextReader(response.GetResponseStream())
        ' A Nothing resolver stops the reader from fetching external entities or DTDs that the
        ' reply refers to.
        xmlread.XmlResolver = Nothing
        Dim XmlDoc As XmlDocument = New XmlDocument()
        ' Closing the response, and with it the stream the reader reads, frees its connection.
        Try
            XmlDoc.Load(xmlread)
        Finally
            response.Close()
        End Try
        ' The flag is read at a fixed position: the document's second child node, its first child,
        ' then that node's second child. Any other shape gives a missing node and throws, which
        ' authlogic reports as code 2. The comparison with "True" is case-sensitive.
        Dim text As String = XmlDoc.ChildNodes(1).ChildNodes(0).ChildNodes(1).InnerText
        If text = "True" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Any successful response from a fixed public address counts as internet access. DNS failures,
    ''' timeouts and error statuses all surface as exceptions and give False.
    ''' </summary>
    Public Function IsConnectionAvailable() As Boolean
        Dim objUrl As New System.Uri("http://www.google.com/")
        Dim objWebReq As System.Net.WebRequest
        objWebReq = System.Net.WebRequest.Create(objUrl)
        Dim objResp As System.Net.WebResponse
        Try
            objResp = objWebReq.GetResponse
            objResp.Close()
            objWebReq = Nothing
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub savesettingstofile(ByVal settingsarray As ArrayList)
        ' Overwrites the file with each item's text on its own line, so the index order matches
        ' what getsettings reads back.
        Dim sw As New StreamWriter(getsettingsfilepath())
        For Each setting As Object In settingsarray
            sw.WriteLine(setting)
        Next
        sw.Close()
    End Sub

    Public Function getservicestatus() As Integer
        Dim servicestatus As Integer = 0
        Try
            Dim JalvoLioMonitoringService As New ServiceController("JalvoLio Monitoring")
            ' The status is kept as its integer value. 0 is not a ServiceControllerStatus member,
            ' so a missing service or an access failure compares unequal to both Running and
            ' Stopped in the callers.
            servicestatus = JalvoLioMonitoringService.Status
        Catch ex As Exception
            servicestatus = 0
        End Try
        Return servicestatus
    End Function

    Public Sub openwebpage(ByVal url As String)
        Try
            System.Diagnostics.Process.Start(url)
        Catch ex As Exception
            MsgBox("Problem Opening Browser, please try again or visit " + url + " Exception:" + ex.Message)
        End Try
    End Sub
    Public Function restartservice() As Boolean
        If getservicestatus() = ServiceControllerStatus.Running Then
            If stopservice() = True Then
                If (startservice() = True) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Public Function startservice() As Boolean
        Try
            Dim JalvoLioMonitoringService As New ServiceController("JalvoLio Monitoring")
            JalvoLioMonitoringService.Start()
            ' Waits at most 30 seconds for the service to report Running; a service that does not
            ' (for example one that fails and stops again) throws a timeout, which returns False.
            JalvoLioMonitoringService.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30))
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function stopservice() As Boolean
        Try
            Dim JalvoLioMonitoringService As New ServiceController("JalvoLio Monitoring")
            ' Stop throws when the service cannot be stopped, and the wait throws after 30 seconds
            ' without reaching Stopped; both cases return False.
            JalvoLioMonitoringService.Stop()
            JalvoLioMonitoringService.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30))
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function serviceonoff() As Boolean
        Dim success As Boolean = False
        ' The status is queried again for the second test. A service that changes state between
        ' the two calls, or sits in a pending state, leaves success False and nothing is done.
        If getservicestatus() = ServiceControllerStatus.Running Then
            success = stopservice()
        ElseIf getservicestatus() = ServiceControllerStatus.Stopped Then
            success = startservice()
        End If
        Return success
    End Function

    ''' <summary>
    ''' Returns the folder of the entry executable with no trailing backslash. For example,
    ''' C:\Apps\CalveRix.exe gives C:\Apps.
    ''' </summary>
    Function getinstalldir() As String
        Dim location As String = Assembly.GetEntryAssembly().Location
        Dim lastbackslash As Integer = location.LastIndexOf("\"c)
        Return location.Substring(0, lastbackslash)
    End Function

    Function getsettings(ByVal filepath As String) As ArrayList
        Dim settings As New ArrayList
        ' Create an instance of StreamReader to read from a file.
        Dim sr As StreamReader = New StreamReader(filepath)
        Dim line As String
        ' Read the lines from the file until the end 
        ' of the file is reached.
        line = sr.ReadLine()
        ' Every line, blank ones included, becomes one item in file order. An absent file makes
        ' the StreamReader constructor throw to the caller.
        Do While Not (line Is Nothing)
            settings.Add(line)
            line = sr.ReadLine()
        Loop
        sr.Close()
        Return settings
    End Function

End Module
