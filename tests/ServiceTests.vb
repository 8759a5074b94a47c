' The service mode as a process of its own, on the stand-ins: registration, the status port,
' the dialer port and the service state the status window reads.
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.Threading

Module ServiceTests

    ''' <summary>
    ''' The service process, started once in RunAll and killed either by ServiceStateFollowsProcess
    ''' or by RunAll's Finally if a test ends early.
    ''' </summary>
    Private oService As Process
    Private sToken As String = ""
    ''' <summary>
    ''' Status-port connection opened by ServiceRegistersAndSendsLines and read again by
    ''' DialerChecksTokenAndUnit, which watches it for the calls the service reports.
    ''' </summary>
    Private oStatus As StreamReader
    Private oStatusWriter As StreamWriter

    Public Sub RunAll()
        oService = StartMono(Path.Combine(Repo(), "src", "bin", "Debug", "net48", "selnoTor_TAPI.exe"), "service")
        Try
            Run("ServiceRegistersAndSendsLines", AddressOf ServiceRegistersAndSendsLines)
            Run("DialerChecksTokenAndUnit", AddressOf DialerChecksTokenAndUnit)
            Run("ServiceStateFollowsProcess", AddressOf ServiceStateFollowsProcess)
        Finally
            If Not oService.HasExited Then oService.Kill()
        End Try
    End Sub

    Private Function ServiceState() As ServiceControllerStatus
        Dim oController As New ServiceController("selnoTor TAPI")
        oController.Refresh()
        Return oController.Status
    End Function

    ''' <summary>
    ''' Reads status lines until one starts with sStart and returns that line; every line passed
    ''' over is added to oSeen for the caller to inspect.
    ''' </summary>
    Private Function ReadStatusUntil(ByVal sStart As String, ByVal oSeen As List(Of String)) As String
        Do
            Dim sLine As String = oStatus.ReadLine()
            If sLine Is Nothing Or sLine.StartsWith(sStart) Then Return sLine
            oSeen.Add(sLine)
        Loop
    End Function

    Private Sub ServiceRegistersAndSendsLines()
        For i As Integer = 1 To 300
            If Posts().Contains("token=") Then Exit For
            Thread.Sleep(100)
        Next
        sToken = Posts().Substring(Posts().IndexOf("token=") + 6, 16)
        Equal(ServiceControllerStatus.Running, ServiceState(), "service state")

        ' 9396 is the status port of the rewritten sample settings, the value ReadSettings also
        ' expects.
        Dim oClient As New TcpClient("127.0.0.1", 9396)
        oClient.ReceiveTimeout = 15000
        oStatus = New StreamReader(oClient.GetStream())
        oStatusWriter = New StreamWriter(oClient.GetStream())
        oStatusWriter.WriteLine("REGISTER_STATUS") : oStatusWriter.Flush()
        Equal("REGISTER_STATUS_OK", oStatus.ReadLine(), "registration")
        Thread.Sleep(1500)
        oStatusWriter.WriteLine("GET_SERVICE_INIT_COMPLETED") : oStatusWriter.Flush()
        Dim oSeen As New List(Of String)
        ' All lines the service reports before SERVICE_INIT_COMPLETED are collected in oSeen; the
        ' expected lines come from the stubs TAPI_Lines.txt that StartMono hands to the service.
        ReadStatusUntil("SERVICE_INIT_COMPLETED", oSeen)
        Equal("LINE_INFO|0|Line 201 Anna Berger|201", oSeen.FirstOrDefault(Function(s) s.StartsWith("LINE_INFO")), "first line")
        Equal(3, oSeen.Where(Function(s) s.StartsWith("LINE_INFO")).Count, "lines")
        Equal("LINE_REGISTERED|3|3|Line 203 Clara Wolf|203|Clara Wolf|1", oSeen.LastOrDefault(Function(s) s.StartsWith("LINE_REGISTERED")), "last registered line")
        oStatusWriter.WriteLine("GET_SERVICE_VERSION") : oStatusWriter.Flush()
        Dim oVersion As Version = GetType(selnoTor.TAPI_Status.frmMain).Assembly.GetName().Version
        Equal("SERVICE_VERSION|" & oVersion.Major & "." & oVersion.Minor, oStatus.ReadLine(), "service version")
    End Sub

    Private Sub DialerChecksTokenAndUnit()
        Dim oDialer As New TcpClient("127.0.0.1", 9395)
        Dim oWriter As New StreamWriter(oDialer.GetStream())
        ' Three requests: one with a wrong token of 16 x's, one for unit 2 with the right token,
        ' and one valid request; only the third may place a call.
        oWriter.WriteLine("DIAL_DIALER|202|+49 (30) 555|1|" & New String("x"c, 16))
        oWriter.WriteLine("DIAL_DIALER|202|+49 (30) 556|2|" & sToken)
        oWriter.WriteLine("DIAL_DIALER|202|+49 (30) 123|1|" & sToken)
        oWriter.Flush()
        Dim oSeen As New List(Of String)
        ' ReadStatusUntil stops at the first LINE_MAKE_CALL, so this also shows that neither
        ' earlier request was dialed; "+49 (30) 123" reaches the line as 0030123.
        Equal(True, ReadStatusUntil("LINE_MAKE_CALL", oSeen).EndsWith("  202 -> 0030123"), "call made")
        ' Waits up to 10 s for the call to end; StartMono set TAPI_STUB_CALL_MS to 500.
        For i As Integer = 1 To 100
            If Posts().Contains("disconnected=True") Then Exit For
            Thread.Sleep(100)
        Next
        Dim sCall As String = Posts().Split({vbLf}, StringSplitOptions.None).Last(Function(s) s.Contains("disconnected=True"))
        ' In the post the same number appears as 030123, with the country code replaced by a
        ' leading 0.
        Equal(True, sCall.StartsWith("/rest/calls/call|dial=202&phone=030123&"), "call posted: " & sCall)
        Equal(False, Posts().Contains("phone=030555") Or Posts().Contains("phone=030556"), "wrong token or unit dialed")

        oWriter.WriteLine("DIAL_WEB|201|0301|1|" & New String("x"c, 16))
        oWriter.WriteLine("DIAL_WEB|201|0302|1|" & sToken)
        oWriter.Flush()
        ' Web requests get the same check: only the request carrying the registration token is
        ' dialed, and "0302" shows up as 00302.
        Equal(True, ReadStatusUntil("LINE_MAKE_CALL", oSeen).EndsWith("  201 -> 00302"), "web request dialed")
        oDialer.Close()
    End Sub

    Private Sub ServiceStateFollowsProcess()
        Equal(ServiceControllerStatus.Running, ServiceState(), "while running")
        oService.Kill()
        oService.WaitForExit()
        Equal(ServiceControllerStatus.Stopped, ServiceState(), "after the end")
    End Sub

End Module
