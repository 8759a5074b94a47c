' Stand-in for Windows telephony (TAPI 3 and its telephony service provider), which these
' machines lack. It holds only what cTAPI calls. The lines are read from a text file, one line
' per row as "address name|dialable address": the path is taken from the environment variable
' TAPI_STUB_LINES, else from "TAPI_Lines.txt" beside the program. A call made with Connect runs
' through its states on a worker thread (in progress, connected after TAPI_STUB_CONNECT_MS,
' disconnected after TAPI_STUB_CALL_MS); a call to another line of the file also rings that line.
' A change of the lines file is reported once, as TAPI's reinit event, 300 ms after its last write.
Imports System.IO
Imports System.Threading

Namespace TAPI3Lib

    Public Enum TAPI_EVENT
        TE_TAPIOBJECT = 1
        TE_CALLSTATE = 8
    End Enum

    Public Enum TAPIOBJECT_EVENT
        TE_REINIT = 3
    End Enum

    Public Enum CALL_STATE
        CS_INPROGRESS = 1
        CS_CONNECTED = 2
        CS_DISCONNECTED = 3
        CS_OFFERING = 4
    End Enum

    Public Enum CALLINFO_STRING
        CIS_CALLERIDNUMBER = 1
        CIS_CALLEDIDNUMBER = 3
    End Enum

    Public Class TAPIClass
        Public Event [Event](ByVal TapiEvent As TAPI_EVENT, ByVal pEvent As Object)

        Private oAddresses As New List(Of ITAddress)
        Private oWatcher As FileSystemWatcher
        Private oReinit As Timer

        Public Shared Function LinesFile() As String
            Dim sFile As String = Environment.GetEnvironmentVariable("TAPI_STUB_LINES")
            If String.IsNullOrEmpty(sFile) Then sFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TAPI_Lines.txt")
            Return sFile
        End Function

        ''' <summary>
        ''' Reads the lines file; without it telephony cannot start.
        ''' </summary>
        Public Sub Initialize()
            Dim sFile As String = LinesFile()
            If Not File.Exists(sFile) Then Throw New IOException("TAPI service provider not found: " & sFile)
            oAddresses.Clear()
            For Each sRow As String In File.ReadAllLines(sFile)
                Dim sParts() As String = sRow.Split("|"c)
                If sParts.Length >= 2 AndAlso sParts(0).Trim <> "" Then
                    oAddresses.Add(New ITAddress(Me, sParts(0).Trim, sParts(1).Trim))
                End If
            Next
            oWatcher = New FileSystemWatcher(Path.GetDirectoryName(Path.GetFullPath(sFile)), Path.GetFileName(sFile))
            oReinit = New Timer(Sub(o) RaiseEvent [Event](TAPI_EVENT.TE_TAPIOBJECT, TAPIOBJECT_EVENT.TE_REINIT))
            AddHandler oWatcher.Changed, Sub() oReinit.Change(300, Timeout.Infinite)
            oWatcher.EnableRaisingEvents = True
        End Sub

        Public Sub Shutdown()
            If oWatcher IsNot Nothing Then oWatcher.Dispose()
            oWatcher = Nothing
            If oReinit IsNot Nothing Then oReinit.Dispose()
            oAddresses.Clear()
            SyncLock oRunning
                oRunning.Remove(Me)
            End SyncLock
        End Sub

        Public ReadOnly Property Addresses As List(Of ITAddress)
            Get
                Return oAddresses
            End Get
        End Property

        ''' <summary>
        ''' From now on this object reports the call states of its addresses.
        ''' </summary>
        Public Sub RegisterCallNotifications()
            SyncLock oRunning
                If Not oRunning.Contains(Me) Then oRunning.Add(Me)
            End SyncLock
        End Sub

        Private Shared oRunning As New List(Of TAPIClass)

        Friend Shared Sub RaiseCallState(ByVal oCall As ITCallInfo, ByVal eState As CALL_STATE)
            Dim oOwner As TAPIClass = oCall.Address.Owner
            SyncLock oRunning
                If Not oRunning.Contains(oOwner) Then Exit Sub
            End SyncLock
            oOwner.OnCallState(New ITCallStateEvent(oCall, eState))
        End Sub

        Private Sub OnCallState(ByVal oEvent As ITCallStateEvent)
            RaiseEvent [Event](TAPI_EVENT.TE_CALLSTATE, oEvent)
        End Sub

        Friend Function FindAddress(ByVal sDialableAddress As String) As ITAddress
            For Each oAddress As ITAddress In oAddresses
                If oAddress.DialableAddress = sDialableAddress Then Return oAddress
            Next
            Return Nothing
        End Function
    End Class

    Public Class ITAddress
        Friend Owner As TAPIClass
        Public ReadOnly AddressName As String
        Public ReadOnly DialableAddress As String

        Friend Sub New(ByVal oOwner As TAPIClass, ByVal sName As String, ByVal sDialable As String)
            Owner = oOwner
            AddressName = sName
            DialableAddress = sDialable
        End Sub

        Public ReadOnly Property ServiceProviderName As String
            Get
                Return "TAPI3Lib stand-in (" & Path.GetFileName(TAPIClass.LinesFile()) & ")"
            End Get
        End Property

        Public Function CreateCall(ByVal sDestAddress As String) As ITCallInfo
            If Owner Is Nothing OrElse Not Owner.Addresses.Contains(Me) Then Throw New InvalidOperationException("Line is not open.")
            Return New ITCallInfo(Me, DialableAddress, sDestAddress)
        End Function
    End Class

    Public Class ITCallInfo
        Public ReadOnly Address As ITAddress
        Private ReadOnly sCaller, sCalled As String

        Friend Sub New(ByVal oAddress As ITAddress, ByVal sCallerNumber As String, ByVal sCalledNumber As String)
            Address = oAddress
            sCaller = sCallerNumber
            sCalled = sCalledNumber
        End Sub

        Public ReadOnly Property CallInfoString(ByVal eInfo As CALLINFO_STRING) As String
            Get
                If eInfo = CALLINFO_STRING.CIS_CALLERIDNUMBER Then Return sCaller
                Return sCalled
            End Get
        End Property

        ''' <summary>
        ''' Places the call: in progress at once, then connected and disconnected on a worker
        ''' thread. A called number that is another line of the lines file is offered there too.
        ''' </summary>
        Public Sub Connect(ByVal bSync As Boolean)
            If sCalled = "" Then Throw New ArgumentException("No number to dial.")
            Dim oTarget As ITAddress = Address.Owner.FindAddress(sCalled)
            Dim oIncoming As ITCallInfo = Nothing
            If oTarget IsNot Nothing AndAlso oTarget IsNot Address Then oIncoming = New ITCallInfo(oTarget, sCaller, sCalled)
            Dim th As New Thread(Sub()
                                     TAPIClass.RaiseCallState(Me, CALL_STATE.CS_INPROGRESS)
                                     If oIncoming IsNot Nothing Then TAPIClass.RaiseCallState(oIncoming, CALL_STATE.CS_OFFERING)
                                     Thread.Sleep(Delay("TAPI_STUB_CONNECT_MS", 1000))
                                     TAPIClass.RaiseCallState(Me, CALL_STATE.CS_CONNECTED)
                                     If oIncoming IsNot Nothing Then TAPIClass.RaiseCallState(oIncoming, CALL_STATE.CS_CONNECTED)
                                     Thread.Sleep(Delay("TAPI_STUB_CALL_MS", 2000))
                                     TAPIClass.RaiseCallState(Me, CALL_STATE.CS_DISCONNECTED)
                                     If oIncoming IsNot Nothing Then TAPIClass.RaiseCallState(oIncoming, CALL_STATE.CS_DISCONNECTED)
                                 End Sub)
            th.IsBackground = True
            th.Start()
            If bSync Then th.Join()
        End Sub

        Private Shared Function Delay(ByVal sVariable As String, ByVal iDefault As Integer) As Integer
            Dim iValue As Integer
            If Integer.TryParse(Environment.GetEnvironmentVariable(sVariable), iValue) Then Return iValue
            Return iDefault
        End Function
    End Class

    Public Class ITCallStateEvent
        Public ReadOnly [Call] As ITCallInfo
        Public ReadOnly State As CALL_STATE

        Friend Sub New(ByVal oCall As ITCallInfo, ByVal eState As CALL_STATE)
            [Call] = oCall
            State = eState
        End Sub
    End Class

End Namespace
