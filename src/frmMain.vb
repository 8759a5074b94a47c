' Holds the state of the main status form of a TAPI status tool: German status texts (some fixed,
' some changeable), settings and REST connection values, flags and per-line arrays, worker threads
' and the TCP client fields used to reach a service. It also implements ShowWindow, GetCursorPos,
' MoveWindow and mouse_event in managed code, acting on WinForms objects through
' Control.FromHandle, Cursor and Application.OpenForms instead of calling the Windows API. All
' fields are class-level, so the UI handlers and the worker threads that read them share one copy
' per form. The constructor builds the designer controls before setting the window title, and
' Dispose releases the component container before the base form.
Imports System.IO
Imports System.Threading
Imports System.Data.SqlClient
Imports System.Net
Imports System.TimeSpan
Imports System.Environment
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Konstanten"

    'Konstante verdeckt Durchwahl im Status bei Letzter Anrufer
    Private Const bMaskInternalNumber As Boolean = False

    'Sprachtexte

    Private Const sCopyright As String = "© 1997-2022 selnoTor software GmbH"

    Private Const sStatusCheckService As String = "Dienst wird überprüft..."
    Private Const sStatusNotInstalledService As String = "Dienst nicht installiert."
    Private Const sStatusStoppedService As String = "Dienst nicht gestartet."
    Private Const sStatusStartService As String = "Dienst wird gestartet..."
    Private Const sStatusUnknownService As String = "Dienst-Status unbekannt."

    ''' <summary>
    ''' Unlike the neighbouring status texts, this one and the two line texts below are fields
    ''' rather than constants, so they can be reassigned at runtime.
    ''' </summary>
    Private sStatusInitTAPI As String = "TAPI wird initialisiert..." 'Label Line 01 - nur Client wird vom Dienst monitorisiert
    Private sStatusSuccessLine As String = "TAPI-Line erfolgreich initialisiert." 'Error 20000 - Kategorie Dialer
    Private Const sStatusSuccessLines As String = "TAPI-Lines erfolgreich initialisiert." 'Error 20000 - Kategorie Dialer
    Private sStatusErrorLine As String = "TAPI-Line nicht initialisiert." 'Error 20001 - Kategorie Dialer
    Private Const sStatusErrorLines As String = "TAPI-Lines nicht initialisiert." 'Error 20001 - Kategorie Dialer
    Private Const sStatusErrorNoLines As String = "Keine TAPI-Lines in Windows gefunden." 'Error 20001 - Kategorie Dialer

    Private Const sStatusTAPI As String = "TAPI-Status" 'Label Line 02

    Private Const sStatusQuit As String = "TAPI-Status wird beendet..." 'Error 20002 - Kategorie Dienst

    Private Const sStatusLoadSettings As String = "Einstellungen werden geladen..." 'Error 20003 - Kategorie Dienst
    Private Const sStatusLoadSettingsFailed As String = "Einstellungen konnten nicht geladen werden." 'Error 20004 - Kategorie Dienst

    Private Const sStatusIncompleteRestData As String = "REST-Zugangsdaten unvollständig." 'Error 20005 - Kategorie Dialer

    Private Const sStatusMoreThanOneIP As String = "Es wurden mehrere IP-Adressen ermittelt. Für die TAPI-Wahl wird folgende IP-Adresse verwendet:" 'Error 20029 - Kategorie Dialer

    Private Const sStatusConnectToREST As String = "REST-Verbindung wird hergestellt..." 'Error 20006 - Kategorie Dialer
    Private Const sStatusConnectToRESTFailed As String = "REST-Verbindung konnte nicht hergestellt werden." 'Error 20007 - Kategorie Dialer

    Private Const sStatusVersionNotCompatible As String = "Die selnoTor-Version ist nicht mit selnoTor-TAPI kompatibel." 'Error 20008 - Kategorie Dienst

    Private Const sStatusRESTDataFailed As String = "Benutzerdaten konnten nicht ermittelt werden." 'Error 20009 - Kategorie Dialer

    Private Const sStatusDialerServerRegisterFailed As String = "TAPI-Server wurde nicht registriert." 'Error 20010 - Kategorie Dialer
    Private Const sStatusInvalidRESTUser As String = "Ungültiger REST-Benutzer." 'Meldung In Einstellungen Register
    Private Const sStatusNoRegisterData As String = "Registrierungsdaten nicht empfangen." 'Meldung In Einstellungen Register
    Private Const sStatusInvalidRegisterData As String = "Ungültige Registrierungsdaten." 'Meldung In Einstellungen Register
    Private Const sStatusRegisterDataFailed As String = "Registrierungsdaten konnten nicht ermittelt werden." 'Meldung In Einstellungen Register

    Private Const sStatusDialerConnected As String = "TAPI-Dialer wurde verbunden mit" 'Error 20015 - Kategorie Dialer

    Private Const sStatusCallNotLogged As String = "Anruf wurde nicht protokolliert." 'Error 20025 - Kategorie Dialer

    Private Const sStatusErrorNotPosted As String = "Fehlerbericht konnte nicht übermittelt werden."

    'Anrufmonitor
    Private sStatusInternalCallNumber As String = "Nebenstelle"
    ''' <summary>
    ''' The texts from here down are fields; the ones without an initializer stay Nothing until
    ''' assigned.
    ''' </summary>
    Private sStatusUnknownInternalCallNumber As String = "<unbekannt>"
    Private sVersionText As String = "Version"
    Private sInformation As String = "Information"
    Private sActive As String
    Private sInActive As String
    Private sIntern As String
    Private sExtern As String
    Private sDetailBericht As String

    'Register
    Private bLoggingClient As Boolean = False
    Private bClient_TAPI_Line_Registered As Boolean = False

    'CUSTOM CONTEXTMENU
    Dim frmCM As Object
    'Form ist beim Start hinter CM verborgen (Layering).
    Private iCallMonitorLocationLeft As Integer
    Private iCallMonitorLocationTop As Integer
    ''' <summary>
    ''' Created together with the form. Being a WinForms timer, its Tick runs on the UI thread, and
    ''' WithEvents lets a handler bind to it with Handles.
    ''' </summary>
    Private WithEvents tmrCheckServiceInitCompleted As New System.Windows.Forms.Timer

    'API Fensterversteckung
    Public Function ShowWindow(ByVal hwnd As IntPtr, ByVal nCmdShow As Int32) As Boolean
        ' Managed body: SW_HIDE hides the window, any other value shows it.
        Dim oForm As Form = TryCast(Control.FromHandle(hwnd), Form)
        ' A handle that does not belong to a Form returns False, which is the same result as a
        ' form that was hidden before the call.
        If oForm Is Nothing Then Return False
        Dim bWasVisible As Boolean = oForm.Visible
        ' Only SW_HIDE (0) hides; SW_SHOWNORMAL (1) or any other value makes the form visible.
        ' Example: a hidden form called with 1 becomes visible, and the function returns False,
        ' its previous state.
        oForm.Visible = (nCmdShow <> SW_HIDE)
        Return bWasVisible
    End Function
    Private Const SW_HIDE As Integer = 0

    '‘' API Mouse Message
    Public Function GetCursorPos(ByRef lpPoint As POINT) As Boolean
        ' Cursor.Position is in screen coordinates, and the result is always True.
        lpPoint = New POINT(Cursor.Position.X, Cursor.Position.Y)
        Return True
    End Function



    '‘' API Move Message
    Public Function MoveWindow(ByVal hWnd As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal bRepaint As Boolean) As Boolean
        Dim oControl As Control = Control.FromHandle(hWnd)
        If oControl Is Nothing Then Return False
        ' Position and size are set together, so X=10, Y=20, width 300, height 200 gives a control
        ' spanning 10 to 310 horizontally and 20 to 220 vertically in its parent's coordinates.
        oControl.Bounds = New Rectangle(X, Y, nWidth, nHeight)
        ' Refresh invalidates and repaints at once; with bRepaint False, the new bounds are drawn
        ' at the next normal paint.
        If bRepaint Then oControl.Refresh()
        Return True
    End Function
    Private Const SW_SHOWNORMAL As Integer = 1
    'Structure
    Private Sub mouse_event(ByVal dwFlags As Integer, ByVal dX As Integer, ByVal dY As Integer, ByVal dwData As Integer, ByVal dwExtraInfo As Integer)
        ' Managed body: a left button press activates the topmost open form under the cursor, as
        ' a click there would.
        If (dwFlags And MouseFlag.LEFTDOWN) = 0 Then Exit Sub
        ' Application.OpenForms is walked from its last entry back, so the most recently opened
        ' form that is visible and contains the cursor wins, and at most one form is activated.
        For iForm As Integer = Application.OpenForms.Count - 1 To 0 Step -1
            If Application.OpenForms(iForm).Visible AndAlso Application.OpenForms(iForm).Bounds.Contains(Cursor.Position) Then
                Application.OpenForms(iForm).Activate()
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Maps the mouse-event flag values so they can be tested with And; LEFTUP is declared, but
    ''' mouse_event acts only on LEFTDOWN.
    ''' </summary>
    Private Enum MouseFlag
        LEFTDOWN = MOUSEEVENTF_LEFTDOWN
        LEFTUP = MOUSEEVENTF_LEFTUP
    End Enum
    Private Const MOUSEEVENTF_LEFTDOWN As Integer = &H2
    Private Const MOUSEEVENTF_LEFTUP As Integer = &H4

    Friend WithEvents cmAnrufmonitor As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmFehlerbericht As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cm As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cmStatus As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmInfo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmBeenden As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents panLog As Panel
    Friend WithEvents tabMain As TabControl
    Friend WithEvents tabpageLogs As TabPage
    Friend WithEvents tabpageEvents As TabPage
    Friend WithEvents lvwEvents As ListView
    Friend WithEvents colType As ColumnHeader
    Friend WithEvents colDateTime As ColumnHeader
    Friend WithEvents colEvent As ColumnHeader
    Friend WithEvents imlEvents As ImageList
    Friend WithEvents butDeleteLog As Button
    Friend WithEvents lblStatusMain As Label
    Friend WithEvents lblStatusType As Label
    Friend WithEvents panTop As Panel
    Friend WithEvents tabpageInformations As System.Windows.Forms.TabPage
    Friend WithEvents lvwInformations As System.Windows.Forms.ListView
    Friend WithEvents colElement As System.Windows.Forms.ColumnHeader
    Friend WithEvents colValue As System.Windows.Forms.ColumnHeader
    Friend WithEvents picLogo As System.Windows.Forms.PictureBox
    Friend WithEvents cmSort As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cmSortedInternalNumber As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmSortedLine As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmEinstellungen As System.Windows.Forms.ToolStripMenuItem
#End Region
#Region "Webserver"

    'Webserver
    Private sURL As String = ""
    Private sBenutzer As String = ""
    Private sPasswort As String = ""

#End Region
#Region "Variablen"

    'Webserver
    Private bDisableCertificateValidation As Boolean
    Private bActivityMonitor_Active As Boolean

    Private sActivityMonitor_Port As String = ""
    Private sStatus_Port As String = ""
    Private sConnector_Port As String = ""
    Private sDialer_Port As String = ""
    Private sIP_Address As String = ""
    Private sService_Version As String = ""
    Private sProvider_Info As String = ""
    Private iConnectionAttemptsMax As Integer
    Private bInitTAPI_Failed As Boolean
    Private bInitListener_Failed As Boolean
    Private bREST_Error_OnConnect As Boolean
    Private sREST_Error As String = ""
    Private sREST_Response As String = ""
    Private bREST_RegisterServerError As Boolean

    'TAPI
    Private oTAPI As cTAPI
    Private thInitTAPI As Thread
    Private thCheckRunningTapiService As Thread

    Public bIsClient As Boolean
    Public bIsTS As Boolean
    Public bSettingsChanged As Boolean
    Private bFirstCheck As Boolean
    Private bReinitTAPI_Client As Boolean

    'Serviceart
    Public bIsService As Boolean
    ' The message box of CloseApplication or cmInfo_Click is open; a line came in since the
    ' connection was last seen lost (Listen).
    Private bOnCloseQuestion, bOnInfoMessage, bMessageReceived As Boolean
    Private bVisible As Boolean
    Private bAppClosed As Boolean
    Private iLogTextLength As Integer
    Public iTAPI_Mode As Integer
    Public bTAPI_ShutdownBeforeInit As Boolean
    Public bTAPI_RegisterLines As Boolean
    Public bTAPI_RegisterAllLines As Boolean
    ''' <summary>
    ''' The only TAPI option with an initializer: it starts True, while the other Boolean TAPI
    ''' options above start False.
    ''' </summary>
    Private bTAPI_CheckInternalNumberOnStartup As Boolean = True

    Public iTAPI_UnitNumber As Integer
    Public sTAPI_Prefix As String
    Public bTAPI_RemovePrefix As Boolean
    Public sTAPI_CountryCode As String
    Public sTAPI_LineFilter As String
    Public sTAPI_LineStartsWith As String
    Public sTAPI_LineEndsWith As String

    Public sCurrentUser As String
    Public sInternalCallNumber_CurrentUser As String = ""
    Public sInternalCallNumberOriginal_CurrentUser As String = ""
    Public iStaffID As Integer

    Public iStartInSeconds As Integer
    Private iStartInSeconds_Status As Integer
    Private iStartInSeconds_Service As Integer

    Public bUseLog As Boolean
    Public bNoStartDelay As Boolean

    Private bServiceRunning As Boolean
    Private bShowWindowOnStart As Boolean
    Private iStatus_Sort As Integer
    Public bStopService As Boolean

    Private bOnStartupStatus As Boolean = True
    Private bOnClose As Boolean

    Private iLineCount As Integer

    'Telefon-Zeichen Papierkorb
    Private sCharCallActive As String = Encoding.GetEncoding(437).GetString(New Byte() {254})
    Private sCharCallConnected As String = "X"
    Private sCharCallOutgoing As String = Encoding.GetEncoding(437).GetString(New Byte() {174})
    Private sCharCallIncoming As String = Encoding.GetEncoding(437).GetString(New Byte() {175})

    Private sNotifyIconText As String

    Private niIconTmp As Icon

    Private sVersion As String
    Private bServiceInitCompleted As Boolean
    ''' <summary>
    ''' VB array bounds are inclusive, so (400) gives 401 slots, index 0 to 400, and index 401
    ''' raises IndexOutOfRangeException. The call and POST flag arrays below use the same bound.
    ''' </summary>
    Private bControlIndexAdded(400) As Boolean
    Private iTop As Integer = -1
    Private iCtlIndex As Integer = 0

    Private bOnInit As Boolean = False

    Private bInitTAPI_Refreshed As Boolean

    Private bCallConnected(400) As Boolean
    Private bCallDisconnected(400) As Boolean
    Private bCallOutgoing(400) As Boolean
    Private bCallIncoming(400) As Boolean

    ''' <summary>
    ''' A CredentialCache can hold credentials per URI prefix and authentication scheme; this one
    ''' stays Nothing until assigned.
    ''' </summary>
    Private LoginCredentials As CredentialCache

    Private bOnPOST_Call(400) As Boolean
    Private bOnPOST_RegisterServer As Boolean
    Private bOnPOST_DialError(400) As Boolean
    Private bOnPOST_DialError_NoLine As Boolean

    Private bDoNotClose As Boolean
    ''' <summary>
    ''' Decimal forms of the Windows message ids WM_QUERYENDSESSION (&amp;H11) and WM_SETTEXT
    ''' (&amp;H0C), ready to compare with Message.Msg.
    ''' </summary>
    Private Const WM_QUERYENDSESSION As Integer = 17
    Private Const WM_SETTEXT As Integer = 12

    Private bOnShutdown As Boolean = False

    'REST
    Private stream As NetworkStream
    ''' <summary>
    ''' Declared at class level, so the TCP client and the reader and writer outlive any single
    ''' method and are shared by every thread of the form that uses them.
    ''' </summary>
    Private streamw As StreamWriter
    Private streamr As StreamReader
    Private client As TcpClient
    ''' <summary>
    ''' The Thread object is built when the form is constructed but not started here. A Thread can
    ''' be started only once, so running the listener again needs a new Thread instance.
    ''' </summary>
    Private thInitListener As New Thread(AddressOf InitListener)
    Private thListen As Thread
    Private Const sConnectToService As String = "Verbindung mit selnoTor TAPI-Dienst wird hergestellt..."
    Private Const sConnectedToService As String = "Verbindung mit selnoTor TAPI-Dienst erfolgreich hergestellt."
    Private Const sConnectionToServiceError As String = "Verbindung mit selnoTor TAPI-Dienst fehlgeschlagen."
    Private Const sConnectionToServiceLost As String = "Verbindung mit selnoTor TAPI-Dienst getrennt."
    Private bOnInitListener As Boolean
#End Region
#Region " Vom Windows Form Designer generierter Code "

    Public Sub New()
        InitializeComponent()
        Text = "selnoTor TAPI-Status"
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The component container is released only on an explicit Dispose (disposing True); when
        ' called from the finalizer, only the base class cleanup runs.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents niMain As System.Windows.Forms.NotifyIcon
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents prgStatus As System.Windows.Forms.ProgressBar
    Friend WithEvents panStatus As System.Windows.Forms.Panel
    Friend WithEvents tipMain As System.Windows.Forms.ToolTip
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
    Friend WithEvents chkLog As System.Windows.Forms.CheckBox
    Friend WithEvents lblCopyright As System.Windows.Forms.Label

    Private components As System.ComponentModel.IContainer
#End Region
#Region "Konstanten"
    Private Const WindowWidth As Integer = 790
    Private Const ClientHeight As Integer = 530
    ''' <summary>
    ''' Unlike the width constants, the height and minimum height are fields, so they get their
    ''' values at runtime.
    ''' </summary>
    Private WindowHeight As Integer
    Private Const WindowMinimumWidth As Integer = 610
    Private WindowMinimumHeight As Integer
    Private Const iLogCount As Integer = 500

#End Region
#Region "Eigenschaften"
    Private LastWindowState As Integer
    Private LastWindowWidth As Integer
    Private LastWindowHeight As Integer
    Private bIsGUI As Boolean
#End Region
#Region "Methoden"
    ''' <summary>
    ''' Declared without an instance, so it stays Nothing until a Thread is assigned, unlike
    ''' thInitListener, which is created with the form.
    ''' </summary>
    Private thInitMain As Thread    
#End Region
End Class
