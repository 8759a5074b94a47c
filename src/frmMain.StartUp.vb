' Partial code of the main form that starts, lays out, hides and shuts down the window in three
' modes, chosen by bIsService and bIsClient. StartUp runs once from VisibleChanged. It detects a
' local IPv4 address, then reads settings from the command line (client) or TAPI.ini (otherwise),
' optionally waits a start delay, and then branches. The status window watches the Windows service
' on a thread. The service and client start their listening servers, connect to the REST backend
' and finally call Init. Worker threads report back through shared flags such as
' bREST_Error_OnConnect. UI changes from those threads go through Me.Invoke.
Imports System.Threading
Imports System.Reflection
Imports System.ServiceProcess
Imports selnoTor.selnoTor
Imports selnoTor.WebClient_REST
Imports TAPI3Lib

Partial Public Class frmMain

#Region "E. Private Functionen:"

#Region "1. Sub-Functions:"

#Region "I. Ohne Anwendung auf Klientweb:"

#Region "1. Form:"

    ''' <summary>
    ''' Builds the call time text shown for a line: CALL_Begin alone, or "begin - end" once CALL_End
    ''' is non-empty, e.g. "10:00" and "10:05" give "10:00 - 10:05".
    ''' </summary>
    Private Function CallInfo_Begin_End(ByVal Call_Info As cTAPI_Line) As String
        Dim sCall_Info As String = Call_Info.CALL_Begin

        If Call_Info.CALL_End <> "" Then
            sCall_Info = sCall_Info + " - " + Call_Info.CALL_End
        End If

        Return sCall_Info
    End Function

#End Region

#End Region


#Region "II. Mit Anwendung auf Klientweb:"

#Region "1. Form:"
    ''' <summary>
    ''' Tears the mode-specific resources down once. bAppClosed is set only at the end, so a
    ''' repeated call after a completed close returns at once.
    ''' </summary>
    Private Sub CloseApp()
        If bAppClosed Then Exit Sub
        Try
            ' Event handlers are detached only outside GUI mode, so no TAPI callback can reach the
            ' form while TAPI is shut down; errors here are ignored so closing always continues.
            If oTAPI IsNot Nothing Then
                If bIsGUI = False Then
                    RemoveHandler oTAPI.UpdateLog, AddressOf UpdateLog
                    RemoveHandler oTAPI.DialError, AddressOf DialError
                    RemoveHandler oTAPI.CallConnected, AddressOf CallConnected
                    RemoveHandler oTAPI.CallDisconnected, AddressOf CallDisconnected
                    RemoveHandler oTAPI.CallOutgoing, AddressOf CallOutgoing
                    RemoveHandler oTAPI.CallIncoming, AddressOf CallIncoming
                End If
            End If
        Catch
        End Try
        ' Status window and client only own the tray icon; clearing and disposing it removes it
        ' from the notification area at once. The service path instead shuts TAPI down.
        If bIsGUI = True Or bIsClient = True Then
            Try
                niMain.Icon = Nothing
                niMain.Visible = False
                niMain.Dispose()
            Catch
            End Try
        Else
            ' ShutDownTAPI runs on its own thread while this loop pumps window messages every 100
            ' ms, so the form stays responsive and the method still returns only after shutdown
            ' has finished.
            Dim thTAPIShutDown As New Thread(AddressOf ShutDownTAPI)
            thTAPIShutDown.Start()
            Do Until thTAPIShutDown.IsAlive = False
                Application.DoEvents()
                Thread.Sleep(100)
            Loop
        End If

        bAppClosed = True
    End Sub

    ''' <summary>
    ''' Worker for CloseApp: asks the TAPI object to shut down and then drops the reference even
    ''' when the shutdown throws.
    ''' </summary>
    Private Sub ShutDownTAPI()
        Try
            If oTAPI IsNot Nothing Then
                oTAPI.ShutDownTAPI(False)
            End If
        Catch
        End Try

        oTAPI = Nothing
    End Sub

    Private Sub frmMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        panStatus.Visible = True
    End Sub

    ''' <summary>
    ''' Every close request is cancelled unless bOnShutdown is set; the window is then either
    ''' minimized or, when the title equals the check character set in StartUp ("U" for client, "X"
    ''' otherwise), the whole application is closed.
    ''' </summary>
    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If bOnShutdown Then Exit Sub
        e.Cancel = True
        ' After startup, while bDoNotClose is set and the title is not the check character, the
        ' first close request only clears the flag and does nothing else; later requests minimize.
        If bOnStartupStatus = False Then
            If bDoNotClose Then
                If Me.Text <> cDefaultFunctions.sWindowsTextCharToCheck Then
                    bDoNotClose = False
                    Exit Sub
                End If
            End If
        End If


        If Me.Text = cDefaultFunctions.sWindowsTextCharToCheck Then
            CloseApplication()
        Else
            Me.WindowState = FormWindowState.Minimized
        End If

    End Sub

    ''' <summary>
    ''' Ctrl+H hides a shown window and Ctrl+Q closes the application. Opacity 1 serves as the
    ''' marker for a shown window, 0 for a hidden one.
    ''' </summary>
    Private Sub frmMain_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.Control = True And e.KeyCode = Keys.H Then
            If Me.Opacity = 1 Then
                HideWindow()
            End If
        ElseIf e.Control = True And e.KeyCode = Keys.Q Then
            CloseApplication()
        End If
    End Sub

    Private Sub RefreshLogoPosition()
        picLogo.Left = panStatus.Left + panStatus.Width - picLogo.Width
        lblCopyright.Left = picLogo.Left - lblCopyright.Width - 10
        picLogo.Visible = True
        lblCopyright.Visible = True
    End Sub

    ''' <summary>
    ''' Minimizing a shown window hides it instead. Other states keep the last state and, only in
    ''' Normal state, the size, so a later restore can use them. Nothing runs once bOnClose is set.
    ''' </summary>
    Private Sub frmMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If bOnClose Then Exit Sub
        If Me.WindowState = FormWindowState.Minimized Then
            If Me.Opacity = 1 Then
                HideWindow()
            End If
        Else
            RefreshLogoPosition()
            If Me.Opacity = 1 Then
                LastWindowState = Me.WindowState
                If Me.WindowState = FormWindowState.Normal Then
                    LastWindowWidth = Me.Width
                    LastWindowHeight = Me.Height
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' bVisible makes StartUp run only on the first visibility change of the form.
    ''' </summary>
    Private Sub frmMain_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If bVisible Then Exit Sub
        bVisible = True

        StartUp()
    End Sub

    ''' <summary>
    ''' Whole startup sequence; early Exit Sub paths leave the application running without Init,
    ''' e.g. a client with an empty dialer port or any mode with incomplete REST data.
    ''' </summary>
    Public Sub StartUp()
        If bIsClient Then
            cDefaultFunctions.sWindowsTextCharToCheck = "U"
        Else
            cDefaultFunctions.sWindowsTextCharToCheck = "X"
        End If

        ' The service-init timer must not fire while startup is still running.
        tmrCheckServiceInitCompleted.Stop()


        ' Any process not started as service is treated as status window and writes to the event
        ' log through cLog in that mode.
        If bIsService = False Then
            bIsGUI = True
            cLog.bIsGUI = bIsGUI
            cLog.InitEventLog()
        End If
        ' The window is first laid out invisibly (opacity 0, not in taskbar, minimized) and only
        ' shown later when bShowWindowOnStart is set.
        If bIsGUI = True Or bIsClient = True Then
            Me.ShowInTaskbar = False
            Me.TopMost = False
            Me.Opacity = 0
            ' Border and title height, used to turn the wanted client height into a window height,
            ' e.g. Height 400 with ClientSize.Height 361 gives 39, so ClientHeight 500 becomes
            ' WindowHeight 539.
            Dim iFormOffsetY As Integer = Me.Height - Me.ClientSize.Height
            WindowHeight = ClientHeight + iFormOffsetY
            Me.Width = WindowWidth
            Me.Height = WindowHeight

            Me.CenterToScreen()
            ' Minimum height keeps status type label, tab control and the area below the tabs
            ' visible, plus 28 px.
            Me.WindowMinimumHeight = iFormOffsetY + lblStatusType.Top + lblStatusType.Height + tabMain.Height + (Me.ClientSize.Height - (tabMain.Top + tabMain.Height)) + 28
            Me.MinimumSize = New System.Drawing.Size(Me.WindowMinimumWidth, Me.WindowMinimumHeight)
            LastWindowWidth = Me.Width
            LastWindowHeight = Me.Height
            lblStatus.AutoSize = True
            lblStatus.Top = lblStatusMain.Top + lblStatusMain.Height + 4
            prgStatus.Top = lblStatus.Top
            panStatus.Top = lblStatus.Top + lblStatus.Height + 4
            panStatus.Height = Me.butDeleteLog.Top - panStatus.Top - 19
            Me.WindowState = FormWindowState.Minimized
        End If

        '######################################################
        'Server-IP-Adresse ermittlen:
        Try
            Dim sHostName As String = System.Net.Dns.GetHostName()
            Dim sIPClassA As String() = New String(3) {}
            Dim sIPWithoutClass As String = ""
            Dim bFoundMultipleIPs As Boolean = False
            'IP-Klassen für Unternehmen:
            sIPClassA(0) = "192.168."
            sIPClassA(1) = "192."
            sIPClassA(2) = "172."
            sIPClassA(3) = "10."

            For iIPClass = 0 To 3
                For Each ip As System.Net.IPAddress In System.Net.Dns.GetHostEntry(sHostName).AddressList
                    '################################################################
                    Select Case ip.AddressFamily
                        Case System.Net.Sockets.AddressFamily.InterNetwork
                            ' In the first pass the last IPv4 address in the list is remembered as
                            ' fallback when no prefix matches.
                            If iIPClass = 0 Then
                                sIPWithoutClass = ip.ToString
                            End If

                            If ip.ToString().StartsWith(sIPClassA(iIPClass)) Then
                                If sIP_Address = "" Then
                                    sIP_Address = ip.ToString
                                Else
                                    ' A different address matching a later prefix ends the search;
                                    ' the address already chosen is kept. The same address met
                                    ' again in a later pass, as with "192.168." and "192.", is
                                    ' ignored.
                                    If sIP_Address <> ip.ToString Then
                                        bFoundMultipleIPs = True
                                        cLog.WriteEventLog("Es wurden mehrere IP-Adressen ermittelt. Für die TAPI-Wahl wird folgende IP-Adresse verwendet: " + ip.ToString, EventLogEntryType.Warning, 3004)
                                        Exit For
                                    End If
                                End If
                            End If
                        Case System.Net.Sockets.AddressFamily.InterNetworkV6
                    End Select
                    '################################################################
                Next

                If bFoundMultipleIPs = True Then Exit For
            Next

            ' Errors in name resolution are swallowed, so sIP_Address may stay empty. In
            ' non-client modes ReadSettings runs afterwards and a non-empty IP_Address in TAPI.ini
            ' replaces the detected address.
            If sIP_Address = "" Then
                sIP_Address = sIPWithoutClass
            End If
        Catch

        End Try

        ' Client settings come from the first command-line argument, split at "|". Expected
        ' fields: connector port, dialer port, staff id, language, URL, user, password, unit
        ' number, remove-prefix flag, prefix, and an optional certificate flag. Fewer than ten
        ' fields make an index access throw.
        If bIsClient = True Then
            bFirstCheck = True
            cTAPI.bFirstCheck = True
            cTAPI.bIsClient = True
            cTAPI.bInitInternalCallNumber = True
            Dim sArgs As String = System.Environment.GetCommandLineArgs(1)
            Dim sArgsArray() As String = sArgs.Split(CType("|", Char()))
            sConnector_Port = sArgsArray(0)
            ' Any connector port other than "0" sets bIsTS.
            If sConnector_Port <> "0" Then
                bIsTS = True
            End If

            ' Client settings for this connector port are read before the remaining fields are
            ' taken from the arguments.
            ReadSettings_Client(sConnector_Port)


            sDialer_Port = sArgsArray(1)
            ' An empty dialer port ends StartUp here since this branch runs only with bIsClient
            ' set; the client then starts no server and no Init.
            If sDialer_Port = "" Then
                If bIsClient = True Then
                    Exit Sub
                Else
                    sDialer_Port = "9295"
                End If
            End If


            iStaffID = CType(sArgsArray(2), Integer)
            ' Language names map to IDs: germanarch 0, german and germanch 1, english 2, french 4,
            ' anything else 1.
            Select Case sArgsArray(3)
                Case "germanarch"
                    cPers.LanguageID = 0
                Case "german"
                    cPers.LanguageID = 1
                Case "germanch"
                    cPers.LanguageID = 1
                Case "english"
                    cPers.LanguageID = 2
                Case "french"
                    cPers.LanguageID = 4
                Case Else
                    cPers.LanguageID = 1
            End Select
            sURL = sArgsArray(4)
            sBenutzer = sArgsArray(5)
            sPasswort = sArgsArray(6)
            iTAPI_UnitNumber = CType(sArgsArray(7), Integer)

            ' Prefix removal is on unless the ninth field is "XNOX", in any case.
            If sArgsArray(8).ToUpper = "XNOX" Then
                bTAPI_RemovePrefix = False
            Else
                bTAPI_RemovePrefix = True
            End If
            sTAPI_Prefix = sArgsArray(9)
            ' Certificate validation is only disabled when the eleventh field exists and is
            ' exactly "1".
            If sArgsArray.Length > 10 Then
                If sArgsArray(10) = "1" Then
                    bDisableCertificateValidation = True
                End If
            End If


            'Sprache initialisieren:
            InitLanguage()
        Else
            ReadSettings()
        End If

        ' Status text, tray icon and initial visibility are set for status window and client; the
        ' tray icon is shown right away only outside client mode.
        If bIsGUI = True Or bIsClient = True Then
            sVersion = cDefaultFunctions.GetVersion()
            If iStartInSeconds = 0 Then
                lblStatus.Text = sStatusInitTAPI
            End If

            niMain.Text = "selnoTor TAPI-Status"
            sNotifyIconText = "selnoTor TAPI-Status" + vbCrLf
            If bIsClient = False Then niMain.Visible = True

            If bShowWindowOnStart Then
                Me.WindowState = FormWindowState.Normal
                Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
                RefreshLogoPosition()
                Me.Opacity = 1
                Me.BringToFront()
                Me.Activate()
                Me.ShowInTaskbar = True
            Else
                Me.MinimumSize = New System.Drawing.Size(0, 0)
                Me.Opacity = 0
                Me.ShowInTaskbar = False
                Me.FormBorderStyle = Windows.Forms.FormBorderStyle.SizableToolWindow
            End If


            chkLog.Checked = bUseLog
            ' The start delay is taken per mode: iStartInSeconds_Status for window and client,
            ' iStartInSeconds_Service for the service.
            iStartInSeconds = iStartInSeconds_Status
        Else
            Me.Opacity = 1
            iStartInSeconds = iStartInSeconds_Service
            cLog.bUseLog = bUseLog
        End If

        'Verzögerung vor dem Start nach dem Neustart des Servers:
        If bNoStartDelay = False And iStartInSeconds > 0 Then
            ' Waits the delay while pumping messages every 100 ms and leaves StartUp when bOnClose
            ' is set. iSeconds is the remaining time rounded to whole seconds, e.g. 120 s delay
            ' and 35.4 s elapsed give 85, shown as "Start in 01:25".
            Dim dtStart As Date = Now
            Dim iSeconds As Integer
            Dim ts As New System.TimeSpan(0, 0, iSeconds)
            Do While True
                System.Windows.Forms.Application.DoEvents()
                If bOnClose Then Exit Sub
                iSeconds = iStartInSeconds - DateAndTime.Now().Subtract(dtStart).TotalSeconds
                If iSeconds <= 0 Then Exit Do
                If bIsGUI = True Then
                    ts = New TimeSpan(0, 0, iSeconds)
                    lblStatus.Text = "Start in " + ts.Minutes.ToString("0#") + ":" + ts.Seconds.ToString("0#")
                End If
                System.Threading.Thread.Sleep(100)
            Loop
        End If

        ' Window and client try one connection, the service up to 24.
        If bIsGUI = True Or bIsClient = True Then
            iConnectionAttemptsMax = 1
            If bIsClient = True Then cmStatus.Visible = False
            niMain.ContextMenuStrip = cm
        Else
            iConnectionAttemptsMax = 24
        End If


        'Ereignisanzeige aktualisieren:
        Dim thEventLog As New Thread(AddressOf UpdateEventLog)
        ' The event log display is filled on a separate thread so StartUp goes on without waiting.
        thEventLog.Start()

        If bIsGUI = True Then
            'Informationen aktualisieren:
            RefreshInformations()

            '#########################################################################################
            thCheckRunningTapiService = New Thread(AddressOf CheckRunningTapiService)
            ' Started without argument, so bOnStartup is False and the thread keeps watching the
            ' service until shutdown, calling Init each time it turns Running.
            thCheckRunningTapiService.Start()
            '#########################################################################################
            Select Case iStatus_Sort
                ' Status_Sort 1 and 2 check the matching sort menu item; other values check none.
                Case 1
                    cmSortedInternalNumber.Checked = True
                Case 2
                    cmSortedLine.Checked = True
            End Select
            '#########################################################################################
            bDoNotClose = True
            ' From here on the close handler's bDoNotClose rule applies.
            bOnStartupStatus = False
        Else
            If bIsClient = False Then
                'Server starten:
                cActivityMonitorServer.StartServer(sActivityMonitor_Port, bActivityMonitor_Active)
                ' The service listens on status, dialer and, depending on bActivityMonitor_Active,
                ' activity monitor ports; dial requests reach this form through the two dialer
                ' events.
                cStatusServer.StartServer(sStatus_Port)
                cDialerServer.StartServer(sDialer_Port)
                '#########################################################################################
                AddHandler cDialerServer.DialNumber_Dialer, AddressOf DialNumber_Dialer
                AddHandler cDialerServer.DialNumber_Web, AddressOf DialNumber_Web
            Else
                ' The client listens on the dialer port from the arguments and receives dial
                ' requests through DialNumber_Connector.
                cConnectorServer.StartServer(sDialer_Port)
                AddHandler cConnectorServer.DialNumber_Connector, AddressOf DialNumber_Connector
            End If


            'Überprüfen, ob der REST-Dienst korrekt konfiguriert wurde: ###############
            If sURL = "" Or sBenutzer = "" Or sPasswort = "" Then
                ' Without URL, user and password no REST connection is tried: the error is logged
                ' as 1001, a client removes its tray icon, and bStopService asks the service to
                ' stop.
                UpdateLog(sStatusIncompleteRestData, True, True, 1001)
                If bIsClient = True Then
                    Try
                        niMain.Icon = Nothing
                        niMain.Visible = False
                        niMain.Dispose()
                    Catch

                    End Try
                End If
                bStopService = True
                Exit Sub
            End If

            'Verbindung mit Klientweb unter Anwendung des einmalig vergebenen Tokens aufnehmen: #######
            Dim thREST_Connect As New System.Threading.Thread(AddressOf REST_Connect)
            ' REST_Connect runs on a thread while messages are pumped; its result comes back only
            ' through bREST_Error_OnConnect, read after the thread ends.
            thREST_Connect.Start()
            Do Until thREST_Connect.IsAlive = False
                Application.DoEvents()
                Thread.Sleep(100)
            Loop
            '########################################################################################
            If bREST_Error_OnConnect Then
                ' On connect failure the client shows its tray icon and stays; the service sets
                ' bStopService.
                If bIsClient Then
                    Me.Invoke(New Action(AddressOf VisibleNotifyIcon))
                Else
                    bStopService = True
                End If
                Exit Sub
            End If

            ' Only the service registers itself as server; on bREST_RegisterServerError it stops
            ' before Init.
            If bIsClient = False Then
                'Prüfen, ob es bereits einen registrierten Server gibt,
                'bzw. sich nach erfolgreichem Seber-Agent-Start registrieren: ############
                Dim thREST_RegisterServer As New System.Threading.Thread(AddressOf REST_RegisterServer)
                thREST_RegisterServer.Start()
                Do Until thREST_RegisterServer.IsAlive = False
                    Application.DoEvents()
                    Thread.Sleep(100)
                Loop
                '#########################################################################################
                If bREST_RegisterServerError Then
                    bStopService = True
                    Exit Sub
                End If
            End If

            ' The client runs Init on its own thread and keeps the form free; the service runs
            ' Init on this thread.
            If bIsClient = True Then
                thInitMain = New Thread(AddressOf Init)
                thInitMain.Start()
            Else
                '#########################################################################################
                Init()
            End If

        End If
    End Sub

    Private Sub HideStatusBar()
        prgStatus.Visible = False
    End Sub

    ''' <summary>
    ''' Marshals the status text to the window's thread. Invoke waits until SetStatusText has run,
    ''' so callers on worker threads see the label updated afterwards.
    ''' </summary>
    Private Sub StatusText(ByVal sStatusText As String)
        Me.Invoke(New Action(Of String)(AddressOf SetStatusText), sStatusText)
    End Sub

    Private Sub SetStatusText(ByVal sStatusText As String)
        lblStatus.Text = sStatusText
    End Sub

    ''' <summary>
    ''' Polls the "selnoTor TAPI" Windows service every 100 ms at startup, otherwise every second.
    ''' Each state is reported once per change: the flags suppress repeated balloon tips and log
    ''' entries. With bOnStartup the first Running state returns True. Otherwise Running calls Init
    ''' and watching goes on. Returns False on shutdown or when the status cannot be read.
    ''' </summary>
    Private Function CheckRunningTapiService(Optional ByVal bOnStartup As Boolean = False) As Boolean
        Dim bRunningPendingService As Boolean = False
        Dim bStoppedService As Boolean = False
        Dim bUnknownService As Boolean = False
        ' The controller opens the service by name; a missing service shows up only when Status is
        ' read, which the Catch below turns into the not-installed report.
        Dim oServiceMonitor As New ServiceController("selnoTor TAPI")
        Try
            ' In startup mode the busy icon and check message are shown first and the loop waits
            ' one second; a failure here, e.g. a missing icon resource, ends the check with False.
            If bOnStartup = True Then
                Dim icoBusy As New System.Drawing.Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream("selnoTor.TAPI_Status.TAPI_Busy.ico"))
                niMain.Icon = icoBusy
                HideBallonTip()
                niMain.ShowBalloonTip(iBalloonTipTimeOut, "selnoTor TAPI-Status", sStatusCheckService, ToolTipIcon.Info)
                niMain.Text = GetNotifyIconText(sStatusCheckService)
                Thread.Sleep(1000)
            End If
        Catch

            oServiceMonitor.Close()
            Return False
        End Try

        ' Message pumping keeps the calling thread responsive; bOnShutdown is read each round so
        ' the loop ends within one sleep interval.
        Do While True
            Application.DoEvents()
            If bOnShutdown Then oServiceMonitor.Close() : Return False
            If bOnStartup = True Then
                Thread.Sleep(100)
            Else
                Thread.Sleep(1000)
            End If
            Try
                ' Refresh is needed because ServiceController caches Status; without it the loop
                ' would see the first state forever.
                oServiceMonitor.Refresh()

                ' Each branch clears the flags of the other states, so returning to a state
                ' reports it again, e.g. Stopped, StartPending, Stopped gives three reports.
                If oServiceMonitor.Status = ServiceControllerStatus.Stopped Then
                    bServiceRunning = False
                    bUnknownService = False
                    bRunningPendingService = False
                    If bStoppedService Then Continue Do

                    bStoppedService = True

                    Me.Invoke(New Action(AddressOf HideStatusBar))
                    StatusText(sStatusStoppedService)

                    ' The icon is loaded from the assembly's embedded resources by its full
                    ' resource name; a renamed resource makes this throw and lands in the
                    ' not-installed Catch.
                    Dim icoBusyError As New System.Drawing.Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream("selnoTor.TAPI_Status.TAPI_Error.ico"))
                    ' The tray icon and the status label belong to the window's thread.
                    Me.Invoke(New Action(Sub()
                        niMain.Icon = icoBusyError
                        HideBallonTip()
                        niMain.ShowBalloonTip(iBalloonTipTimeOut, "selnoTor TAPI-Status", sStatusStoppedService, ToolTipIcon.Warning)
                        Me.Invoke(New Action(Of String, Boolean, Boolean, Integer)(AddressOf Log), sStatusStoppedService, True, True, tapiLogType.Application)
                        lblStatusType.ImageIndex = tapiStatusImage.Automatic
                        niMain.Text = GetNotifyIconText(sStatusStoppedService)
                    End Sub))

                ElseIf oServiceMonitor.Status = ServiceControllerStatus.StartPending Then
                    ' StartPending shows the busy icon and the busy status image, other states the
                    ' error icon and the Automatic image.
                    bServiceRunning = False
                    bStoppedService = False
                    bUnknownService = False
                    If bRunningPendingService Then Continue Do

                    bRunningPendingService = True

                    Me.Invoke(New Action(AddressOf HideStatusBar))
                    StatusText(sStatusStartService)
                    Dim icoBusyError As New System.Drawing.Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream("selnoTor.TAPI_Status.TAPI_Busy.ico"))
                    Me.Invoke(New Action(Sub()
                        niMain.Icon = icoBusyError
                        HideBallonTip()
                        niMain.ShowBalloonTip(iBalloonTipTimeOut, "selnoTor TAPI-Status", sStatusStartService, ToolTipIcon.Info)
                        Me.Invoke(New Action(Of String, Boolean, Boolean, Integer)(AddressOf Log), sStatusStartService, True, True, tapiLogType.Application)
                        lblStatusType.ImageIndex = tapiStatusImage.Busy
                        niMain.Text = GetNotifyIconText(sStatusStartService)
                    End Sub))

                ElseIf oServiceMonitor.Status = ServiceControllerStatus.Running Then
                    bStoppedService = False
                    bRunningPendingService = False
                    bUnknownService = False
                    ' bServiceRunning is a form field, so it also tells other code whether the
                    ' service was last seen running.
                    If bServiceRunning Then Continue Do

                    bServiceRunning = True
                    If bOnStartup Then
                        oServiceMonitor.Close()
                        Return True
                    End If

                    ' Init runs on the window's thread and only on the change to Running, so a
                    ' service restart repeats Init.
                    Me.Invoke(New Action(AddressOf Init))
                Else
                    ' Any other status, e.g. StopPending or Paused, is reported once as unknown.
                    bStoppedService = False
                    bRunningPendingService = False
                    bServiceRunning = False
                    If bUnknownService Then Continue Do
                    bUnknownService = True

                    Me.Invoke(New Action(AddressOf HideStatusBar))
                    StatusText(sStatusUnknownService)
                    Dim icoBusyError As New System.Drawing.Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream("selnoTor.TAPI_Status.TAPI_Error.ico"))
                    Me.Invoke(New Action(Sub()
                        niMain.Icon = icoBusyError
                        HideBallonTip()
                        niMain.ShowBalloonTip(iBalloonTipTimeOut, "selnoTor TAPI-Status", sStatusUnknownService, ToolTipIcon.Info)
                        Me.Invoke(New Action(Of String, Boolean, Boolean, Integer)(AddressOf Log), sStatusUnknownService, True, True, tapiLogType.Application)
                        lblStatusType.ImageIndex = tapiStatusImage.Automatic
                        niMain.Text = GetNotifyIconText(sStatusUnknownService)
                    End Sub))
                End If
            Catch
                ' Any exception while reading the status ends watching for good with the
                ' not-installed report and False.
                Me.Invoke(New Action(AddressOf HideStatusBar))
                StatusText(sStatusNotInstalledService)
                Me.Invoke(New Action(Sub()
                    lblStatusType.ImageIndex = tapiStatusImage.Automatic
                    Dim icoBusyError As New System.Drawing.Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream("selnoTor.TAPI_Status.TAPI_Error.ico"))

                    niMain.Icon = icoBusyError
                    HideBallonTip()
                    niMain.ShowBalloonTip(iBalloonTipTimeOut, "selnoTor TAPI-Status", sStatusNotInstalledService, ToolTipIcon.Error)
                    Me.Invoke(New Action(Of String, Boolean, Boolean, Integer)(AddressOf Log), sStatusNotInstalledService, True, True, tapiLogType.Application)

                    niMain.Text = GetNotifyIconText(sStatusNotInstalledService)
                End Sub))
                oServiceMonitor.Close()
                Return False
            End Try
        Loop

    End Function

    ''' <summary>
    ''' Reads service and status window settings from TAPI.ini in the application data folder,
    ''' section "Server". When the file does not exist nothing is assigned, including the port
    ''' defaults at the end.
    ''' </summary>
    Private Sub ReadSettings()
        Dim sIPAdress As String = ""
        Dim sAppDataPath As String
        sAppDataPath = cSettings.GetAppDataPath & "TAPI.ini"
        If System.IO.File.Exists(sAppDataPath) = True Then
            cSettings.sINI_File = sAppDataPath
            sIPAdress = cSettings.GetIniItem("IP_Address", "Server")
            ' An empty IP_Address keeps the address detected in StartUp.
            If sIPAdress <> "" Then
                sIP_Address = sIPAdress
            End If

            sURL = cSettings.GetIniItem("URL", "Server")
            sBenutzer = cSettings.GetIniItem("REST_User", "Server")
            sPasswort = cDefaultFunctions.DCP(cSettings.GetIniItem("REST_Password", "Server"), "DCP_KEY_PLACEHOLDER")

            ' Boolean options are on only when the value converts to 1; empty or other text means
            ' off.
            If cDefaultFunctions.ConvertToLong(cSettings.GetIniItem("DisableCertificateValidation", "Server")) = 1 Then
                bDisableCertificateValidation = True
            Else
                bDisableCertificateValidation = False
            End If

            ' TAPI_ShutdownBeforeInit is also copied to cTAPI, which reads its own shared copy.
            iTAPI_Mode = cDefaultFunctions.ConvertToLong(cSettings.GetIniItem("TAPI_Mode", "Server"))
            If cDefaultFunctions.ConvertToLong(cSettings.GetIniItem("TAPI_ShutdownBeforeInit", "Server")) = 1 Then
                bTAPI_ShutdownBeforeInit = True
            Else
                bTAPI_ShutdownBeforeInit = False
            End If
            cTAPI.bTAPI_ShutdownBeforeInit = bTAPI_ShutdownBeforeInit
            If cDefaultFunctions.ConvertToLong(cSettings.GetIniItem("TAPI_RegisterLines", "Server")) = 1 Then
                bTAPI_RegisterLines = True
            Else
                bTAPI_RegisterLines = False
            End If
            iTAPI_UnitNumber = cDefaultFunctions.ConvertToLong(cSettings.GetIniItem("TAPI_UnitNumber", "Server"))
            sTAPI_Prefix = cSettings.GetIniItem("TAPI_Prefix", "Server")
            If cDefaultFunctions.ConvertToLong(cSettings.GetIniItem("TAPI_RemovePrefix", "Server")) = 1 Then
                bTAPI_RemovePrefix = True
            Else
                bTAPI_RemovePrefix = False
            End If
            sTAPI_CountryCode = cSettings.GetIniItem("TAPI_CountryCode", "Server")
            ' A leading "+" becomes "00", e.g. "+41" becomes "0041".
            If sTAPI_CountryCode <> "" Then
                sTAPI_CountryCode = sTAPI_CountryCode.Replace("+", "00")
            End If
            sTAPI_LineFilter = cSettings.GetIniItem("TAPI_LineFilter", "Server")
            sTAPI_LineStartsWith = ""
            sTAPI_LineEndsWith = ""
            ' Splits the line filter at "*" into start and end text. "SIP*100" gives start "SIP"
            ' and end "100"; "*100" gives only end "100"; "SIP*" only start "SIP"; "*SIP*" both
            ' "SIP". A filter without "*" sets neither.
            If sTAPI_LineFilter <> "" Then
                If sTAPI_LineFilter.StartsWith("*") = False And sTAPI_LineFilter.EndsWith("*") = False Then
                    Dim iPos As Integer = sTAPI_LineFilter.IndexOf("*")
                    ' A "*" at position 0 is handled in the Else branch, so here only an inner
                    ' star counts; text after a second inner star stays in the end part.
                    If iPos > 0 Then
                        sTAPI_LineStartsWith = sTAPI_LineFilter.Substring(0, iPos)
                        sTAPI_LineEndsWith = sTAPI_LineFilter.Substring(iPos + 1)
                    End If
                Else
                    If sTAPI_LineFilter.StartsWith("*") Then
                        sTAPI_LineEndsWith = sTAPI_LineFilter.Replace("*", "")
                    End If
                    If sTAPI_LineFilter.EndsWith("*") Then
                        sTAPI_LineStartsWith = sTAPI_LineFilter.Replace("*", "")
                    End If
                End If
            End If

            ' A lone "*" matches everything and is stored as an empty filter.
            If sTAPI_LineFilter = "*" Then
                sTAPI_LineFilter = ""
            End If
            ' cTAPI receives all three values in upper case for matching.
            cTAPI.sTAPI_LineFilter = sTAPI_LineFilter.ToUpper()
            cTAPI.sTAPI_LineStartsWith = sTAPI_LineStartsWith.ToUpper()
            cTAPI.sTAPI_LineEndsWith = sTAPI_LineEndsWith.ToUpper()

            ' Delays are stored in minutes in the file and turned into seconds, e.g. 2 gives 120.
            iStartInSeconds_Service = cDefaultFunctions.ConvertToLong(cSettings.GetIniItem("Service_StartDelay", "Server")) * 60
            sDialer_Port = cSettings.GetIniItem("Dialer_Port", "Server")
            sStatus_Port = cSettings.GetIniItem("Status_Port", "Server")
            ' Window options and Status_Sort are read only in status window mode.
            If bIsGUI = True Then
                iStartInSeconds_Status = cDefaultFunctions.ConvertToLong(cSettings.GetIniItem("Status_StartDelay", "Server")) * 60
                If cDefaultFunctions.ConvertToLong(cSettings.GetIniItem("Status_ShowWindow", "Server")) = 1 Then
                    bShowWindowOnStart = True
                Else
                    bShowWindowOnStart = False
                End If
                If cDefaultFunctions.ConvertToLong(cSettings.GetIniItem("Status_EnableLogging", "Server")) = 1 Then
                    bUseLog = True
                Else
                    bUseLog = False
                End If
                iStatus_Sort = cDefaultFunctions.ConvertToLong(cSettings.GetIniItem("Status_Sort", "Server"))
            End If
            If cDefaultFunctions.ConvertToLong(cSettings.GetIniItem("ActivityMonitor_Active", "Server")) = 1 Then
                bActivityMonitor_Active = True
            Else
                bActivityMonitor_Active = False
            End If
            sActivityMonitor_Port = cDefaultFunctions.ConvertToString(cSettings.GetIniItem("ActivityMonitor_Port", "Server"))

            ' Empty port entries fall back to 9295 (dialer), 9296 (status) and 9297 (activity
            ' monitor).
            If sDialer_Port = "" Then
                sDialer_Port = "9295"
            End If
            If sStatus_Port = "" Then
                sStatus_Port = "9296"
            End If
            If sActivityMonitor_Port = "" Then
                sActivityMonitor_Port = "9297"
            End If
        End If
    End Sub

#End Region


#End Region

#End Region

#End Region

End Class
