' Handles the main form's shutdown, tray and menu interaction, the status-client connection to the
' local service, and the feeding of event-log entries into either the form's list view or the
' activity monitor server. CloseApplication is the shutdown path for the menu and WndProc. It may
' ask the user first, then sets bOnClose, which ends the loops in UpdateEventLog, InitListener and
' Listen. After that it either stops the servers or closes the TCP client, depending on the
' bIsGUI/bIsClient role, releases TAPI and closes the form. InitListener connects to the status
' port, Register performs a one-line handshake, and Listen reads pipe-separated messages on its
' own thread and passes them to UI methods through Invoke. The fields client, streamr and streamw
' are shared by InitListener, Register, Listen and CloseApplication.
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.IO

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The dialog part runs only in the GUI or client role and only while no session shutdown
    ''' (bOnShutdown) is in progress; the teardown below runs at most once per process because of
    ''' bOnClose.
    ''' </summary>
    Public Sub CloseApplication()

        ' Exit, if "OnClose" was already raised before
        If bOnClose = True Then
            Exit Sub
        End If

        ' Ask user, if GUI or if Client (if Client application is connected to service)
        If bIsGUI = True Or bIsClient = True Then

            If bOnShutdown = False Then


                ' Exit, if service close dialog was canceled by the user
                If bDoNotClose = True And Not Me.Text = cDefaultFunctions.sWindowsTextCharToCheck Then
                    bDoNotClose = False
                    Exit Sub
                End If

                ' Switching TopMost on and off around BringToFront and Activate lifts the window
                ' above others once without leaving it permanently on top, so the question dialog
                ' below is not hidden behind other windows.
                TopMost = True
                ' Focus and bring to front
                BringToFront()
                Activate()
                TopMost = False

                ' MessageBox is visible -> prevent change and show MessageBox only once
                If bOnCloseQuestion = True Then Exit Sub
                ' The flag is reset only when the user answers No, so while the modal dialog is
                ' open a second close request returns here instead of opening another box.
                bOnCloseQuestion = True

                ' A title equal to sWindowsTextCharToCheck means the close came through WM_SETTEXT
                ' in WndProc, so no question is asked and the window is hidden instead.
                If Not Me.Text = cDefaultFunctions.sWindowsTextCharToCheck Then

                    ' Service -> Ask user if GUI should be closed (main service always runs on background)
                    If bServiceRunning = True Then
                        ' The default button is Button2, so pressing Enter answers No and keeps
                        ' the window open.
                        If MessageBox.Show(Me, "selnoTor TAPI-Status wirklich beenden?" & vbNewLine & vbNewLine & "Hinweis:" & vbNewLine & "Der selnoTor TAPI-Dienst wird dadurch nicht beendet.", "TAPI-Status beenden", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.No Then
                            bOnCloseQuestion = False
                            Exit Sub
                        End If

                    Else

                        ' Client -> Ask user, if still connected to main service
                        If bIsClient = True Then
                            ' The client asks only while its TAPI line registration is flagged;
                            ' without a registered line it closes without a question.
                            If bClient_TAPI_Line_Registered = True Then
                                If MessageBox.Show(Me, cLanguage.GetLngString(5507, Nothing), cLanguage.GetLngString(5508, Nothing), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.No Then
                                    bOnCloseQuestion = False
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If

                Else

                    ' Current Textblock equals sWindowsTextCharToCheck -> Process is asking -> Hide window (close app)
                    Me.Text = "selnoTor TAPI-Status"
                    HideWindow()
                    TopMost = True

                End If

            End If

        End If

        ' Set OnClose -> Do not handle any UI events anymore
        bOnClose = True
        ' From here the shutdown is committed; cTAPI receives its own copy of the flag so its code
        ' can also stop handling events.
        cTAPI.bOnClose = True

        ' Hide window
        If bIsGUI = True Or bIsClient = True Then
            ' The tray menu is detached from niMain before cm is disposed, so the tray icon no
            ' longer points to a disposed menu.
            Me.Opacity = 0
            Me.Visible = False
            Me.niMain.ContextMenuStrip = Nothing
            Me.cm.Dispose()
        End If

        ' Set OnShutDown
        bOnShutdown = True

        ' Close listeners
        If bIsClient = False Then

            If bIsGUI = False Then

                ' The service role pauses two seconds, then stops the activity monitor, status and
                ' dialer servers in that order.
                Thread.Sleep(2000)


                cActivityMonitorServer.StopServer()
                cStatusServer.StopServer()
                cDialerServer.StopServer()

                ' While waiting for the TAPI init thread, DoEvents keeps the UI thread processing
                ' messages, so calls that thread marshals through Invoke can still finish and let
                ' it end.
                If Not thInitTAPI Is Nothing Then
                    Do While thInitTAPI.IsAlive
                        Application.DoEvents()
                        Thread.Sleep(100)
                    Loop
                End If

            Else
                ' Each Close has its own Try, so a failure on one stream does not skip closing the
                ' others; the fields are then set to Nothing, which Listen's loop condition and
                ' its catch turn into an exit.
                Try
                    streamw.Close()
                Catch
                End Try
                Try
                    streamr.Close()
                Catch
                End Try
                Try
                    client.Close()
                Catch
                End Try
                streamw = Nothing
                streamr = Nothing
                client = Nothing
                ' Waits for the listen and init-listener threads to end while still pumping
                ' messages; the sleep interval between checks is iLogCount milliseconds.
                If Not thListen Is Nothing Then
                    Do While thListen.IsAlive
                        Application.DoEvents()
                        Thread.Sleep(iLogCount)
                    Loop
                End If
                If Not thInitListener Is Nothing Then
                    Do While thInitListener.IsAlive
                        Application.DoEvents()
                        Thread.Sleep(iLogCount)
                    Loop
                End If
            End If
        End If

        ' Release TAPI:
        CloseApp()

        ' Release form
        RemoveHandler Me.FormClosing, AddressOf frmMain_FormClosing
        Try
            Me.Close()
            Me.Dispose()
        Catch
        End Try

        ' Only the GUI and client roles end the process here, with Application.Exit followed by
        ' End; the service role returns to its caller after the form is closed.
        If bIsGUI = True Or bIsClient = True Then
            Try
                Application.Exit()
                End
            Catch
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Alt+A selects the whole log text; Alt+C copies the selection as text, but only when it holds
    ''' more than whitespace.
    ''' </summary>
    Private Sub txtLog_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles txtLog.KeyDown
        If e.Alt = True Then
            If e.KeyCode = Keys.A Then
                txtLog.SelectionStart = 0
                txtLog.SelectionLength = txtLog.TextLength
            End If
            If e.KeyCode = Keys.C And txtLog.SelectedText.Trim <> "" Then
                Clipboard.SetData(DataFormats.Text, txtLog.SelectedText)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Restores the window from its hidden tray state (Opacity 0) with the saved size and window
    ''' state, and sets bDoNotClose so that the next close request is consumed by CloseApplication
    ''' instead of ending the program.
    ''' </summary>
    Private Sub cmStatus_Click(sender As Object, e As System.EventArgs) Handles cmStatus.Click

        ' Layout is suspended during the restore, resumed, and then suspended again around
        ' RefreshLogoPosition, so the logo is placed using the final window size.
        SuspendLayout()

        ' Show window
        If Me.Opacity = 0 Then

            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
            Me.ShowInTaskbar = True
            panStatus.Visible = False

            ' MinimumSize is set before the saved height and width, so stored values below the
            ' minimum are raised to it when they are assigned.
            MinimumSize = New Size(WindowMinimumWidth, WindowMinimumHeight)

            Me.Height = LastWindowHeight
            Me.Width = LastWindowWidth
            Me.WindowState = LastWindowState

            Me.picLogo.Visible = False
            Me.lblCopyright.Visible = False

            Me.Opacity = 1
            Me.Visible = True
            bDoNotClose = True

            txtLog.ScrollToCaret()

        End If

        ' Focus and bring to front
        BringToFront()
        Activate()
        Me.Refresh()
        Me.ResumeLayout(True)

        SuspendLayout()
        RefreshLogoPosition()
        Me.ResumeLayout(True)

    End Sub

    ''' <summary>
    ''' Raises the window once like CloseApplication does, then shows the product name, version text
    ''' and version in an information box.
    ''' </summary>
    Private Sub cmInfo_Click(sender As Object, e As System.EventArgs) Handles cmInfo.Click

        TopMost = True
        ' Focus and bring to front
        BringToFront()
        Activate()
        TopMost = False

        ' MessageBox is visible -> prevent change and show MessageBox only once
        If bOnInfoMessage = True Then Exit Sub
        ' bOnInfoMessage blocks a second information box while one is open and is cleared after
        ' the user presses OK.
        bOnInfoMessage = True

        MessageBox.Show(Me, "selnoTor TAPI-Status" & vbNewLine & vbNewLine & sVersionText & " " & sVersion & vbNewLine & vbNewLine & "© 1997-2022 selnoTor software GmbH" & vbNewLine & vbNewLine & "www.selnotor.example", sInformation, MessageBoxButtons.OK, MessageBoxIcon.Information)
        bOnInfoMessage = False

    End Sub

    Private Sub cmBeenden_Click(sender As Object, e As System.EventArgs) Handles cmBeenden.Click
        ' Clearing bDoNotClose first keeps CloseApplication from consuming this request.
        bDoNotClose = False
        CloseApplication()
    End Sub

    ''' <summary>
    ''' While no shutdown is in progress, WM_QUERYENDSESSION sets bOnShutdown, which skips every
    ''' close dialog, lets the base class answer, then ends the process. WM_SETTEXT is processed by
    ''' the base class first so that Text already holds the new title; a title equal to
    ''' sWindowsTextCharToCheck then starts a close.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If bOnShutdown = False Then
            If m.Msg = WM_QUERYENDSESSION Then
                bOnShutdown = True
                MyBase.WndProc(m)
                Me.Close()
                Application.Exit()
                End
            ElseIf m.Msg = WM_SETTEXT Then
                MyBase.WndProc(m)
                If Text = cDefaultFunctions.sWindowsTextCharToCheck Then
                    Me.Close()
                End If
            Else
                MyBase.WndProc(m)
            End If
        Else
            MyBase.WndProc(m)
        End If
    End Sub

    Private Sub niMain_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles niMain.MouseClick

        ' After bOnClose is set, a tray click only shows the form again with the menu removed and
        ' does not open any menu.
        If bOnClose = True Then

            niMain.ContextMenuStrip = Nothing
            cm.Dispose()
            RefreshLogoPosition()
            Me.Opacity = 1
            BringToFront()
            Activate()

        Else
            ' Bug in Windows XP Icon animation
            ' Workaround:
            Dim icoTemp As Icon = niMain.Icon

            ' Setting Icon to Nothing and back makes the tray icon be assigned again on every
            ' click.
            niMain.Icon = Nothing
            niMain.Icon = icoTemp

            If Not niMain.ContextMenuStrip Is Nothing Then
                If e.Button = Windows.Forms.MouseButtons.Left Then
                    ' Left click opens the same menu as right click, through NotifyIcon's
                    ' non-public ShowContextMenu method; Mono's NotifyIcon has none, so the menu
                    ' opens at the cursor there.
                    Dim methodInfo As Reflection.MethodInfo = GetType(NotifyIcon).GetMethod("ShowContextMenu", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                    If methodInfo Is Nothing Then
                        niMain.ContextMenuStrip.Show(Cursor.Position)
                    Else
                        methodInfo.Invoke(niMain, Nothing)
                    End If
                End If
            End If
        End If

    End Sub

    Private Sub picLogo_Click(sender As System.Object, e As System.EventArgs) Handles picLogo.Click
        Try
            ' A failure to start the link is ignored.
            System.Diagnostics.Process.Start("http:\\www.selnotor.example")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Runs as an endless polling loop and reaches the UI only through Invoke, so it is meant for a
    ''' worker thread. Every five seconds it checks the application's own event log. When the entry
    ''' count has changed, it scans that log from the newest entry down. In GUI mode it rebuilds the
    ''' list view. Otherwise it sends the newest entry and the newest error to the activity monitor.
    ''' </summary>
    Private Sub UpdateEventLog()

        Dim iLogIndex As Integer

        Dim j As Integer, iWhile As Integer, iPos As Integer
        Dim bGotFirstInformation As Boolean, bGotFirstError As Boolean
        Dim arrLogs() As EventLog
        Dim iMaxLines As Integer
        Dim objEventLog As EventLog
        Dim iSymbol As Integer, sTimeGenerated As String = "", sEventText As String

        ' The limit check below runs before the counter is raised, so up to iMaxLines + 1 entries,
        ' 101 here, are processed per pass.
        iMaxLines = 100

        Try
            ' Get logs
            arrLogs = EventLog.GetEventLogs
        Catch
            Exit Sub
        End Try

        Do

            ' Any exception during one pass is swallowed, and the loop tries again after the next
            ' five-second pause.
            Try

                ' Exit if application is closing
                If bOnClose = True Then Exit Sub

                ' Update log list every five seconds
                Threading.Thread.Sleep(5000)

                ' Set counter for listbox lines
                iWhile = 0

                ' Set Information/Error flags (flag to get only last information/error)
                bGotFirstInformation = False
                bGotFirstError = False

                ' Loop thru logs
                For Each objEventLog In arrLogs

                    If objEventLog.Log = "selnoTor-TAPI" Then

                        ' Return, if log has not changed
                        If iLogIndex = objEventLog.Entries.Count Then
                            Exit For
                        End If

                        ' WORKAROUND: Wait until log "body" was created...
                        Thread.Sleep(2000)

                        ' Refresh LogIndex
                        iLogIndex = objEventLog.Entries.Count

                        ' Begin update list if GUI application is active
                        If bIsGUI = True Then
                            lvwEvents.BeginUpdate()

                            ' Clear events listview
                            Invoke(New Action(AddressOf ClearEventLog))

                        End If

                        ' Refresh loglines
                        If objEventLog.Entries.Count > 0 Then
                            ' Walking from the last index down to 0 visits the newest entries
                            ' first, so the list shows newest on top and the non-GUI branch sees
                            ' the newest entry first.
                            For j = objEventLog.Entries.Count - 1 To 0 Step -1
                                If iWhile > iMaxLines Then
                                    Exit For
                                End If
                                Select Case objEventLog.Entries(j).InstanceId
                                    ' Entries with InstanceId 9 or below are skipped and do not
                                    ' count toward the line limit.
                                    Case Is > 9
                                        iWhile += 1
                                        ' Get symbol (Information|Warning|Error)
                                        Select Case objEventLog.Entries(j).EntryType
                                            Case EventLogEntryType.Information
                                                iSymbol = 0
                                            Case EventLogEntryType.Warning
                                                iSymbol = 1
                                            Case Else
                                                iSymbol = 2
                                        End Select
                                        ' Get time generated
                                        sTimeGenerated = objEventLog.Entries(j).TimeGenerated.ToString("dd.MM.yyyy HH:mm:ss")
                                        ' Get eventtext
                                        sEventText = objEventLog.Entries(j).Message
                                        ' Remove (system) information from message text (first Carriage Return/Line Feed)
                                        iPos = sEventText.IndexOf(vbCrLf)
                                        If iPos > -1 Then
                                            sEventText = sEventText.Substring(0, iPos)
                                        End If
                                        ' Add row in events listview (use invoke to access listview from another thread)
                                        If bIsGUI = True Then
                                            Invoke(New Action(Of Integer, String, String)(AddressOf AddEventLog), iSymbol, sTimeGenerated, sEventText)
                                        Else


                                            ' Set activity info
                                            If bGotFirstInformation = False Then
                                                bGotFirstInformation = True
                                                cActivityMonitorServer.LastEventText = "|" & iSymbol & "|" & sTimeGenerated & "|" & sEventText
                                                cActivityMonitorServer.ActivityInfo = cActivityMonitorServer.LastActivityText & cActivityMonitorServer.LastEventText
                                            End If
                                            ' The newest error is appended as a second
                                            ' "|2|time|text" block. When the newest entry is
                                            ' itself an error, that same entry fills both blocks.
                                            If iSymbol = 2 Then
                                                If bGotFirstError = False Then
                                                    bGotFirstError = True
                                                    cActivityMonitorServer.LastEventText = cActivityMonitorServer.LastEventText & "|" & iSymbol & "|" & sTimeGenerated & "|" & sEventText
                                                    cActivityMonitorServer.ActivityInfo = cActivityMonitorServer.LastActivityText & cActivityMonitorServer.LastEventText
                                                    ' Once the newest error is found the scan ends;
                                                    ' until then entries are scanned up to the line
                                                    ' limit.
                                                    Exit For
                                                End If
                                            End If

                                        End If

                                End Select
                            Next
                        End If

                        ' Update listbox if GUI application is active
                        If bIsGUI = True Then
                            lvwEvents.EndUpdate()
                        End If

                        ' Only the first log with the matching name is processed in each pass.
                        Exit For

                    End If

                Next

            Catch
            End Try

        Loop

    End Sub

    ''' <summary>
    ''' Runs on the UI thread through Invoke from UpdateEventLog.
    ''' </summary>
    Private Sub ClearEventLog()
        Me.lvwEvents.Items.Clear()
    End Sub

    ''' <summary>
    ''' iSymbol is the image index in the list view's image list (0 information, 1 warning, 2
    ''' error), followed by the time and text columns; it runs on the UI thread through Invoke.
    ''' </summary>
    Private Sub AddEventLog(iSymbol As Integer, sTimeGenerated As String, sEventText As String)
        ' Add row in events listview
        Dim lvw As ListViewItem = lvwEvents.Items.Add("")
        lvw.ImageIndex = iSymbol
        lvw.SubItems.Add(sTimeGenerated)
        lvw.SubItems.Add(sEventText)

    End Sub

    ''' <summary>
    ''' Rebuilds the settings table from the form's fields. The TSP row must stay last, because
    ''' RefreshInformationsProvider updates the final row in place.
    ''' </summary>
    Private Sub RefreshInformations()

        Dim lvw As ListViewItem

        lvwInformations.BeginUpdate()

        ' Clear listview
        lvwInformations.Items.Clear()


        ' URL
        lvw = lvwInformations.Items.Add("URL")
        lvw.SubItems.Add(sURL)

        ' Certificate (disabled/enabled)
        lvw = lvwInformations.Items.Add("Zertifikatsüberprüfung")
        If bDisableCertificateValidation = True Then
            lvw.SubItems.Add("Inaktiv")
        Else
            lvw.SubItems.Add("Aktiv")
        End If

        ' User
        lvw = lvwInformations.Items.Add("Benutzer")
        lvw.SubItems.Add(sBenutzer)


        ' TAPI mode (0 = Win32API/1 = COM)
        lvw = lvwInformations.Items.Add("TAPI-Modus")
        If iTAPI_Mode = 0 Then
            lvw.SubItems.Add("WinAPI")
        Else
            lvw.SubItems.Add("COM")
        End If

        ' Show if TAPI-Server should be shotdown before initializing TAPI
        If bTAPI_ShutdownBeforeInit = True Then
            lvw = lvwInformations.Items.Add("TapiSrv-Dienst vor Initialisierung beenden")
            lvw.SubItems.Add("Ja")
        End If

        ' TAPI reregister lines
        lvw = lvwInformations.Items.Add("TAPI-Lines bei Inaktivität neu registrieren")
        If bTAPI_RegisterLines = True Then
            lvw.SubItems.Add("Ja")
        Else
            lvw.SubItems.Add("Nein")
        End If

        ' TAPI line filter
        lvw = lvwInformations.Items.Add("TAPI-Line Filter")
        ' An empty filter and "*" are both shown as "-".
        If sTAPI_LineFilter = "" Or sTAPI_LineFilter = "*" Then
            lvw.SubItems.Add("-")
        Else
            lvw.SubItems.Add(sTAPI_LineFilter)
        End If

        ' Unit-Nr (DDI)
        lvw = lvwInformations.Items.Add("Anlagen-Nr.")
        lvw.SubItems.Add(iTAPI_UnitNumber)

        ' Prefix
        lvw = lvwInformations.Items.Add("Amtsnummer")
        lvw.SubItems.Add(sTAPI_Prefix)

        ' Remove prefix
        lvw = lvwInformations.Items.Add("Amtsnummer aus Rufnummer entfernen")
        If bTAPI_RemovePrefix = True Then
            lvw.SubItems.Add("Ja")
        Else
            lvw.SubItems.Add("Nein")
        End If

        ' Countrycode
        lvw = lvwInformations.Items.Add("Landeskennzahl")
        ' A leading "00" is shown in plus notation, for example "0049" becomes "+49"; other values
        ' are shown unchanged.
        If sTAPI_CountryCode.StartsWith("00") Then
            lvw.SubItems.Add("+" & sTAPI_CountryCode.Substring(2))
        Else
            lvw.SubItems.Add(sTAPI_CountryCode)
        End If

        ' Activity Monitor enabled/disabled
        lvw = lvwInformations.Items.Add("TAPI-Aktivitätsanzeige")
        If bActivityMonitor_Active = True Then
            lvw.SubItems.Add("Aktiv")
        Else
            lvw.SubItems.Add("Inaktiv")
        End If

        ' IP-Address
        lvw = lvwInformations.Items.Add("IP-Adresse")
        lvw.SubItems.Add(sIP_Address)

        ' Port-Dialer
        lvw = lvwInformations.Items.Add("Port (TAPI-Dialer)")
        lvw.SubItems.Add(sDialer_Port)

        ' Port-Status
        lvw = lvwInformations.Items.Add("Port (TAPI-Status)")
        lvw.SubItems.Add(sStatus_Port)

        ' Port-Activity Monitor
        lvw = lvwInformations.Items.Add("Port (TAPI-Aktivitätsanzeige)")
        lvw.SubItems.Add(sActivityMonitor_Port)

        ' Service Version
        lvw = lvwInformations.Items.Add("Version TAPI-Dienst")
        lvw.SubItems.Add(sService_Version)

        ' Telephone service provider
        lvw = lvwInformations.Items.Add("TSP")
        If Not sProvider_Info = "" Then
            lvw.SubItems.Add(sProvider_Info)
        Else
            lvw.SubItems.Add("-")
        End If

        lvwInformations.EndUpdate()

    End Sub

    ''' <summary>
    ''' Updates only the value column of the last row and requires RefreshInformations to have built
    ''' the table first; with no rows the index Count - 1 is -1 and the access throws.
    ''' </summary>
    Private Sub RefreshInformationsProvider()

        Dim lvw As ListViewItem

        lvwInformations.BeginUpdate()

        ' Get LVJ of last row (provider)
        lvw = lvwInformations.Items.Item(lvwInformations.Items.Count - 1)

        ' Update row of last row (provider)
        lvw.SubItems.Item(1).Text = sProvider_Info

        lvwInformations.EndUpdate()

    End Sub

    Private Sub DeleteLog_Click(sender As System.Object, e As System.EventArgs) Handles butDeleteLog.Click
        ' After the log text is emptied, a forced collection with waiting for finalizers releases
        ' the memory held by the old text at once.
        txtLog.Text = ""
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>
    ''' Keeps ActivityInfo as the concatenation of the new activity text and the last event text
    ''' written by UpdateEventLog, so each part can change without losing the other.
    ''' </summary>
    Private Sub SetActivityInfo(sActivityText As String)
        ' Set ActivityInfo
        cActivityMonitorServer.LastActivityText = sActivityText
        cActivityMonitorServer.ActivityInfo = cActivityMonitorServer.LastActivityText & cActivityMonitorServer.LastEventText
    End Sub

    Private Sub chkTAPI_Lines_Paint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs)
        Dim g As Graphics = e.Graphics

        Dim b As Brush = Brushes.White
        ' sender is typed Object, so ClientRectangle is resolved at run time; the rectangle is the
        ' rightmost 18 pixels over the full client height, painted white.
        Dim r As New Rectangle(sender.ClientRectangle.Width - 18, 0, 18, sender.ClientRectangle.Height)
        g.FillRectangle(b, r)

    End Sub

    Private Sub InitListener()

        Dim bFirstTry As Boolean

        ' Exit if service is shutting down
        If bOnShutdown = True Then Exit Sub


        bFirstTry = True
        bInitListener_Failed = False

        Do

            ' Exit, if application is closing
            If bOnClose = True Then Exit Sub

            ' No port given -> stop
            If sStatus_Port = "" Then
                UpdateLog("Kein Port angegeben.", False, True, 0)
                bInitListener_Failed = True
                Exit Do
            End If

            Try

                ' Set OnInitListener = True (Initializing listener (switching from GUI/Client/Server)
                bOnInitListener = True

                ' Any earlier Listen thread is aborted before client and the streams are replaced,
                ' so two Listen loops do not read the same fields.
                If Not thListen Is Nothing Then thListen.Abort()

                ' The connecting message is logged only on the first attempt, so retries do not
                ' repeat it.
                If bFirstTry = True Then
                    ' New ClientProgress
                    UpdateLog(sConnectToService, False, True, 0)
                End If

                client = New TcpClient()
                ' sStatus_Port is a string and is converted to the port number implicitly here; a
                ' failed connect raises a SocketException handled below.
                client.Connect(System.Net.IPAddress.Parse("127.0.0.1"), sStatus_Port)

                If client.Connected Then
                    stream = client.GetStream()
                    streamw = New System.IO.StreamWriter(stream)
                    streamr = New System.IO.StreamReader(stream)

                    ' Register as status client
                    If Register() = False Then

                        ' Register failed -> Close all and try again

                        ' Close all readers/writers/clients 
                        If Not streamw Is Nothing Then
                            Try
                                streamw.Close()
                            Catch
                            End Try
                            streamw = Nothing
                        End If
                        If Not streamr Is Nothing Then
                            Try
                                streamr.Close()
                            Catch
                            End Try
                            streamr = Nothing
                        End If
                        If Not client Is Nothing Then
                            Try
                                client.Close()
                            Catch
                            End Try
                            client = Nothing
                        End If

                    Else


                        ' Register completed
                        ' Start listen thread
                        thListen = New Thread(AddressOf Listen)
                        thListen.Start()


                        Thread.Sleep(1000)

                        ' Connect to service completed
                        UpdateLog(sConnectedToService, False, True, 0)


                        bInitListener_Failed = False

                        ' Set OnInitListener = False
                        bOnInitListener = False

                        Exit Do
                    End If

                    ' Try again
                    Thread.Sleep(1000)

                Else

                    ' Connection error -> no TcpClient connection
                    UpdateLog(sConnectionToServiceError, False, True, 0)
                    bInitListener_Failed = True

                    ' Set OnInitListener = False
                    bOnInitListener = False

                    Exit Do

                End If


            Catch ex As System.Net.Sockets.SocketException

                ' This is the only socket error code that ends the loop; any other SocketException
                ' skips the rest of the block and loops again without a pause.
                If ex.ErrorCode = 11001 Then
                    ' The given servername (IP-Address) is unknown
                    UpdateLog("Verbindung mit selnoTor TAPI-Dienst fehlgeschlagen." & vbNewLine & "Der angegebene TAPI-Server ist unbekannt.", False, True, 0)
                    bInitListener_Failed = True
                    ' Set OnInitListener = False
                    bOnInitListener = False
                    Exit Do
                End If

            End Try

            bFirstTry = False


        Loop

        ' Set OnInitListener = False
        bOnInitListener = False

    End Sub

    ''' <summary>
    ''' Sends REGISTER_STATUS and reads exactly one reply line; only the exact text
    ''' REGISTER_STATUS_OK gives True, while any other reply, an end of stream or an exception gives
    ''' False.
    ''' </summary>
    Private Function Register() As Boolean

        Dim msg As String

        Try
            If Not streamw Is Nothing Then
                streamw.WriteLine("REGISTER_STATUS")
                streamw.Flush()
            End If
            msg = streamr.ReadLine
            If msg = "REGISTER_STATUS_OK" Then
                Return True
            End If

        Catch

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Reads lines of the form NAME|arg1|arg2… and picks the action by the first field; for example
    ''' "PROGRESS_BAR_UPDATE|40" calls ProgressBarUpdate(40). UI updates go through Invoke because
    ''' this runs on its own thread. A missing field or a non-numeric value throws, and the outer
    ''' catch then ends the listener.
    ''' </summary>
    Private Sub Listen()

        Dim msg, arrGetMsg() As String

        Try

            Do While client.Connected

                ' Exit if application is closing
                If bOnClose = True Then Exit Sub

                msg = streamr.ReadLine

                ' Exit if application is closing
                If bOnClose = True Then Exit Sub

                ' ReadLine gives Nothing at the end of the stream, and in Visual Basic Nothing
                ' compares equal to "", so a closed connection takes the Else branch.
                If Not msg = "" Then

                    ' bMessageReceived makes the lost-connection message appear once per run of
                    ' received messages instead of every second.
                    bMessageReceived = True

                    ' Get message
                    arrGetMsg = msg.Split("|"c)

                    ' Message based operations:
                    Select Case arrGetMsg(0)

                        Case "SERVICE_VERSION"
                            sService_Version = arrGetMsg(1)
                            ' The version arrives before the table is rebuilt, so the new value
                            ' appears in the Informations list.
                            Invoke(New Action(AddressOf RefreshInformations))


                        Case "CONNECT_TO_REST"
                            Invoke(New Action(AddressOf RefreshStatus_ConnectToREST))


                        Case "INIT_TAPI"
                            Invoke(New Action(AddressOf RefreshStatus_InitTAPI))


                        Case "PROGRESS_BAR_MAXIMUM"
                            ProgressBarMaximum(CInt(arrGetMsg(1)))


                        Case "PROGRESS_BAR_UPDATE"
                            ProgressBarUpdate(CInt(arrGetMsg(1)))


                        Case "LINE_INFO"
                            LineInfo(CInt(arrGetMsg(1)), arrGetMsg(2), arrGetMsg(3))


                        Case "LINE_REGISTERED"
                            LineRegistered(CInt(arrGetMsg(1)), CInt(arrGetMsg(2)), arrGetMsg(3), arrGetMsg(4), arrGetMsg(5), CInt(arrGetMsg(6)))

                        Case "SERVICE_INIT_COMPLETED"
                            bServiceInitCompleted = True
                            ' The provider text is stored before RefreshInformationsProvider
                            ' writes it into the last table row, and the init result is shown
                            ' after that.
                            sProvider_Info = arrGetMsg(1)
                            Invoke(New Action(AddressOf RefreshInformationsProvider))
                            Invoke(New Action(AddressOf ShowInitResult))

                        Case "CALL_ERROR"
                            ' Colors map to the call state: red for errors, green for connected,
                            ' gray for disconnected and blue for outgoing or incoming calls; the
                            ' two message fields are passed on unchanged.
                            Invoke(New Action(Of Color, String, String)(AddressOf RefreshStatus_Call), Color.Red, arrGetMsg(1), arrGetMsg(2))

                        Case "CALL_CONNECTED"
                            Invoke(New Action(Of Color, String, String)(AddressOf RefreshStatus_Call), Color.Green, arrGetMsg(1), arrGetMsg(2))

                        Case "CALL_DISCONNECTED"
                            Invoke(New Action(Of Color, String, String)(AddressOf RefreshStatus_Call), Color.Gray, arrGetMsg(1), arrGetMsg(2))

                        Case "CALL_OUTGOING", "CALL_INCOMING"
                            Invoke(New Action(Of Color, String, String)(AddressOf RefreshStatus_Call), Color.Blue, arrGetMsg(1), arrGetMsg(2))

                        Case "LINE_MAKE_CALL"
                            Invoke(New Action(Of String, Boolean, Boolean, Integer)(AddressOf Log), arrGetMsg(1), False, False, 0)


                    End Select


                Else

                    If bMessageReceived = True Then
                        bMessageReceived = False
                        UpdateLog(sConnectionToServiceLost, False, True, 0)
                    End If

                    Application.DoEvents()
                    Threading.Thread.Sleep(1000)

                End If

            Loop

        Catch

        End Try

    End Sub


    ''' <summary>
    ''' The number is dialed only when the request's staff location equals iTAPI_UnitNumber and its
    ''' token equals the dialer server's token; any other request is ignored without a log entry.
    ''' </summary>
    Private Sub DialNumber_Dialer(sInternalNumber As String, sDialNumber As String, iStaffLocationID As Integer, sToken_Dialer As String)

        ' Prepare Dial Number (apply replacements and remove non-digits)
        sDialNumber = PrepareDialNumber(sDialNumber)


        ' Log
        If iStaffLocationID = iTAPI_UnitNumber And cDialerServer.sToken_Dialer = sToken_Dialer Then

            ' LogEvent (Information)
            If bUseLog = True Then
                cLog.WriteEventLog(sInternalNumber & " -> " & sDialNumber & " (TAPI-Dialer)", EventLogEntryType.Information, 0)
            End If

            ' Dial
            oTAPI.Dial(sInternalNumber, sDialNumber)

        End If

    End Sub

    ''' <summary>
    ''' Dials without any unit or token check, after the same number preparation as
    ''' DialNumber_Dialer.
    ''' </summary>
    Private Sub DialNumber_Web(sInternalNumber As String, sDialNumber As String)

        ' Prepare Dial Number (apply replacements and remove non-digits)
        sDialNumber = PrepareDialNumber(sDialNumber)


        ' Dial
        oTAPI.Dial(sInternalNumber, sDialNumber)

    End Sub

    Private Sub DialNumber_Connector(sDialNumber As String)
        ' Uses the internal number held by cTAPI as the calling extension.
        DialNumber_Web(cTAPI.sInitInternalCallNumber, sDialNumber)
    End Sub

End Class
