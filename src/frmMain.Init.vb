' Brings up the tray application and its telephony (TAPI) connection in one of three modes: GUI,
' client service or plain service. Init resets per-call flags, restarts the TCP listener in GUI
' mode, and shuts down then recreates or reuses the shared oTAPI instance. It clears the status
' panel and, outside GUI mode, runs InitTAPI on worker threads while pumping the message loop. The
' Line*, ProgressBar* and UpdateLog methods marshal onto the UI thread through Invoke into the
' RefreshStatus_* methods, which build one row of controls per TAPI line and update the tray icon.
' They share oTAPI.TAPI_Lines (column 0 address name, column 1 dialable address), iLineCount,
' iTop, iCtlIndex, bControlIndexAdded and bInitTAPI_Failed, so Init must reset them before
' InitTAPI starts.
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Net.Sockets

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Members"

    ''' <summary>
    ''' Display time in milliseconds passed to every ShowBalloonTip call in this file, so 8000 keeps
    ''' a balloon up for 8 seconds.
    ''' </summary>
    Const iBalloonTipTimeOut As Integer = 8000

    ' Listener

#End Region

#Region "Methods"

    ''' <summary>
    ''' bOnInit stays True while Init runs. It is reset to False on the normal path and on the
    ''' service-mode InitTAPI failure path, but not when bOnClose ends the listener wait early.
    ''' </summary>
    Private Sub Init()

        bOnInit = True

        ' Menüdefinition anpassen wenn keine Lines vorhanden.
        cmSortedLine.Enabled = False
        ' Both sorting entries stay disabled until ShowInitResult enables them again once lines
        ' are known.
        cmSortedInternalNumber.Enabled = False

        bOnPOST_DialError_NoLine = False

        ' Resets per-call state for indexes 0 to 400, which is 401 slots, so every one of these
        ' arrays needs at least that many elements.
        For i As Integer = 0 To 400
            bCallConnected(i) = False
            bCallDisconnected(i) = False
            bCallIncoming(i) = False
            bCallOutgoing(i) = False
            bOnPOST_Call(i) = False
            bOnPOST_DialError(i) = False
            cStatusServer.bOnSendCallInfo(i) = False
        Next

        ' In client mode, shows the tray menu entries and switches the display to "initialising".
        ' RefreshStatus_InitTAPI guards itself with bInitTAPI_Refreshed, so it does this only once
        ' until the flag is reset.
        If bIsClient Then
            If Not bIsTS Then
                cmAnrufmonitor.Visible = True
            End If
            cmEinstellungen.Visible = True
            RefreshStatus_InitTAPI()
        End If

        If bIsGUI Then
            ' Wenn Einstellungen geändert wurden Formular und TAPI neu initialisieren.           
            bInitTAPI_Refreshed = False

            ' Settings aus DB lesen
            ReadSettings()
            ' Statusanzeigen im Formular zurücksetzen
            RefreshInformations()

            ' Repaints now so the reset status is visible before the blocking listener restart
            ' below.
            Me.Refresh()

            ' Client GUI. TCP-Listener neu initialisieren
            If (Not thListen Is Nothing) Then
                ' Any exception from aborting the old listener thread is ignored, so teardown
                ' problems never stop the re-initialisation.
                Try
                    thListen.Abort()
                Catch
                End Try
            End If
            ' Writer, reader and client are each closed and set to Nothing, so InitListener starts
            ' without a connection. Setting streamw to Nothing also lets the version request below
            ' see that no writer exists.
            If (Not streamw Is Nothing) Then
                Try
                    streamw.Close()
                Catch
                End Try
                streamw = Nothing
            End If
            If (Not streamr Is Nothing) Then
                Try
                    streamr.Close()
                Catch
                End Try
                streamr = Nothing
            End If
            If (Not client Is Nothing) Then
                Try
                    client.Close()
                Catch
                End Try
                client = Nothing
            End If

            ' TCP-Listener neu starten
            thInitListener = New Thread(AddressOf InitListener)
            ' The listener is set up on its own thread. The loop below polls it every 100 ms while
            ' DoEvents keeps the form responsive.
            thInitListener.Start()

            While thInitListener.IsAlive
                ' bOnStartupStatus is cleared again on every polling pass.
                bOnStartupStatus = False

                ' A closing form ends Init here and skips the whole TAPI setup.
                If bOnClose Then Exit Sub

                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(100)
            End While

            ' The version request is sent only when the listener came up; the rest of Init runs
            ' either way.
            Try
                If Not bInitListener_Failed AndAlso Not streamw Is Nothing Then
                    streamw.WriteLine("GET_SERVICE_VERSION")
                    streamw.Flush()
                End If
            Catch
            End Try

        End If

        ' TAPI initialisieren
        Dim sTAPIMode As String
        ' 0 selects WinAPI and any other value is reported as COM. The text is only for the event
        ' log; the raw value is copied onto oTAPI further down.
        If iTAPI_Mode = 0 Then
            sTAPIMode = "WinAPI"
        Else
            sTAPIMode = "COM"
        End If
        cLog.WriteEventLog("TAPI wird initialisiert (TAPI-Modus: " + sTAPIMode + ", Anlagen-Nr: " + CStr(iTAPI_UnitNumber) + ").", EventLogEntryType.Information, 200)

        cDialerServer.iTAPI_UnitNumber = iTAPI_UnitNumber
        ' bReInit becomes True only for a client whose existing instance was created with a
        ' different iTAPI_Mode than the current setting.
        Dim bReInit As Boolean = False
        ' neue Instanz anlegen
        If bIsClient Then
            If (Not oTAPI Is Nothing) Then
                If (oTAPI.iTAPI_Mode <> iTAPI_Mode) Then
                    bReInit = True
                End If
            End If
        End If
        ' A service always tears down its instance, while a client does so only on a mode change
        ' or when bReinitTAPI_Client is set. Each row in TAPI_Lines is blanked first so stale
        ' names cannot reappear, and the shared registration count is zeroed before ShutDownTAPI.
        If Not bIsClient Or bReInit Or bReinitTAPI_Client Then
            Try
                If Not oTAPI Is Nothing Then
                    If Not oTAPI.TAPI_Lines Is Nothing Then
                        For i As Integer = 0 To oTAPI.TAPI_Lines.GetLength(0) - 1
                            oTAPI.TAPI_Lines(i, 0) = ""
                            oTAPI.TAPI_Lines(i, 1) = ""
                        Next
                    End If
                    Try
                        cTAPI.iLineCountRegistered = 0
                        oTAPI.ShutDownTAPI(False)
                    Catch
                    End Try
                    oTAPI = Nothing
                End If
            Catch
            Finally
                ' The Finally leaves oTAPI as Nothing even if clearing or shutdown threw, so the
                ' creation step below makes a fresh instance.
                oTAPI = Nothing
            End Try
        End If

        ' alle Controls zum Anzeigen von Lines etc. im Panel entfernen.
        Dim iCount As Integer = panStatus.Controls.Count
        ' Removing from the last index down keeps the lower indexes valid while the collection
        ' shrinks. Each control is disposed after it leaves the panel.
        For i As Integer = iCount - 1 To 0 Step -1
            Dim oControl As Control = panStatus.Controls(i)
            panStatus.Controls.RemoveAt(i)
            oControl.Dispose()
        Next

        ' Liste der Lines initialisieren
        iTop = -1
        ' These are the starting values RefreshStatus_LineInfo builds from: the first row is
        ' placed at Top -1 and control numbering starts at 0. Clearing bControlIndexAdded lets
        ' every TAPI row get its controls again.
        iCtlIndex = 0

        For i As Integer = 0 To bControlIndexAdded.GetLength(0) - 1
            bControlIndexAdded(i) = False
        Next

        Me.Refresh()

        ' TAPI initialisieren
        ' A client that keeps its instance keeps its handlers too; they are added once per instance.
        Dim bNewInstance As Boolean = oTAPI Is Nothing
        ' A client keeps its instance unless it has none, the mode changed or a reinit was
        ' requested. A service always gets a new one.
        If bIsClient Then
            If (oTAPI Is Nothing) Or bReInit Or bReinitTAPI_Client Then
                bReinitTAPI_Client = False
                oTAPI = New cTAPI
            End If
        Else
            oTAPI = New cTAPI
        End If

        ' Settings are copied onto the instance every time, so a reused client instance also picks
        ' up changed settings.
        oTAPI.iTAPI_Mode = iTAPI_Mode
        oTAPI.bTAPI_RegisterLines = bTAPI_RegisterLines
        oTAPI.bTAPI_RegisterAllLines = bTAPI_RegisterAllLines
        If bIsClient Then
            oTAPI.sInternalCallNumber_CurrentUser = sInternalCallNumber_CurrentUser
        End If
        ' Only a newly created instance is subscribed. A reused one keeps its earlier
        ' subscriptions, so events are not delivered twice.
        If bNewInstance Then
            AddHandler oTAPI.UpdateLog, AddressOf Me.UpdateLog
            AddHandler oTAPI.DialError, AddressOf Me.DialError
        End If

        ' Outside the GUI, a first InitTAPI pass runs with True to request the line list. Init
        ' waits for it with the same 100 ms DoEvents loop.
        If bIsGUI = False Then
            ' Client-Service
            thInitTAPI = New Thread(AddressOf InitTAPI)
            ' The Boolean reaches InitTAPI boxed as Object and is unboxed there with CBool.
            thInitTAPI.Start(True)

            While thInitTAPI.IsAlive
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(100)
            End While

            ' TAPI-Fehler wenn keine Line existiert
            If bInitTAPI_Failed = True Then
                ' The flag is cleared before leaving. A process that is neither GUI nor client
                ' ends the application with End. A client still shows its tray icon through
                ' Invoke, and both return without the second pass.
                bInitTAPI_Failed = False
                If bIsGUI = False And bIsClient = False Then
                    End
                End If
                If bIsClient Then
                    Me.Invoke(New Action(AddressOf VisibleNotifyIcon))
                End If
                bOnInit = False
                Exit Sub
            End If

        End If

        ' nur TAPI-Lines auswerten, die auch zugeordnet sind.
        iLineCount = 0
        ' Only rows with a non-empty address name are counted. The shared registration count
        ' restarts at 0, so RefreshStatus_ShowInitResult compares this pass's registrations
        ' against iLineCount.
        cTAPI.iLineCountRegistered = 0
        If bIsGUI = False Then
            For i As Integer = 0 To oTAPI.TAPI_Lines.GetLength(0) - 1
                If cDefaultFunctions.ConvertToString(oTAPI.TAPI_Lines(i, 0)) <> "" Then
                    iLineCount += 1
                End If
            Next

            If bIsClient Then
                ' The client tray icon appears once at least one line was found or an internal
                ' number is already known; otherwise it stays hidden.
                If iLineCount > 0 Or cTAPI.sInitInternalCallNumber <> "" Then
                    Me.Invoke(New Action(AddressOf VisibleNotifyIcon))
                End If

                If bNewInstance Then
                    AddHandler oTAPI.Client_TAPI_Line_Registered, AddressOf Client_TAPI_Line_Registered
                    AddHandler oTAPI.RestartClient, AddressOf RestartClient
                End If
            End If

            If bNewInstance Then
                AddHandler oTAPI.CallConnected, AddressOf CallConnected
                AddHandler oTAPI.CallDisconnected, AddressOf CallDisconnected
                AddHandler oTAPI.CallOutgoing, AddressOf CallOutgoing
                AddHandler oTAPI.CallIncoming, AddressOf CallIncoming
            End If

            ' Start() without an argument passes Nothing, and CBool(Nothing) is False. This second
            ' pass therefore runs without requesting the line list again, now that the call events
            ' are subscribed.
            thInitTAPI = New Thread(AddressOf InitTAPI)
            thInitTAPI.Start()

            While thInitTAPI.IsAlive
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(100)
            End While
        End If

        bOnInit = False

        ' TAPI-Fehler wenn keine Line existiert
        If bInitTAPI_Failed = True Then
            ' Catches a failure from the second pass; a first-pass failure was already handled and
            ' its flag cleared above. No event log entry is written in this case.
            Exit Sub
        End If
        If bOnClose Then Exit Sub

        ' Im Fehlerfall liegt evtl. auch ein Fehler bei der DB-Verbindung vor. Die Aufrufe verhindern.
        If bIsGUI Then
            ' The GUI does not initialise TAPI itself. bServiceInitCompleted is reset and the
            ' timer, firing every 2000 ms, carries on from here.
            bServiceInitCompleted = False
            tmrCheckServiceInitCompleted.Interval = 2000
            tmrCheckServiceInitCompleted.Enabled = True
            tmrCheckServiceInitCompleted.Start()
        Else
            If Not bIsClient Then
                ' Only the plain service writes the registered-lines event log entry.
                WriteEventLog_LineRegistered()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Invoke target, so the tray icon is changed on the UI thread.
    ''' </summary>
    Private Sub VisibleNotifyIcon()
        niMain.Visible = True
    End Sub

    ''' <summary>
    ''' Writes the summary on the UI thread first, then re-enables sorting. If both sort entries are
    ''' checked, both sorts run and the line-name sort is applied last.
    ''' </summary>
    Private Sub ShowInitResult()
        Me.Invoke(New Action(AddressOf RefreshStatus_ShowInitResult))

        cmSortedLine.Enabled = True
        cmSortedInternalNumber.Enabled = True

        ' Sortierreihenfolge nochmal aktivieren, da sich CheckedChanged_Event aufhängt.
        If cmSortedInternalNumber.Checked Then
            Sort_InternalNumber()
        End If
        If cmSortedLine.Checked Then
            Sort_LineName()
        End If

    End Sub

    ''' <summary>
    ''' Handles the oTAPI event subscribed once per new client instance. The result is stored in
    ''' bClient_TAPI_Line_Registered. A balloon appears only while bSettingsChanged is set, and the
    ''' flag is cleared at once, so it shows once per settings change.
    ''' </summary>
    Private Sub Client_TAPI_Line_Registered(ByVal bRegistered As Boolean)

        ' Icon in den NotifyIcons anzeigen -> anhand des Status wird die Anmeldung grafisch verdeutlicht.
        ' Client-Service nur starten wenn Lines vorhanden sind, sonst wird kein NotifyIcon angezeigt, d.h.
        ' der Service wurde vom Benutzer nicht aktiv gestartet.

        Dim icon As System.Drawing.Icon
        Dim sNotifyText As String = ""
        bClient_TAPI_Line_Registered = bRegistered

        If bRegistered Then
            ' The icon is loaded again from the embedded resource stream on every call.
            icon = New System.Drawing.Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream("selnoTor.TAPI_Status.TAPI_Active.ico"))
            niMain.Icon = icon

            If bSettingsChanged Then
                bSettingsChanged = False
                Dim sNotify As String = sStatusSuccessLine + " " + vbNewLine + sStatusInternalCallNumber + ": " + cTAPI.sInitInternalCallNumber
                HideBallonTip()
                niMain.ShowBalloonTip(iBalloonTipTimeOut, "selnoTor TAPI-Status", sNotify, ToolTipIcon.Info)
            End If

            ' With a duplicate dialable address, the text before the first " (" is trimmed and
            ' shown. For example, "201 (2)" becomes "201"; a value without " (" is shown
            ' unchanged.
            If cTAPI.bDuplicateDialableAddress Then
                If cTAPI.sInitInternalCallNumber.IndexOf(" (") > -1 Then
                    sNotifyText = cTAPI.sInitInternalCallNumber.Substring(0, cTAPI.sInitInternalCallNumber.IndexOf(" (")).Trim()
                Else
                    sNotifyText = cTAPI.sInitInternalCallNumber
                End If
            Else
                sNotifyText = cTAPI.sInitInternalCallNumber
            End If

            ' Ist in Settings ein Benutzerkürzel hinterlegt, welches auch in TAPI zur Verfügung steht?
            ' TAPI-Powertools macht das nicht, einige andere Praxisanwendungen auch nicht.
            If sInternalCallNumber_CurrentUser = "" Then
                ' bLoggingClient follows whether a user number is configured, and the tooltip
                ' suffix switches between sInActive and sActive to match.
                bLoggingClient = False
                niMain.Text = GetNotifyIconText(sStatusInternalCallNumber + ": " + sNotifyText + " (" + sInActive + ")")
            Else
                bLoggingClient = True
                niMain.Text = GetNotifyIconText(sStatusInternalCallNumber + ": " + sNotifyText + " (" + sActive + ")")
            End If

        Else
            ' Failure branch: error icon and, after a settings change, an error balloon naming the
            ' known or unknown internal number.
            icon = New System.Drawing.Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream("selnoTor.TAPI_Status.TAPI_Error.ico"))
            niMain.Icon = icon

            If bSettingsChanged Then
                bSettingsChanged = False
                Dim sNotify As String
                If cTAPI.sInitInternalCallNumber = "" Then
                    sNotify = sStatusErrorLine + " " + vbNewLine + sStatusInternalCallNumber + ": " + sStatusUnknownInternalCallNumber
                Else
                    sNotify = sStatusErrorLine + " " + vbNewLine + sStatusInternalCallNumber + ": " + cTAPI.sInitInternalCallNumber
                End If
                HideBallonTip()
                niMain.ShowBalloonTip(iBalloonTipTimeOut, "selnoTor TAPI-Status", sNotify, ToolTipIcon.Error)
            End If

            ' A failed registration always disables bLoggingClient.
            bLoggingClient = False

            If cTAPI.sInitInternalCallNumber = "" Then
                niMain.Text = GetNotifyIconText(sStatusInternalCallNumber + ": " + sStatusUnknownInternalCallNumber + " (" + sInActive + ")")
                ' The fallback search runs at most once, because bFirstCheck is cleared before it
                ' starts. It first waits, with DoEvents, for thInitMain if that thread exists.
                If bFirstCheck Then
                    bFirstCheck = False
                    ' TAPI-Powertools Nebenstellen ermittlung
                    If Not thInitMain Is Nothing Then
                        While thInitMain.IsAlive
                            System.Windows.Forms.Application.DoEvents()
                            Thread.Sleep(100)
                        End While
                    End If

                    cTAPI.bFirstCheck = False
                    ' Runs only when the startup check is enabled, TAPI found no number and a user
                    ' number is configured. Rows that are empty or start with "ERROR_" are
                    ' skipped. An exact match adopts the user number, opens the settings modally
                    ' and stops. If usable rows exist but none match, mbOpenModal stays True and
                    ' the settings open once after the loop. If no row is usable, nothing opens.
                    If bTAPI_CheckInternalNumberOnStartup And cTAPI.sInitInternalCallNumber = "" And sInternalCallNumber_CurrentUser <> "" Then
                        ' Wenn bei TAPI keine eigene Nummer festgestellt werden konnte, vielleicht gibt es ja einen abweichenden Nummernplan
                        ' bei der TAPI-Treibersoftware. In den Settings ist die eigene Benutzernummer hinterlegt
                        ' die eigene Anmeldenummer als Suchkriterium nutzen.
                        ' die Lines einzeln durchlaufen. Wegen der Nebenstellennutzung alle vergleichen, wenn in einer 
                        ' ein Benutzer angemldet ist, vermutlich die eigene Benutzernummer vorhanden.
                        Try
                            Dim sLineAddress As String
                            Dim mbOpenModal As Boolean
                            If Not oTAPI Is Nothing Then
                                If Not oTAPI.TAPI_Lines Is Nothing Then
                                    For i As Integer = 0 To oTAPI.TAPI_Lines.GetLength(0) - 1
                                        sLineAddress = CStr(oTAPI.TAPI_Lines(i, 1))
                                        If Not sLineAddress.StartsWith("ERROR_") And sLineAddress <> "" Then
                                            mbOpenModal = True
                                            If sLineAddress = sInternalCallNumber_CurrentUser Then
                                                cTAPI.sInitInternalCallNumber = sInternalCallNumber_CurrentUser
                                                OpenSettings(True)
                                                mbOpenModal = False
                                                Exit For
                                            End If
                                        End If
                                    Next
                                    If mbOpenModal Then
                                        OpenSettings(True)
                                    End If
                                End If
                            End If
                        Catch
                        End Try
                    End If

                End If
            Else
                ' A known number is stripped of its " (" suffix in the same way as on success, but
                ' always shown as inactive.
                If cTAPI.bDuplicateDialableAddress Then
                    If cTAPI.sInitInternalCallNumber.IndexOf(" (") > -1 Then
                        sNotifyText = cTAPI.sInitInternalCallNumber.Substring(0, cTAPI.sInitInternalCallNumber.IndexOf(" (")).Trim()
                    Else
                        sNotifyText = cTAPI.sInitInternalCallNumber
                    End If
                Else
                    sNotifyText = cTAPI.sInitInternalCallNumber
                End If

                niMain.Text = GetNotifyIconText(sStatusInternalCallNumber + ": " + sNotifyText + " (" + sInActive + ")")
            End If

        End If

        ' Both flags are cleared on every path, so the fallback search can only happen on the
        ' first event.
        bFirstCheck = False
        cTAPI.bFirstCheck = False

    End Sub

    ''' <summary>
    ''' Appends a timestamped "registered of counted" line to the log. Success needs every counted
    ''' line registered and at least one line. For example, 3 of 3 gives sStatusSuccessLines, 0 of 0
    ''' gives sStatusErrorNoLines, and 1 of 3 gives "2 " + sStatusErrorLines.
    ''' </summary>
    Private Sub RefreshStatus_ShowInitResult()
        If (txtLog.Text <> "") Then
            txtLog.Text += vbNewLine
        End If
        txtLog.Text += "[" + Now.ToString("dd.MM.yyyy HH:mm:ss") + "]  " + cTAPI.iLineCountRegistered.ToString() + " von " + iLineCount.ToString + " TAPI-Lines erfolgreich initialisiert." + vbNewLine
        ' Moving the caret to the end before ScrollToCaret keeps the newest entry visible.
        txtLog.SelectionStart = txtLog.Text.Length
        txtLog.ScrollToCaret()

        Dim icon As System.Drawing.Icon
        Dim sText As String
        If cTAPI.iLineCountRegistered = iLineCount And iLineCount <> 0 Then
            icon = New System.Drawing.Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream("selnoTor.TAPI_Status.TAPI_Active.ico"))
            niMain.Icon = icon
            If iLineCount = 1 Then
                sText = sStatusSuccessLine
            Else
                sText = sStatusSuccessLines
            End If
            HideBallonTip()
            niMain.ShowBalloonTip(iBalloonTipTimeOut, "selnoTor TAPI-Status", sText, ToolTipIcon.Info)
            niMain.Text = GetNotifyIconText(sText)
            lblStatus.Text = sText
        Else
            icon = New System.Drawing.Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream("selnoTor.TAPI_Status.TAPI_Error.ico"))
            niMain.Icon = icon

            If iLineCount = 0 Then
                sText = sStatusErrorNoLines
            Else
                If (iLineCount - cTAPI.iLineCountRegistered) = 1 Then
                    sText = sStatusErrorLine
                Else
                    sText = sStatusErrorLines
                End If
                sText = CStr(iLineCount - cTAPI.iLineCountRegistered) + " " + sText
            End If
            HideBallonTip()
            niMain.ShowBalloonTip(iBalloonTipTimeOut, "selnoTor TAPI-Status", sText, ToolTipIcon.Error)
            niMain.Text = GetNotifyIconText(sText)
            lblStatus.Text = sText
            ' The status image switches to Busy only in the error case.
            lblStatusType.ImageIndex = tapiStatusImage.Busy
        End If
        ' Hides the progress bar in both cases; RefreshStatus_ProgressBarUpdate shows it again on
        ' the next update.
        prgStatus.Visible = False

    End Sub

    ''' <summary>
    ''' Prefixes sNotifyIconText, then keeps the first 63 characters, so a 70-character result loses
    ''' its last 7.
    ''' </summary>
    Private Function GetNotifyIconText(ByVal sText As String) As String
        ' Text für das NotifyIcon festlegen (max. 63 Stellen) - Das .Net-Framework schneidet bei der Eigenschaft .Text 
        ' den Text nicht automatisch ab sondern wirft eine Ausnahme.
        sText = sNotifyIconText + sText

        If sText.Length > 63 Then
            sText = sText.Substring(0, 63)
        End If

        Return sText
    End Function

    ''' <summary>
    ''' Thread entry point; the parameter is Object because it is started through Thread.Start with
    ''' an argument. sError starts empty, is passed to oTAPI.InitTAPI and is logged with event ID
    ''' 3000 on failure. The error display is skipped while cTAPI.bOnClose is set, but
    ''' bInitTAPI_Failed is set either way for Init to read after the thread ends.
    ''' </summary>
    Private Sub InitTAPI(ByVal bGetTAPI_Lines As Object)
        Dim sError As String
        sError = ""
        If oTAPI.InitTAPI(sError, CBool(bGetTAPI_Lines), False, False) = False Then
            ' TAPI-Fehler wenn keine Line existiert
            If cTAPI.bOnClose = False Then
                StatusText("TapiSrv: ERROR")
                UpdateLog(sError, True, True, 3000)
                HideBallonTip()
                niMain.ShowBalloonTip(iBalloonTipTimeOut, "selnoTor TAPI-Status", lblStatus.Text, ToolTipIcon.Error)
                niMain.Text = GetNotifyIconText(lblStatus.Text)
            End If

            bInitTAPI_Failed = True
        End If
    End Sub

    ''' <summary>
    ''' Forwards to the UI thread only in GUI mode; otherwise the value is dropped.
    ''' </summary>
    Private Sub ProgressBarMaximum(ByVal iValue As Integer)
        If bIsGUI Then
            Me.Invoke(New Action(Of Integer)(AddressOf RefreshStatus_ProgressBarMaximum), iValue)
        End If
    End Sub

    Private Sub ProgressBarUpdate(ByVal iValue As Integer)
        If bIsGUI Then
            Me.Invoke(New Action(Of Integer)(AddressOf RefreshStatus_ProgressBarUpdate), iValue)
        End If
    End Sub

    ''' <summary>
    ''' Always invokes; RefreshStatus_LineInfo itself decides whether anything is shown.
    ''' </summary>
    Private Sub LineInfo(ByVal iTapiLineIndex As Integer, ByVal sAddressName As String, ByVal sDialableAddress As String)
        Me.Invoke(New Action(Of Integer, String, String)(AddressOf RefreshStatus_LineInfo), iTapiLineIndex, sAddressName, sDialableAddress)
    End Sub

    Private Sub LineRegistered(ByVal iLineCountRegistered As Integer, ByVal iMaxLengthInternalCallNumber As Integer, _
                               ByVal sTL_Name As String, ByVal sTL_InternalCallNumber As String, ByVal sStaffName As String, _
                               ByVal iTL_RegisteredEvent As Integer)
        Me.Invoke(New Action(Of Integer, Integer, String, String, String, Integer)(AddressOf RefreshStatus_LineRegistered), iLineCountRegistered, iMaxLengthInternalCallNumber, sTL_Name, sTL_InternalCallNumber, sStaffName, iTL_RegisteredEvent)
    End Sub

    ''' <summary>
    ''' Works in three modes and is also subscribed to oTAPI.UpdateLog. In a client, sLog is not
    ''' written; the tooltip shows the connection-failure text only while bREST_Error_OnConnect is
    ''' set. In the GUI, Log runs through Invoke, and in a service it is called directly.
    ''' </summary>
    Public Sub UpdateLog(ByVal sLog As String, ByVal bIsError As Boolean, ByVal bDoUpdate As Boolean, ByVal iEventID As Integer)
        If bIsClient Then
            If bREST_Error_OnConnect Then
                ' Statusanzeige im Fehlerfall.
                Dim sText As String
                sText = sStatusConnectToRESTFailed
                ' Same 63-character limit as GetNotifyIconText, but without the sNotifyIconText
                ' prefix.
                If sText.Length > 63 Then sText = sText.Substring(0, 63)
                niMain.Text = sText
            End If
        ElseIf bIsGUI Then
            Me.Invoke(New Action(Of String, Boolean, Boolean, Integer)(AddressOf Log), sLog, bIsError, bDoUpdate, iEventID)
        Else
            Log(sLog, bIsError, bDoUpdate, iEventID)
        End If
    End Sub

    Private Sub ShowMenuErrorLog()
        cmFehlerbericht.Visible = True
    End Sub

#End Region

#Region "GUI Functions (Thread)"

    Private Sub RefreshStatus_ProgressBarMaximum(ByVal iValue As Integer)
        prgStatus.Maximum = iValue
    End Sub

    ''' <summary>
    ''' On the first update after being hidden, the bar is placed 10 px right of the status label
    ''' and shown.
    ''' </summary>
    Private Sub RefreshStatus_ProgressBarUpdate(ByVal iValue As Integer)
        If Not prgStatus.Visible Then
            prgStatus.Left = lblStatus.Left + lblStatus.Width + 10
            prgStatus.Visible = True
        End If
        prgStatus.Value = iValue
    End Sub

    Private Sub RefreshStatus_ConnectToREST()
        lblStatus.Text = sStatusConnectToREST
        HideBallonTip()
        niMain.ShowBalloonTip(iBalloonTipTimeOut, "selnoTor TAPI-Status", sStatusConnectToREST, ToolTipIcon.Info)
        niMain.Text = GetNotifyIconText(sStatusConnectToREST)
    End Sub

    ''' <summary>
    ''' Runs once until bInitTAPI_Refreshed is reset, which Init does in GUI mode.
    ''' </summary>
    Private Sub RefreshStatus_InitTAPI()
        If bInitTAPI_Refreshed Then Exit Sub

        bInitTAPI_Refreshed = True

        lblStatus.Text = sStatusInitTAPI
        ' Refresh paints the label immediately, because the caller may block before the next
        ' message loop pass.
        lblStatus.Refresh()
        lblStatusType.ImageIndex = tapiStatusImage.Automatic

        Dim icon As System.Drawing.Icon
        icon = New System.Drawing.Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream("selnoTor.TAPI_Status.TAPI_Busy.ico"))
        niMain.Icon = icon
        ' Services always get the balloon; clients only after a settings change.
        If Not bIsClient Or bSettingsChanged Then
            HideBallonTip()
            niMain.ShowBalloonTip(iBalloonTipTimeOut, "selnoTor TAPI-Status", sStatusInitTAPI, ToolTipIcon.Info)
        End If
        niMain.Text = GetNotifyIconText(sStatusInitTAPI)

    End Sub

    ''' <summary>
    ''' Stores the name and address into row iTapiLineIndex, then rescans all rows and builds three
    ''' controls for each newly named row. These are a coral number label, a checkbox with the line
    ''' name and a call-info label, stacked downward from iTop.
    ''' </summary>
    Private Sub RefreshStatus_LineInfo(ByVal iTapiLineIndex As Integer, ByVal sAddressName As String, ByVal sDialableAddress As String)
        If bIsGUI = False Then Exit Sub ' nur in der GUI anzeigen, nicht bei windowsStartupHandler oder Fehlerbericht

        Dim lblLine As Label
        Dim chkLine As CheckBox
        Dim lblCall As Label

        Dim ii As Integer = 0

        oTAPI.TAPI_Lines(iTapiLineIndex, 0) = sAddressName
        oTAPI.TAPI_Lines(iTapiLineIndex, 1) = sDialableAddress

        Dim sInternalNumber As String
        Dim sName As String

        ' Every call scans all rows again. bControlIndexAdded makes sure each row gets its
        ' controls and adds to iLineCount only once.
        For ii = 0 To oTAPI.TAPI_Lines.GetLength(0) - 1
            If Not bControlIndexAdded(ii) Then
                sName = cDefaultFunctions.ConvertToString(oTAPI.TAPI_Lines(ii, 0)) ' Address Name
                If sName <> "" Then
                    bControlIndexAdded(ii) = True
                    ' In the GUI, iLineCount grows here once per named row; outside the GUI, Init
                    ' counts the rows itself.
                    iLineCount += 1

                    ' TAPI-Line - intern Nummer kompakt anzeigen
                    lblLine = New Label
                    sInternalNumber = cDefaultFunctions.ConvertToString(oTAPI.TAPI_Lines(ii, 1)) ' DialableAddress
                    lblLine.BorderStyle = BorderStyle.None
                    lblLine.ForeColor = Color.Black
                    lblLine.BackColor = Color.Coral
                    lblLine.TextAlign = ContentAlignment.MiddleCenter
                    lblLine.Left = -1 ' Controls besitzen einen Abstand nach Links von 1
                    lblLine.Width = 32
                    lblLine.Top = iTop

                    ' The six-character "ERROR_" prefix is removed for display, so "ERROR_201"
                    ' shows "201", and the tooltip marks a duplicate extension.
                    If sInternalNumber.StartsWith("ERROR_") Then
                        lblLine.Text = sInternalNumber.Substring(6)
                        tipMain.SetToolTip(lblLine, "TAPI-Line mit gleicher Nebenstelle bereits vorhanden.")
                    Else
                        lblLine.Text = sInternalNumber
                        tipMain.SetToolTip(lblLine, "Kein Benutzer mit dieser Nebenstelle vorhanden.")
                    End If

                    ' Texts longer than 4 characters get the smaller font to fit the 32 px width.
                    If lblLine.Text.Length > 4 Then
                        lblLine.Font = New Font("Courier New", 6.5F)
                    Else
                        lblLine.Font = New Font("Courier New", 8.0F)
                    End If

                    ' The Tag format is "kind|number|name", and the number keeps any "ERROR_"
                    ' prefix. ImageIndex works as a running control number: each row takes three
                    ' consecutive values, so the first row gets 0, 1 and 2 and the next starts at
                    ' 3.
                    lblLine.Tag = "INTERNAL_NUMBER" + "|" + sInternalNumber + "|" + sName
                    lblLine.ImageIndex = iCtlIndex
                    panStatus.Controls.Add(lblLine)
                    lblLine.BringToFront()
                    lblLine.Visible = True

                    ' CheckBox
                    chkLine = New CheckBox
                    chkLine.Font = New Font("Verdana", 8.0F)
                    chkLine.ForeColor = Color.Black
                    chkLine.BackColor = Color.White
                    chkLine.TextAlign = ContentAlignment.BottomLeft
                    chkLine.CheckAlign = ContentAlignment.MiddleRight
                    chkLine.Width = 169 'Controls besitzen einen Abstand nach Rechts von 4
                    chkLine.Left = lblLine.Left + lblLine.Width + 4
                    chkLine.Top = iTop - 1
                    chkLine.UseMnemonic = False

                    If sName.StartsWith("ERROR_") Then
                        chkLine.Text = sName.Substring(6)
                    Else
                        chkLine.Text = sName
                    End If

                    chkLine.Tag = "TAPI_LINE_NAME" + "|" + sInternalNumber + "|" + sName
                    iCtlIndex += 1
                    chkLine.ImageIndex = iCtlIndex
                    ' With AutoCheck off, clicking never toggles the box; only code changes its
                    ' state, and chkTAPI_Lines_Paint draws it.
                    chkLine.AutoCheck = False
                    chkLine.AutoEllipsis = True
                    panStatus.Controls.Add(chkLine)
                    AddHandler chkLine.Paint, AddressOf chkTAPI_Lines_Paint
                    chkLine.Visible = True

                    ' The number label takes the checkbox height, which is known only after the
                    ' checkbox is created.
                    lblLine.Height = chkLine.Height

                    ' älteste Anruferinformation anzeigen
                    lblCall = New Label
                    lblCall.Font = New Font("Courier New", 8.0F)
                    lblCall.BackColor = Color.White
                    lblCall.TextAlign = ContentAlignment.TopLeft
                    ' The call label sits 155 px into the checkbox and 4 px lower, overlaying its
                    ' right part.
                    lblCall.Left = chkLine.Left + 155
                    lblCall.Top = iTop + 4
                    lblCall.Height = chkLine.Height
                    lblCall.Tag = "CALL_INFO" + "|" + sInternalNumber + "|" + sName
                    iCtlIndex += 1
                    lblCall.ImageIndex = iCtlIndex
                    lblCall.AutoSize = True
                    panStatus.Controls.Add(lblCall)
                    lblCall.BringToFront()
                    lblCall.Visible = True

                    ' The next row starts one pixel less than a checkbox height lower, so borders
                    ' overlap. With a height of 24, the first row is at -1 and the second at 22.
                    iTop += chkLine.Height - 1
                    iCtlIndex += 1

                End If
            End If
        Next

        Dim icon As System.Drawing.Icon
        ' The busy icon is set again after each line info, until ShowInitResult sets the final
        ' icon.
        icon = New System.Drawing.Icon(Assembly.GetExecutingAssembly().GetManifestResourceStream("selnoTor.TAPI_Status.TAPI_Busy.ico"))
        niMain.Icon = icon

    End Sub

#End Region

End Class
