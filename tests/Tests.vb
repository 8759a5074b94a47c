' Tests of the program's jobs: run under Xvfb with MONO_IOMAP=all and MONO_EVENTLOG_TYPE set
' (see README). Prints one line per test and ends with "N passed, N failed".
Imports System.Reflection
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Tests

    Private iPassed As Integer
    Private iFailed As Integer
    ''' <summary>
    ''' Four folders above the test program's own folder; src and stubs are looked up from here.
    ''' </summary>
    Private ReadOnly sRepo As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Private ReadOnly sPosts As String = Path.Combine(Path.GetTempPath(), "tapi_test_posts.txt")
    ''' <summary>
    ''' Lets Fld, SetFld and CallPriv reach private and shared members as well as public instance
    ''' ones.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    <STAThread()>
    Sub Main()
        ' Any argument means this program was started as a child by ClientFirstUseSavesExtension
        ' with sClientArgs, so it acts as the client instead of running the tests.
        If Environment.GetCommandLineArgs().Length > 1 Then
            HostClient()
            Exit Sub
        End If
        ' The user's own TAPI.ini is kept as text and written back in the Finally; Nothing records
        ' that none existed, and in that case the file is deleted at the end.
        Dim sIni As String = cSettings.GetAppDataPath() & "TAPI.ini"
        Dim sSaved As String = If(File.Exists(sIni), File.ReadAllText(sIni), Nothing)
        ' The sample is rewritten below so each "=929" setting becomes "=939"; for example, port
        ' 9295 becomes 9395, matching the 9395 to 9397 that ReadSettings expects.
        Directory.CreateDirectory(cSettings.GetAppDataPath())
        ' The sample settings, moved to their own ports so a running program is not disturbed.
        File.WriteAllText(sIni, File.ReadAllText(Path.Combine(sRepo, "stubs", "TAPI.ini")).Replace(":9290/", ":9390/").Replace("=929", "=939").Replace("LineFilter=LINE*", "LineFilter=Line 20*").Replace("Status_StartDelay=0", "Status_StartDelay=1"))
        ' Starting with no posts file ensures the Posts() checks see only this run's requests.
        File.Delete(sPosts)
        Dim oRest As Process = StartMono(Path.Combine(sRepo, "stubs", "RestService", "bin", "Debug", "net48", "RestService.exe"), "9390 """ & sPosts & """")
        Try
            Run("IniRoundTrip", AddressOf IniRoundTrip)
            Run("ReadSettings", AddressOf ReadSettings)
            Run("ModeFromCommandLine", AddressOf ModeFromCommandLine)
            Run("TAPI_LinesFilterDuplicatesRegisterDial", AddressOf TAPI_LinesFilterDuplicatesRegisterDial)
            Run("REST_ConnectFillsStaff", AddressOf REST_ConnectFillsStaff)
            Run("SettingsSaveReadByClient", AddressOf SettingsSaveReadByClient)
            Run("CallMonitorShowsCall", AddressOf CallMonitorShowsCall)
            Run("ClientSettingsReinitAndCallMonitor", AddressOf ClientSettingsReinitAndCallMonitor)
            Run("TrayLeftClickOpensMenu", AddressOf TrayLeftClickOpensMenu)
            Run("StatusWindowFollowsService", AddressOf StatusWindowFollowsService)
            ' Must come after StatusWindowFollowsService, which expects the service to be stopped;
            ' ServiceTests starts the service and kills it again before returning.
            ServiceTests.RunAll()
            ' ClientFirstUseSavesExtension needs a missing TAPI.ini, so the test settings are held
            ' in memory and written back for ClientRestartOnReinit.
            Dim sTestIni As String = File.ReadAllText(sIni)
            File.Delete(sIni)
            Run("ClientFirstUseSavesExtension", AddressOf ClientFirstUseSavesExtension)
            File.WriteAllText(sIni, sTestIni)
            Run("ClientRestartOnReinit", AddressOf ClientRestartOnReinit)
        Finally
            oRest.Kill()
            If sSaved Is Nothing Then File.Delete(sIni) Else File.WriteAllText(sIni, sSaved)
        End Try
        Console.WriteLine(iPassed & " passed, " & iFailed & " failed")
        ' Exit code 0 only when no test failed, so a calling script can detect failures.
        Environment.Exit(If(iFailed = 0, 0, 1))
    End Sub

    Public Sub Run(ByVal sName As String, ByVal oTest As Action)
        Try
            oTest()
            iPassed += 1
            Console.WriteLine("PASS " & sName)
        Catch ex As Exception
            iFailed += 1
            ' Reflection calls through CallPriv wrap the real exception in a
            ' TargetInvocationException, so the inner one is printed when it is present.
            Console.WriteLine("FAIL " & sName & ": " & If(ex.InnerException, ex).ToString)
        End Try
    End Sub

    Public Sub Equal(ByVal oExpected As Object, ByVal oActual As Object, ByVal sWhat As String)
        ' Object.Equals compares the boxed values, so the expected value must have the same type
        ' as the actual one; for example, 60 matches an Integer but not a Double.
        If Not Object.Equals(oExpected, oActual) Then Throw New Exception(sWhat & ": expected <" & CStr(oExpected) & ">, got <" & CStr(oActual) & ">")
    End Sub

    ''' <summary>
    ''' A field, or a WithEvents control (a property in VB).
    ''' </summary>
    Public Function Fld(ByVal o As Object, ByVal sName As String) As Object
        ' Looks for a field first and falls back to a property of the same name; the name must be
        ' one of these on the object's own type.
        Dim oField As FieldInfo = o.GetType().GetField(sName, Flags)
        Return If(oField Is Nothing, o.GetType().GetProperty(sName, Flags).GetValue(o), oField.GetValue(o))
    End Function

    Public Sub SetFld(ByVal o As Object, ByVal sName As String, ByVal oValue As Object)
        o.GetType().GetField(sName, Flags).SetValue(o, oValue)
    End Sub

    Public Function CallPriv(ByVal o As Object, ByVal sName As String, ByVal ParamArray oArgs() As Object) As Object
        Return o.GetType().GetMethod(sName, Flags).Invoke(o, oArgs)
    End Function

    Public Function StartMono(ByVal sExe As String, ByVal sArgs As String, Optional ByVal sLines As String = Nothing) As Process
        Dim oInfo As New ProcessStartInfo("mono", """" & sExe & """ " & sArgs)
        oInfo.UseShellExecute = False
        oInfo.RedirectStandardOutput = True
        oInfo.WorkingDirectory = Path.GetDirectoryName(sExe)
        oInfo.EnvironmentVariables("TAPI_STUB_LINES") = If(sLines, Path.Combine(sRepo, "stubs", "TAPI_Lines.txt"))
        oInfo.EnvironmentVariables("TAPI_STUB_CALL_MS") = "500"
        Dim oProcess As Process = Process.Start(oInfo)
        Thread.Sleep(1000)
        Return oProcess
    End Function

    Public Function Repo() As String
        Return sRepo
    End Function

    Public Function Posts() As String
        Return If(File.Exists(sPosts), File.ReadAllText(sPosts), "")
    End Function

    Private Sub IniRoundTrip()
        ' A fresh file per run, so earlier contents cannot affect the counts checked below.
        cSettings.sINI_File = Path.Combine(Path.GetTempPath(), "tapi_test_" & Guid.NewGuid().ToString("N") & ".ini")
        cSettings.WriteIniItem("Port", "1", "Server")
        ' The same key in another case must replace the first value, not add a line; that is why
        ' the count below expects one line in Server plus one in Client, two in all.
        cSettings.WriteIniItem("port", "2", "Server")
        cSettings.WriteIniItem("Port", "3", "Client")
        Equal("2", cSettings.GetIniItem("PORT", "Server"), "key in any case, written once")
        Equal("3", cSettings.GetIniItem("Port", "Client"), "second section")
        Equal("", cSettings.GetIniItem("Missing", "Server"), "missing key")
        Equal("", cSettings.GetIniItem("Port", "None"), "missing section")
        Equal(2, File.ReadAllLines(cSettings.sINI_File).Count(Function(s) s.ToLower.StartsWith("port=")), "one line per key and section")
        File.Delete(cSettings.sINI_File)
    End Sub

    Private Sub ReadSettings()
        Dim frm As New frmMain
        ' bIsGUI is set before ReadSettings runs; the values checked below are the ones from the
        ' rewritten TAPI.ini written in Main.
        SetFld(frm, "bIsGUI", True)
        CallPriv(frm, "ReadSettings")
        Equal("9395", Fld(frm, "sDialer_Port"), "dialer port")
        Equal("9396", Fld(frm, "sStatus_Port"), "status port")
        Equal("9397", Fld(frm, "sActivityMonitor_Port"), "activity monitor port")
        Equal(60, Fld(frm, "iStartInSeconds_Status"), "status delay in seconds")
        Equal("tapi-secret", Fld(frm, "sPasswort"), "decrypted REST password")
        Equal("0049", Fld(frm, "sTAPI_CountryCode"), "country code")
        Equal("LINE 20", cTAPI.sTAPI_LineStartsWith, "line filter start")
        Equal("", cTAPI.sTAPI_LineEndsWith, "line filter end")
        Equal(True, Fld(frm, "bShowWindowOnStart"), "show window")
        frm.Dispose()
    End Sub

    Private Sub ModeFromCommandLine()
        Dim oSetMode As MethodInfo = GetType(frmMain).Assembly.GetType("selnoTor.TAPI_Status.Main").GetMethod("SetMode")
        ' Each case gives the expected mode followed by the arguments; the program name is put in
        ' front, as on a real command line, and only the client case has the pipe-separated
        ' argument.
        For Each sCase As String() In {New String() {"status"}, New String() {"service", "service"}, New String() {"client", "0|9298|2|german|http://127.0.0.1:9390/|tapi|tapi-secret|1|XNOX|0"}}
            Dim frm As New frmMain
            oSetMode.Invoke(Nothing, New Object() {frm, sCase.Skip(1).Prepend("selnoTor_TAPI.exe").ToArray()})
            ' Every mode except "status" sets the service flag, so the client case sets both
            ' flags.
            Equal(sCase(0) <> "status", frm.bIsService, sCase(0) & ": service flag")
            Equal(sCase(0) = "client", frm.bIsClient, sCase(0) & ": client flag")
            frm.Dispose()
        Next
    End Sub

    Private Sub TAPI_LinesFilterDuplicatesRegisterDial()
        ' The service starts the status server before TAPI; cTAPI reports to it.
        cStatusServer.StartServer("9386")
        Thread.Sleep(300)
        Dim sLines As String = Path.Combine(Path.GetTempPath(), "tapi_test_lines.txt")
        File.WriteAllLines(sLines, {"Line 201 Anna|201", "Line 202 Bernd|202", "Line 201 Copy|201", "Fax 300|300"})
        Environment.SetEnvironmentVariable("TAPI_STUB_LINES", sLines)
        Environment.SetEnvironmentVariable("TAPI_STUB_CONNECT_MS", "100")
        Environment.SetEnvironmentVariable("TAPI_STUB_CALL_MS", "100")
        For i As Integer = 0 To cTAPI.Staff.GetLength(0) - 1
            cTAPI.Staff(i, 0) = "" : cTAPI.Staff(i, 1) = "" : cTAPI.Staff(i, 2) = ""
        Next
        cTAPI.Staff(0, 0) = "Anna Berger" : cTAPI.Staff(0, 1) = "201" : cTAPI.Staff(0, 2) = "20-1"
        cTAPI.sTAPI_LineFilter = "LINE*" : cTAPI.sTAPI_LineStartsWith = "LINE" : cTAPI.sTAPI_LineEndsWith = ""

        Dim sError As String = ""
        Dim oTAPI As New cTAPI
        Equal(True, oTAPI.InitTAPI(sError, True, False, False), "lines found")
        Equal("ERROR_201", oTAPI.TAPI_Lines(2, 1), "duplicate extension marked")
        Equal(Nothing, oTAPI.TAPI_Lines(3, 0), "line outside the filter")
        ' The second InitTAPI call, with False as its first flag, registers the lines; the first
        ' call only filled TAPI_Lines.
        oTAPI.InitTAPI(sError, False, False, False)
        Equal("REGISTERED", oTAPI.TAPI_Lines(0, 2), "staff line registered")
        Equal("", oTAPI.TAPI_Lines(1, 2), "line without staff")
        Equal(1, cTAPI.iLineCountRegistered, "registered count")

        Dim iErrorLine As Integer = 99
        Dim oEnded As cTAPI_Line = Nothing
        AddHandler oTAPI.DialError, Sub(iLine As Integer, sNumber As String, sText As String) iErrorLine = iLine
        AddHandler oTAPI.CallDisconnected, Sub(oCall As cTAPI_Line) oEnded = oCall
        ' 999 is not a line of the file, so DialError is raised with line -1.
        oTAPI.Dial("999", "123")
        Equal(-1, iErrorLine, "dial from an unknown extension")
        oTAPI.Dial("201", "0301234")
        ' Waits up to 5 s for CallDisconnected; with the delays above, the call ends after about
        ' 200 ms.
        For i As Integer = 1 To 50
            If oEnded IsNot Nothing Then Exit For
            Thread.Sleep(100)
        Next
        Equal("0301234", oEnded?.CALL_Number, "ended call's number")
        Equal(True, oEnded.CALL_Outgoing And oEnded.CALL_End <> "", "outgoing call with an end")
        oTAPI.ShutDownTAPI(False)

        ' With a prefix no line has, InitTAPI fails and returns the German error text.
        cTAPI.sTAPI_LineStartsWith = "ISDN"
        Equal(False, New cTAPI().InitTAPI(sError, True, False, False), "no line passes the filter")
        Equal("Keine TAPI-Lines in Windows gefunden.", sError, "error text")
    End Sub

    Private Sub REST_ConnectFillsStaff()
        Dim frm As New frmMain
        SetFld(frm, "sURL", "http://127.0.0.1:9390/")
        SetFld(frm, "sBenutzer", "tapi")
        SetFld(frm, "sPasswort", "tapi-secret")
        SetFld(frm, "iTAPI_UnitNumber", 1)
        SetFld(frm, "iConnectionAttemptsMax", 1)
        SetFld(frm, "bDisableCertificateValidation", True)
        CallPriv(frm, "REST_Connect")
        Equal(False, Fld(frm, "bREST_Error_OnConnect"), "connect error")
        Dim oCheck As Security.RemoteCertificateValidationCallback = ServicePointManager.ServerCertificateValidationCallback
        Equal(True, oCheck(WebRequest.Create("https://127.0.0.1:9390/"), Nothing, Nothing, Security.SslPolicyErrors.RemoteCertificateChainErrors), "certificate error, configured server")
        Equal(False, oCheck(WebRequest.Create("https://localhost:9390/"), Nothing, Nothing, Security.SslPolicyErrors.RemoteCertificateChainErrors), "certificate error, other server")
        ServicePointManager.ServerCertificateValidationCallback = Nothing
        Equal("Anna Berger|201|20-1", cTAPI.Staff(0, 0) & "|" & cTAPI.Staff(0, 1) & "|" & cTAPI.Staff(0, 2), "first staff member")
        Equal("Clara Wolf", cTAPI.Staff(2, 0), "third staff member")
        Equal("", cTAPI.Staff(3, 0), "member of another unit left out")

        ' A web application too old to send staff_location_id.
        Dim oOld As New HttpListener
        oOld.Prefixes.Add("http://127.0.0.1:9391/")
        oOld.Start()
        Dim thOld As New Thread(Sub()
                                    Dim oContext As HttpListenerContext = oOld.GetContext()
                                    Dim b() As Byte = Text.Encoding.UTF8.GetBytes("<xml><staff id=""1"" staff_name=""Anna Berger"" direct_dial=""201""/></xml>")
                                    oContext.Response.OutputStream.Write(b, 0, b.Length)
                                    oContext.Response.Close()
                                End Sub)
        thOld.Start()
        SetFld(frm, "sURL", "http://127.0.0.1:9391/")
        CallPriv(frm, "REST_Connect")
        oOld.Stop()
        Equal(True, Fld(frm, "bREST_Error_OnConnect"), "connect error")
        ' This error goes to the "selnoTor-TAPI" event log, which Mono keeps according to
        ' MONO_EVENTLOG_TYPE; the newest entry is the one checked.
        Dim oEntries As EventLogEntryCollection = New EventLog("selnoTor-TAPI").Entries
        Equal("Die selnoTor-Version ist nicht mit selnoTor-TAPI kompatibel.", oEntries(oEntries.Count - 1).Message, "logged error")
        frm.Dispose()
    End Sub

    Private Sub SettingsSaveReadByClient()
        ' Done once with connector port 0 and once with 9298; each run picks a different
        ' extension, so the check shows that ReadSettings_Client reads the value for that port.
        For Each sPort As String In {"0", "9298"}
            Dim f As New frmSettings
            ' The Nothing entry checks that the dialog copes with a gap in the numbers list.
            f.sAllNumbers = {"201", Nothing, "203"}
            f.sConnector_Port = sPort
            f.sInternalCallNumber = "201"
            f.iTAPI_Mode = 1
            f.Show()
            Application.DoEvents()
            CType(Fld(f, "cboInternalNumber"), ComboBox).SelectedItem = If(sPort = "0", "203", "201")
            ' Combo box index 2 is read back as TAPI mode 3.
            CType(Fld(f, "cboTAPI_Mode"), ComboBox).SelectedIndex = 2
            CType(Fld(f, "chkRegisterLines"), CheckBox).Checked = True
            CType(Fld(f, "butSave"), Button).PerformClick()
            Equal(True, f.bSaved, "saved")
            Dim frm As New frmMain
            CallPriv(frm, "ReadSettings_Client", sPort)
            Equal(If(sPort = "0", "203", "201"), cTAPI.sInitInternalCallNumber, "extension read for connector port " & sPort)
            Equal(3, Fld(frm, "iTAPI_Mode"), "TAPI mode")
            Equal(True, Fld(frm, "bTAPI_RegisterLines"), "register lines")
            frm.Dispose()
        Next

        ' Saving with the same extension and mode as before must report bSaved False.
        Dim fSame As New frmSettings
        fSame.sAllNumbers = {"203"}
        fSame.sInternalCallNumber = "203"
        fSame.iTAPI_Mode = 3
        fSame.Show()
        Application.DoEvents()
        CType(Fld(fSame, "butSave"), Button).PerformClick()
        Equal(False, fSame.bSaved, "saved without a change")
    End Sub

    Private Sub CallMonitorShowsCall()
        cPers.LanguageID = 1
        Dim frm As New frmMain
        CallPriv(frm, "InitLanguage")
        CType(Fld(frm, "cmAnrufmonitor"), ToolStripMenuItem).Checked = True
        Dim oCall As New cTAPI_Line
        oCall.CALL_Number = "0301234"
        oCall.CALL_Active = True
        ' An active call that is not yet connected: the monitor shows it as external and incoming,
        ' with the number in blue.
        CallPriv(frm, "Refresh_CallMonitor", CallPriv(frm, "CallInfo", oCall, False))
        Dim frmCM As Object = Fld(frm, "frmCM")
        Equal(Fld(frm, "sExtern"), frmCM.lblCallType_Text, "call type")
        Equal(1, frmCM.lblInOut_ImageIndex, "incoming")
        Equal(Drawing.Color.Blue, frmCM.lblCallNumber_ForeColor, "not connected")
        Equal("0301234", CStr(frmCM.lblCallNumber_Text).Trim, "number")
        Equal(1.0, frmCM.Opacity, "shown")

        CallPriv(frm, "Refresh_CallMonitor", "")
        Equal(0.0, frmCM.Opacity, "hidden when the call ends")
        ' IniRoundTrip left sINI_File pointing at a temp file, so it is set back to the app-data
        ' TAPI.ini, where the monitor stores its position when it hides.
        cSettings.sINI_File = cSettings.GetAppDataPath() & "TAPI.ini"
        Equal(frmCM.Left & "|" & frmCM.Top, cSettings.GetIniItem("CallMonitor_Location", "Client"), "position stored")
        frm.Dispose()
    End Sub

    Private Sub TrayLeftClickOpensMenu()
        Dim frm As New frmMain
        Dim niMain As NotifyIcon = Fld(frm, "niMain")
        Dim cm As ContextMenuStrip = Fld(frm, "cm")
        niMain.ContextMenuStrip = cm
        ' The handler is called directly with a left-button click, so no real click on the tray is
        ' needed.
        CallPriv(frm, "niMain_MouseClick", niMain, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Equal(True, cm.Visible, "menu open")
        cm.Close()
        frm.Dispose()
    End Sub

    ''' <summary>
    ''' The status window from its start, with the service stopped (none runs yet). Its watcher
    ''' thread shows the state; the status image, set from that thread, would be redrawn there
    ''' and not on the window's thread.
    ''' </summary>
    Private Sub StatusWindowFollowsService()
        Dim frm As New frmMain
        ' The program opens it with ShowDialog, which makes the window before it is shown.
        Dim oHandle As IntPtr = frm.Handle
        Dim lblStatusType As Label = Fld(frm, "lblStatusType")
        ' Starting from Busy, the watcher thread has to change the image to Automatic; any redraw
        ' of the label from a thread other than the window's thread is recorded in bOtherThread.
        lblStatusType.ImageIndex = tapiStatusImage.Busy
        Dim oWindowThread As Thread = Thread.CurrentThread
        Dim bOtherThread As Boolean = False
        AddHandler lblStatusType.Invalidated, Sub() bOtherThread = bOtherThread Or Thread.CurrentThread IsNot oWindowThread
        frm.Show()
        Dim thWatch As Thread = Fld(frm, "thCheckRunningTapiService")
        WaitFor(Function() CType(Fld(frm, "lblStatus"), Label).Text = Fld(frm, "sStatusStoppedService") AndAlso lblStatusType.ImageIndex = tapiStatusImage.Automatic)
        Equal(Fld(frm, "sStatusStoppedService"), CType(Fld(frm, "lblStatus"), Label).Text, "status")
        Equal(False, bOtherThread, "status image set on the window's thread")
        ' Setting bOnShutdown ends the watcher thread's loop.
        SetFld(frm, "bOnShutdown", True)
        WaitFor(Function() Not thWatch.IsAlive)
        Equal(False, thWatch.IsAlive, "watcher ended")
        ' As the program's close does: the tray icon is not among the form's components here.
        CType(Fld(frm, "niMain"), NotifyIcon).Dispose()
        frm.Dispose()
    End Sub

    ''' <summary>
    ''' Polls for up to 10 s (100 × 100 ms) and processes window messages between polls; on timeout
    ''' it simply returns, leaving the check that follows to fail.
    ''' </summary>
    Private Sub WaitFor(ByVal oDone As Func(Of Boolean))
        For i As Integer = 1 To 100
            If oDone() Then Exit Sub
            Application.DoEvents()
            Thread.Sleep(100)
        Next
    End Sub

    ''' <summary>
    ''' The client's Init, the first-use settings dialog choosing another extension, the re-init
    ''' it starts, and a call on the new extension in the call monitor. Uses the stand-in lines of
    ''' TAPI_LinesFilterDuplicatesRegisterDial.
    ''' </summary>
    Private Sub ClientSettingsReinitAndCallMonitor()
        ' TAPI_STUB_LINES still points at the temp lines file written by
        ' TAPI_LinesFilterDuplicatesRegisterDial, in which row 0 is 201 and row 1 is 202.
        cTAPI.sTAPI_LineStartsWith = "LINE"
        cTAPI.bIsClient = True
        cTAPI.sInitInternalCallNumber = "201"
        Dim frm As New frmMain
        frm.bIsClient = True
        frm.bIsService = True
        SetFld(frm, "sURL", "http://127.0.0.1:9390/")
        ' Reading Handle creates the window before Init runs.
        Dim hWindow As IntPtr = frm.Handle
        CType(Fld(frm, "cmAnrufmonitor"), ToolStripMenuItem).Checked = True
        CallPriv(frm, "Init")
        Equal("REGISTERED", Fld(frm, "oTAPI").TAPI_Lines(0, 2), "own extension registered")

        ' The timer starts first, so it is already ticking when the dialog that OpenSettings shows
        ' opens, and it chooses 202 there.
        SaveSettingsWhenOpen("202")
        CallPriv(frm, "OpenSettings", True)
        Equal("202", cTAPI.sInitInternalCallNumber, "new extension")
        ' Saving starts a re-init on thInitMain; TAPI_Lines is read only after that thread has
        ' ended.
        WaitFor(Function() Not CType(Fld(frm, "thInitMain"), Thread).IsAlive)
        Dim oTAPI As Object = Fld(frm, "oTAPI")
        Equal("REGISTERED", oTAPI.TAPI_Lines(1, 2), "new extension registered")

        ' oTAPI is an Object, so Dial and TAPI_Lines are late-bound calls.
        oTAPI.Dial("202", "0307")
        WaitFor(Function() Fld(frm, "frmCM") IsNot Nothing AndAlso CStr(Fld(frm, "frmCM").lblCallNumber_Text).Contains("0307"))
        Equal("0307", CStr(Fld(frm, "frmCM")?.lblCallNumber_Text).Trim, "call monitor number")
        oTAPI.ShutDownTAPI(False)
        cTAPI.bIsClient = False
        CType(Fld(frm, "niMain"), NotifyIcon).Visible = False
        frm.Dispose()
    End Sub

    ''' <summary>
    ''' Saves the settings dialog when it opens, with sNumber chosen unless it is Nothing.
    ''' </summary>
    Private Sub SaveSettingsWhenOpen(ByVal sNumber As String)
        ' A Windows Forms timer ticks on the window thread whenever messages are processed,
        ' including inside a dialog's message loop; it stops at the first frmSettings it finds, so
        ' the dialog is saved only once.
        Dim oTimer As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler oTimer.Tick, Sub()
                                    For Each f As Form In Application.OpenForms
                                        If TypeOf f Is frmSettings Then
                                            oTimer.Stop()
                                            If sNumber IsNot Nothing Then CType(Fld(f, "cboInternalNumber"), ComboBox).SelectedItem = sNumber
                                            CType(Fld(f, "butSave"), Button).PerformClick()
                                            Exit For
                                        End If
                                    Next
                                End Sub
        oTimer.Start()
    End Sub

    Private Const sClientArgs As String = """0|9398|2|german|http://127.0.0.1:9390/|tapi|tapi-secret|1|XNOX|0"""

    ''' <summary>
    ''' With the client's argument this program starts the client as the program does, and saves
    ''' the settings dialog when it opens.
    ''' </summary>
    Private Sub HostClient()
        ' The timer is set before Main because Main runs the client's message loop and does not
        ' return while the client runs.
        SaveSettingsWhenOpen(Nothing)
        GetType(frmMain).Assembly.GetType("selnoTor.TAPI_Status.Main").GetMethod("Main").Invoke(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Dials through the client's connector port until its line is up; True when the call was
    ''' posted.
    ''' </summary>
    Private Function DialThroughClient(ByVal sNumber As String) As Boolean
        ' Up to 30 tries, one second apart; connection failures are ignored while the client is
        ' still starting. For "0309", a post with "dial=202&phone=00309&" counts as success.
        For i As Integer = 1 To 30
            Try
                Using oClient As New TcpClient("127.0.0.1", 9398), oWriter As New StreamWriter(oClient.GetStream())
                    oWriter.WriteLine("DIAL|" & sNumber)
                End Using
            Catch
            End Try
            Thread.Sleep(1000)
            If Posts().Contains("dial=202&phone=0" & sNumber & "&") Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' First use, no TAPI.ini: the client finds its extension 202, opens the settings by itself,
    ''' the save stores it and the client then dials from it.
    ''' </summary>
    Private Sub ClientFirstUseSavesExtension()
        ' The test program starts itself with sClientArgs and takes the HostClient path, which
        ' saves the settings dialog that opens on first use.
        Dim oClient As Process = StartMono(Assembly.GetExecutingAssembly().Location, sClientArgs)
        Try
            cSettings.sINI_File = cSettings.GetAppDataPath() & "TAPI.ini"
            ' The check is repeated until the saved settings hold an extension, since the file may
            ' exist before InternalNumber is written.
            WaitFor(Function() File.Exists(cSettings.sINI_File) AndAlso cSettings.GetIniItem("InternalNumber", "Client") <> "")
            Equal("202", cSettings.GetIniItem("InternalNumber", "Client"), "stored extension")
            Equal(True, DialThroughClient("0309"), "call from the stored extension posted")
            ' The re-init after the save keeps the TAPI instance, and with it one handler each.
            Thread.Sleep(3000)
            ' Only posts for this call's number that report its end are counted; a second one
            ' would mean a doubled handler.
            Equal(1, Posts().Split(CChar(vbLf)).Count(Function(sPost) sPost.Contains("phone=00309&") And sPost.Contains("disconnected=True")), "posts of the call's end")
        Finally
            oClient.Kill()
            oClient.WaitForExit()
        End Try
    End Sub

    ''' <summary>
    ''' Finds client processes by the part of sClientArgs in /proc's cmdline; the process id is the
    ''' folder name, and entries that cannot be read are skipped.
    ''' </summary>
    Private Function ClientProcesses() As List(Of Integer)
        Dim oRunning As New List(Of Integer)
        For Each sProc As String In Directory.GetDirectories("/proc")
            Try
                If File.ReadAllText(Path.Combine(sProc, "cmdline")).Contains("0|9398|2|") Then oRunning.Add(CInt(Path.GetFileName(sProc)))
            Catch
            End Try
        Next
        Return oRunning
    End Function

    ''' <summary>
    ''' A change of the lines is TAPI's reinit: one restarted client replaces the current one.
    ''' </summary>
    Private Sub ClientRestartOnReinit()
        Dim sLines As String = Path.Combine(Path.GetTempPath(), "tapi_test_client_lines.txt")
        ' A copy is used so appending the new line below leaves the repo's lines file unchanged.
        File.Copy(Path.Combine(sRepo, "stubs", "TAPI_Lines.txt"), sLines, True)
        Dim oClient As Process = StartMono(Path.Combine(sRepo, "src", "bin", "Debug", "net48", "telephony.exe"), sClientArgs, sLines)
        Try
            Equal(True, DialThroughClient("0310"), "call before the reinit")
            File.AppendAllText(sLines, "Line 204 Dora Lang|204" & vbLf)
            Equal(True, oClient.WaitForExit(15000), "current client ended")
            Equal(True, DialThroughClient("0311"), "call through the restarted client")
            ' The restarted client replaces the old one instead of running beside it, so exactly
            ' one process still has the client's arguments.
            Equal(1, ClientProcesses().Count, "clients running")
        Finally
            If Not oClient.HasExited Then oClient.Kill()
            ' Clients started by the restart are not known by their Process object, so they are
            ' found through /proc and killed there.
            For Each iId As Integer In ClientProcesses()
                Process.GetProcessById(iId).Kill()
            Next
        End Try
    End Sub

End Module
