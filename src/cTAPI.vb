' Wraps TAPI3Lib in two phases chosen by InitTAPI: first the filtered addresses are read into
' TAPI_Lines and oAddress, then a second call on the same instance gives each followed line a
' cTAPI_Line in oLine and switches call notifications on. Call-state events are matched to their
' row by address and raised as CallIncoming, CallOutgoing, CallConnected or CallDisconnected. As a
' service the instance reports progress and lines to cStatusServer and keeps itself in
' oServiceTAPI for later resends; as a client it hands its result to the window thread.
' TAPI_Lines, oAddress and oLine share one row index.
Imports TAPI3Lib

''' <summary>
''' Telephony through TAPI3Lib: finds the lines, registers those of the staff members, follows
''' their calls and dials. Both TAPI modes (0 WinAPI, 1 COM) run through TAPI3Lib.
''' </summary>
Public Class cTAPI

    ''' <summary>
    ''' Set during shutdown: it breaks off the address scan and makes oTAPI_Event ignore all events.
    ''' </summary>
    Public Shared bOnClose As Boolean
    Public Shared bStopService As Boolean
    Public Shared bIsClient As Boolean
    Public Shared bFirstCheck As Boolean
    Public Shared bInitInternalCallNumber As Boolean
    Public Shared bTAPI_ShutdownBeforeInit As Boolean
    ''' <summary>
    ''' Compared against upper-cased line names, so only upper-case filter text can match letters.
    ''' </summary>
    Public Shared sTAPI_LineFilter As String = ""
    Public Shared sTAPI_LineStartsWith As String = ""
    Public Shared sTAPI_LineEndsWith As String = ""
    Public Shared sInitInternalCallNumber As String = ""
    Public Shared iLineCountRegistered As Integer
    ''' <summary>
    ''' Length of the longest dialable address found by the last scan, sent with every registered
    ''' line to cStatusServer.
    ''' </summary>
    Public Shared iMaxLengthInternalCallNumber As Integer
    Public Shared bDuplicateDialableAddress As Boolean
    ''' <summary>
    ''' Per staff member: 0 name, 1 digits of the direct dial, 2 the direct dial as given.
    ''' </summary>
    Public Shared Staff(999, 2) As String

    Public iTAPI_Mode As Integer
    Public bTAPI_RegisterLines As Boolean
    Public bTAPI_RegisterAllLines As Boolean
    Public sInternalCallNumber_CurrentUser As String = ""
    ''' <summary>
    ''' Per line: 0 line name, 1 dialable address ("ERROR_" marks a duplicate), 2 "REGISTERED".
    ''' </summary>
    Public TAPI_Lines(400, 2) As String

    Public Event UpdateLog(ByVal sLog As String, ByVal bIsError As Boolean, ByVal bDoUpdate As Boolean, ByVal iEventID As Integer)
    Public Event DialError(ByVal iLineIndex As Integer, ByVal sInternalCallNumber As String, ByVal sError As String)
    Public Event CallConnected(ByVal Call_Info As cTAPI_Line)
    Public Event CallDisconnected(ByVal Call_Info As cTAPI_Line)
    Public Event CallOutgoing(ByVal Call_Info As cTAPI_Line)
    Public Event CallIncoming(ByVal Call_Info As cTAPI_Line)
    Public Event Client_TAPI_Line_Registered(ByVal bRegistered As Boolean)
    Public Event RestartClient()

    Private WithEvents oTAPI As TAPIClass
    ''' <summary>
    ''' oAddress is filled for every listed line, oLine only for registered ones, so a Nothing in
    ''' oLine means that line's calls are not followed.
    ''' </summary>
    Private oAddress(400) As ITAddress
    Private oLine(400) As cTAPI_Line
    ''' <summary>
    ''' The service's instance: it sends its lines again to a status window that connects after
    ''' the init (cStatusServer raises LineInfoCompleted and ServiceInitCompleted then).
    ''' </summary>
    Private Shared oServiceTAPI As cTAPI
    ''' <summary>
    ''' The window's thread, on which StartUp first touches cTAPI. The client's handlers of
    ''' Client_TAPI_Line_Registered wait for the init thread and open the settings dialog, so
    ''' they run there, after InitTAPI has returned.
    ''' </summary>
    Private Shared oWindowContext As System.Threading.SynchronizationContext = System.Threading.SynchronizationContext.Current

    ''' <summary>
    ''' Runs on first use of cTAPI, so a status window that connects later gets the lines resent by
    ''' the two handlers below.
    ''' </summary>
    Shared Sub New()
        AddHandler cStatusServer.LineInfoCompleted, AddressOf SendLineInfos
        AddHandler cStatusServer.ServiceInitCompleted, AddressOf SendLinesRegistered
    End Sub

    Private Shared Sub SendLineInfos()
        If oServiceTAPI Is Nothing Then Exit Sub
        ' Row numbers go out as line indexes; empty rows are skipped.
        For i As Integer = 0 To oServiceTAPI.TAPI_Lines.GetLength(0) - 1
            If cDefaultFunctions.ConvertToString(oServiceTAPI.TAPI_Lines(i, 0)) <> "" Then cStatusServer.SendLineInfo(i, oServiceTAPI.TAPI_Lines(i, 0), oServiceTAPI.TAPI_Lines(i, 1))
        Next
    End Sub

    Private Shared Sub SendLinesRegistered()
        If oServiceTAPI Is Nothing Then Exit Sub
        ' Counts registered lines in row order, the same order in which RegisterLines numbers
        ' them, so a resend repeats the original numbering.
        Dim iCount As Integer = 0
        For Each oRegistered As cTAPI_Line In oServiceTAPI.oLine
            If oRegistered Is Nothing Then Continue For
            iCount += 1
            cStatusServer.SendLineRegistered(iCount, iMaxLengthInternalCallNumber, oRegistered.TL_Name, oRegistered.TL_InternalCallNumber, oRegistered.StaffName, oRegistered.TL_RegisteredEvent)
        Next
    End Sub

    Private Shared Sub OnWindowThread(ByVal oAction As Action)
        ' Without a captured context the action runs at once on the calling thread; Post only
        ' queues it and returns without waiting.
        If oWindowContext Is Nothing Then oAction() Else oWindowContext.Post(Sub(o) oAction(), Nothing)
    End Sub

    ''' <summary>
    ''' Replaces the client by a restarted one: the connector port is released for it, it is
    ''' started, and this client ends as a quit ends it, without asking (CloseApplication asks
    ''' nothing while the window title is the check character).
    ''' </summary>
    Private Sub RestartAndEndClient()
        cConnectorServer.StopServer()
        RaiseEvent RestartClient()
        ' ToList takes a copy because closing a form changes Application.OpenForms during the
        ' loop.
        For Each frm As frmMain In Application.OpenForms.OfType(Of frmMain)().ToList()
            frm.Text = cDefaultFunctions.sWindowsTextCharToCheck
            frm.CloseApplication()
        Next
    End Sub

    Public Shared Function GetCurrentDateTime() As String
        ' Day.month.year with 24-hour time, the same pattern as the log file stamps.
        Return Now.ToString("dd.MM.yyyy HH:mm:ss")
    End Function

    ''' <summary>
    ''' A number is internal when it is a staff member's extension.
    ''' </summary>
    Public Shared Function IsInternalNumber(ByVal sNumber As String) As Boolean
        ' Needed because VB compares an unset Staff entry equal to "", so an empty number would
        ' match every unused row.
        If cDefaultFunctions.ConvertToString(sNumber) = "" Then Return False
        For i As Integer = 0 To Staff.GetLength(0) - 1
            If Staff(i, 1) = sNumber Then Return True
        Next
        Return False
    End Function

    Private Shared Function PassesLineFilter(ByVal sName As String) As Boolean
        sName = sName.ToUpper
        ' Filter "ISDN" alone passes "isdn 21" through Contains; once a start or end text is set,
        ' the filter only switches filtering on, and with start "ISDN" and end "2" the name "ISDN
        ' 21" fails.
        If sTAPI_LineFilter = "" Then Return True
        If sTAPI_LineStartsWith = "" And sTAPI_LineEndsWith = "" Then Return sName.Contains(sTAPI_LineFilter)
        Return sName.StartsWith(sTAPI_LineStartsWith) And sName.EndsWith(sTAPI_LineEndsWith)
    End Function

    ''' <summary>
    ''' With bGetTAPI_Lines the lines are read into TAPI_Lines; without it they are registered and
    ''' their calls followed. False with sError when TAPI cannot start or has no line.
    ''' bReserved1 and bReserved2 are passed False by the only caller and change nothing.
    ''' </summary>
    Public Function InitTAPI(ByRef sError As String, ByVal bGetTAPI_Lines As Boolean, ByVal bReserved1 As Boolean, ByVal bReserved2 As Boolean) As Boolean
        ' Callers must call with bGetTAPI_Lines True before calling with False, because
        ' RegisterLines reads the rows and the oTAPI object that GetLines leaves behind.
        If bGetTAPI_Lines Then Return GetLines(sError)
        RegisterLines()
        Return True
    End Function

    Private Function GetLines(ByRef sError As String) As Boolean
        If Not bIsClient Then cStatusServer.SendInitTAPI()
        Try
            If bTAPI_ShutdownBeforeInit And oTAPI IsNot Nothing Then ShutDownTAPI(False)
            oTAPI = New TAPIClass
            oTAPI.Initialize()
        Catch ex As Exception
            sError = "TAPI konnte nicht initialisiert werden. " & ex.Message
            Return False
        End Try

        ' Reset on each scan so values from an earlier scan do not survive.
        bDuplicateDialableAddress = False
        iMaxLengthInternalCallNumber = 0
        Dim iIndex As Integer = 0
        If Not bIsClient Then cStatusServer.SendProgressMaximum(oTAPI.Addresses.Count)
        For Each oAddr As ITAddress In oTAPI.Addresses
            If bOnClose Then Return False
            ' iIndex counts only lines that pass the filter, so rows are packed from 0; once all
            ' 401 rows are full, further addresses are skipped.
            If PassesLineFilter(oAddr.AddressName) And iIndex <= TAPI_Lines.GetUpperBound(0) Then
                Dim sDialable As String = oAddr.DialableAddress
                ' Example: two lines both dialable as 21 give rows "21" and "ERROR_21"; the marked
                ' row is never registered and Dial never finds it.
                For i As Integer = 0 To iIndex - 1
                    If TAPI_Lines(i, 1) = sDialable Then
                        bDuplicateDialableAddress = True
                        sDialable = "ERROR_" & sDialable
                        Exit For
                    End If
                Next
                TAPI_Lines(iIndex, 0) = oAddr.AddressName
                TAPI_Lines(iIndex, 1) = sDialable
                TAPI_Lines(iIndex, 2) = ""
                oAddress(iIndex) = oAddr
                ' The unprefixed address is measured, so an ERROR_ mark does not raise the
                ' maximum.
                If oAddr.DialableAddress.Length > iMaxLengthInternalCallNumber Then iMaxLengthInternalCallNumber = oAddr.DialableAddress.Length
                If Not bIsClient Then
                    cStatusServer.SendLineInfo(iIndex, oAddr.AddressName, sDialable)
                    cStatusServer.SendProgressBarUpdate(iIndex + 1)
                End If
                iIndex += 1
            End If
        Next
        ' Also reached when lines exist but none passes the filter.
        If iIndex = 0 Then
            sError = "Keine TAPI-Lines in Windows gefunden."
            Return False
        End If
        Return True
    End Function

    Private Sub RegisterLines()
        iLineCountRegistered = 0
        Dim bClientRegistered As Boolean = False
        For i As Integer = 0 To TAPI_Lines.GetLength(0) - 1
            Dim sDialable As String = cDefaultFunctions.ConvertToString(TAPI_Lines(i, 1))
            If cDefaultFunctions.ConvertToString(TAPI_Lines(i, 0)) = "" Or sDialable = "" Or sDialable.StartsWith("ERROR_") Then Continue For
            Dim sStaffNames As String = ""
            Dim sOriginal As String = ""
            ' Staff members sharing an extension are joined with "~", so two at 21 give "A~B";
            ' sOriginal keeps the form given by the last match.
            For k As Integer = 0 To Staff.GetLength(0) - 1
                If Staff(k, 1) = sDialable Then
                    If sStaffNames <> "" Then sStaffNames &= "~"
                    sStaffNames &= Staff(k, 0)
                    sOriginal = Staff(k, 2)
                End If
            Next
            Dim bRegister As Boolean
            ' A client follows only its own extension; the service follows every line with staff,
            ' or all lines when bTAPI_RegisterAllLines is set.
            If bIsClient Then
                bRegister = (sDialable = sInitInternalCallNumber)
                If bRegister Then bClientRegistered = True
            Else
                bRegister = (sStaffNames <> "" Or bTAPI_RegisterAllLines)
            End If
            If Not bRegister Then Continue For
            TAPI_Lines(i, 2) = "REGISTERED"
            iLineCountRegistered += 1
            oLine(i) = New cTAPI_Line
            oLine(i).TL_Index = i
            oLine(i).TL_Name = TAPI_Lines(i, 0)
            oLine(i).TL_InternalCallNumber = sDialable
            oLine(i).TL_RegisteredEvent = 1
            oLine(i).StaffName = sStaffNames
            oLine(i).sStaffInternalNumberOriginal = sOriginal
            If Not bIsClient Then cStatusServer.SendLineRegistered(iLineCountRegistered, iMaxLengthInternalCallNumber, TAPI_Lines(i, 0), sDialable, sStaffNames, 1)
        Next
        ' Notifications start only after oLine is filled, because oTAPI_Event drops events for
        ' rows without a cTAPI_Line.
        oTAPI.RegisterCallNotifications()
        If bIsClient Then
            OnWindowThread(Sub() RaiseEvent Client_TAPI_Line_Registered(bClientRegistered))
        Else
            If oTAPI.Addresses.Count > 0 Then cStatusServer.sProviderInfo = oTAPI.Addresses(0).ServiceProviderName
            ' Stored before the completed flag is set, so a status window connecting from now on
            ' can be sent the lines.
            oServiceTAPI = Me
            cStatusServer.bServiceInitCompleted = True
        End If
    End Sub

    Public Sub ShutDownTAPI(ByVal bReserved As Boolean)
        If oTAPI IsNot Nothing Then oTAPI.Shutdown()
        oTAPI = Nothing
    End Sub

    ''' <summary>
    ''' Dials sDialNumber from the line whose extension is sInternalNumber; DialError tells when
    ''' there is none (index -1) or the call fails.
    ''' </summary>
    Public Sub Dial(ByVal sInternalNumber As String, ByVal sDialNumber As String)
        ' Only the first row with that extension is used; the method returns after it whether the
        ' call worked or not.
        For i As Integer = 0 To TAPI_Lines.GetLength(0) - 1
            If oAddress(i) IsNot Nothing AndAlso TAPI_Lines(i, 1) = sInternalNumber Then
                Try
                    ' Connect(False) starts the call without waiting for it to connect; its states
                    ' then arrive through oTAPI_Event.
                    oAddress(i).CreateCall(sDialNumber).Connect(False)
                    ' Example for row 2: "2|LINE_MAKE_CALL|[stamp]  21 -> 555".
                    If Not bIsClient Then cStatusServer.SendCallInfo(i & "|LINE_MAKE_CALL|" & "[" & GetCurrentDateTime() & "]  " & sInternalNumber & " -> " & sDialNumber)
                Catch ex As Exception
                    RaiseEvent DialError(i, sInternalNumber, ex.Message)
                End Try
                Exit Sub
            End If
        Next
        RaiseEvent DialError(-1, sInternalNumber, "Keine TAPI-Line mit der Nebenstelle " & sInternalNumber & " vorhanden.")
    End Sub

    Private Sub oTAPI_Event(ByVal TapiEvent As TAPI_EVENT, ByVal pEvent As Object) Handles oTAPI.Event
        If bOnClose Then Exit Sub
        If TapiEvent = TAPI_EVENT.TE_TAPIOBJECT Then
            ' In the client this event starts a fresh client and ends this one on the window
            ' thread; the service ignores it.
            If bIsClient Then OnWindowThread(AddressOf RestartAndEndClient)
            Exit Sub
        End If
        ' Every other event is handled as a call-state event.
        Dim oEvent As ITCallStateEvent = pEvent
        ' IndexOf matches by reference against the stored addresses; a call on an unlisted address
        ' gives -1 and is ignored.
        Dim i As Integer = Array.IndexOf(oAddress, oEvent.Call.Address)
        If i < 0 OrElse oLine(i) Is Nothing Then Exit Sub
        Dim oCall As cTAPI_Line = oLine(i)
        Select Case oEvent.State
            Case CALL_STATE.CS_INPROGRESS, CALL_STATE.CS_OFFERING
                ' In progress means dialled from this line and offering means ringing in; the
                ' number comes from the called or the caller id to match.
                oCall.CALL_Outgoing = (oEvent.State = CALL_STATE.CS_INPROGRESS)
                If oCall.CALL_Outgoing Then
                    oCall.CALL_Number = oEvent.Call.CallInfoString(CALLINFO_STRING.CIS_CALLEDIDNUMBER)
                Else
                    oCall.CALL_Number = oEvent.Call.CallInfoString(CALLINFO_STRING.CIS_CALLERIDNUMBER)
                End If
                oCall.CALL_Begin = GetCurrentDateTime()
                ' The same cTAPI_Line is reused for every call on a line, so the previous call's
                ' end, connection and info are cleared here.
                oCall.CALL_End = ""
                oCall.CALL_Connected = False
                oCall.CALL_Active = True
                oCall.CALL_Info_Last = ""
                oCall.TL_OnDisconnect = False
                If oCall.CALL_Outgoing Then
                    RaiseEvent CallOutgoing(oCall)
                Else
                    RaiseEvent CallIncoming(oCall)
                End If
            Case CALL_STATE.CS_CONNECTED
                oCall.CALL_Connected = True
                RaiseEvent CallConnected(oCall)
            Case CALL_STATE.CS_DISCONNECTED
                oCall.CALL_Active = False
                oCall.CALL_End = GetCurrentDateTime()
                oCall.TL_OnDisconnect = True
                RaiseEvent CallDisconnected(oCall)
        End Select
    End Sub

End Class
