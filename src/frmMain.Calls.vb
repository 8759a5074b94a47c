Imports System.Threading

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Controls"

#End Region

#Region "Windows API - Window Sichtbarkeit"


#End Region

#Region "Public Variables"


#End Region

#Region "Local Variables - Border"

#End Region

#Region "Local Variables - Structures"

#End Region

#Region "Local Variables - Classes"

#End Region

#Region "Local Variables - Enumerations"

#End Region

#Region "Local Variables - Lists"

#End Region

#Region "Local Variables - Dictionaries"

#End Region

#Region "Local Variables - Forms"

#End Region

#Region "Local Variables - String"

    'Display values

    'Thread values
#End Region

#Region "Functions - Startup/Shutdown"

#End Region

#Region "Functions - GUI"

#Region "Functions - GUI/Status"

    ''' <summary>
    ''' Controls are matched by Tag "TYPE|number|line", ignoring case. A matched control is renamed
    ''' to "TYPE_number", and the name check skips controls already renamed, so each tag is set up
    ''' only once. This rename is the key RefreshStatus_Call uses later.
    ''' </summary>
    Private Sub RefreshStatus_LineRegistered(ByVal iLineCountRegistered As Integer, ByVal iMaxLengthInternalCallNumber As Integer, ByVal sTAPI_Line As String, ByVal sInternalCallNumber As String, ByVal sStaffName As String, ByVal iTL_RegisteredEvent As Integer)

        If bIsGUI Then

            'Saving the Line_Count_Registered value
            cTAPI.iLineCountRegistered = iLineCountRegistered
            ' Shared values; GetInternalCallNumber pads numbers to iMaxLengthInternalCallNumber +
            ' 1.
            cTAPI.iMaxLengthInternalCallNumber = iMaxLengthInternalCallNumber

            'Set Tooltip for internal number


            For i As Integer = panStatus.Controls.Count - 1 To 0 Step -1

                Dim c As Object = panStatus.Controls(i)

                If TypeOf (c) Is Label Then
                    ' Every Label in panStatus needs a Tag, because Tag.ToLower is called on each
                    ' one.
                    If c.Tag.ToLower = ("INTERNAL_NUMBER|" + sInternalCallNumber + "|" + sTAPI_Line).ToLower Then
                        If c.Name.IndexOf("INTERNAL_NUMBER_") = -1 Then
                            'Check event ID for displaying error message
                            If iTL_RegisteredEvent = 0 Then
                                'Display error message (Microsoft)
                                tipMain.SetToolTip(c, sStatusErrorLine)
                            Else
                                'Check whether the staff is logged into the TAPI line ("~")
                                If sStaffName.IndexOf("~") > -1 Then
                                    'Multiple staff members logged into the same line
                                    c.BackColor = Color.Yellow
                                Else
                                    'Single staff logged into the line
                                    c.BackColor = Color.LightGreen
                                End If
                                'Display all staff members logged into the line
                                tipMain.SetToolTip(c, sStaffName.Replace("~", vbNewLine))
                            End If
                            'Set control name
                            c.Name = "INTERNAL_NUMBER_" + sInternalCallNumber
                            Exit For
                        End If
                    End If
                End If
            Next

            'Setting the TAPI_Line_Name checkbox (Checked)
            Dim o As Object
            For i As Integer = panStatus.Controls.Count - 1 To 0 Step -1
                o = panStatus.Controls(i)
                If TypeOf (o) Is CheckBox Then
                    If o.Tag.ToLower = ("TAPI_LINE_NAME|" + sInternalCallNumber + "|" + sTAPI_Line).ToLower Then
                        If o.Name.IndexOf("TAPI_LINE_NAME_") = -1 Then
                            'CheckBox check
                            o.Checked = True
                            'Set control name
                            o.Name = "TAPI_LINE_NAME_" + sInternalCallNumber
                            Exit For
                        End If
                    End If
                End If
            Next

            'Setting the CALL_INFO label name
            Dim l As Object
            For i As Integer = panStatus.Controls.Count - 1 To 0 Step -1
                l = panStatus.Controls(i)
                If TypeOf (l) Is Label Then
                    If l.Tag.ToLower = ("CALL_INFO|" + sInternalCallNumber + "|" + sTAPI_Line).ToLower Then
                        If l.Name.IndexOf("CALL_INFO_") = -1 Then
                            'Set control name
                            l.Name = "CALL_INFO_" + sInternalCallNumber
                            Exit For
                        End If
                    End If
                End If
            Next

        End If

    End Sub

#End Region

#Region "Functions - GUI/Helper"

    ''' <summary>
    ''' TAPI_Lines columns: 0 is the line name, 1 the status text shown in the log, 2 the
    ''' "REGISTERED" marker. Event ID 3002 (warning) is written when fewer lines registered than
    ''' iLineCount, otherwise 300 (information).
    ''' </summary>
    Private Sub WriteEventLog_LineRegistered()
        Dim sTapiLine_Name, sTapiLine_Status, sLogEvent As String

        'Init log event
        sLogEvent = ""

        'Set initial start text
        sLogEvent = cTAPI.iLineCountRegistered & " von " & iLineCount & " TAPI-Lines erfolgreich initialisiert." & vbNewLine

        If cTAPI.iLineCountRegistered > 0 Then

            'Successfully registered
            sLogEvent = sLogEvent & vbNewLine & "-- erfolgreich --"

            For j As Integer = 0 To oTAPI.TAPI_Lines.GetLength(0) - 1

                sTapiLine_Status = cDefaultFunctions.ConvertToString(oTAPI.TAPI_Lines(j, 2))

                If sTapiLine_Status = "REGISTERED" Then

                    sTapiLine_Name = cDefaultFunctions.ConvertToString(oTAPI.TAPI_Lines(j, 0))
                    sTapiLine_Status = cDefaultFunctions.ConvertToString(oTAPI.TAPI_Lines(j, 1))

                    'Add to event log
                    sLogEvent = sLogEvent & vbNewLine & "[" & sTapiLine_Status & "]  " & sTapiLine_Name

                End If

            Next

        End If

        If cTAPI.iLineCountRegistered < iLineCount Then

            'Add unregistered TAPI lines
            sLogEvent = sLogEvent & vbNewLine & vbNewLine & "-- fehlgeschlagen --"

            For j As Integer = 0 To oTAPI.TAPI_Lines.GetLength(0) - 1
                sTapiLine_Name = cDefaultFunctions.ConvertToString(oTAPI.TAPI_Lines(j, 0))

                ' Rows with no line name hold no line and are left out.
                If Not sTapiLine_Name = "" Then

                    sTapiLine_Status = cDefaultFunctions.ConvertToString(oTAPI.TAPI_Lines(j, 2))

                    If Not sTapiLine_Status = "REGISTERED" Then

                        sTapiLine_Status = cDefaultFunctions.ConvertToString(oTAPI.TAPI_Lines(j, 1))

                        If sTapiLine_Name.StartsWith("ERROR_") Then
                            ' "ERROR_" is 6 characters, so Substring(6) removes exactly that
                            ' prefix.
                            sTapiLine_Name = sTapiLine_Name.Substring(6)
                        End If

                        If sTapiLine_Status.StartsWith("ERROR_") Then
                            sTapiLine_Status = sTapiLine_Status.Substring(6)
                        End If

                        'Add to event log
                        sLogEvent = sLogEvent & vbNewLine & "[" & sTapiLine_Status & "]  " & sTapiLine_Name

                    End If

                End If

            Next

            'Write event log
            cLog.WriteEventLog(sLogEvent, EventLogEntryType.Warning, 3002)

        Else

            'Write event log
            cLog.WriteEventLog(sLogEvent, EventLogEntryType.Information, 300)

        End If

    End Sub

    ''' <summary>
    ''' Client mode never logs. An entry is written when the log box is checked, on errors, or for
    ''' timestamped updates; with a GUI it goes to the text box, without one to the event log.
    ''' </summary>
    Private Sub Log(ByVal sLog As String, ByVal bIsError As Boolean, ByVal bDoUpdate As Boolean, ByVal iEventID As Integer)

        If bIsClient Then Return

        If chkLog.Checked Or bIsError Or bDoUpdate = True Then

            If bIsGUI Then

                'Insert date and time
                If bDoUpdate = True Then
                    sLog = "[" & Now.ToString("dd.MM.yyyy HH:mm:ss") & "]  " & sLog
                End If

                'Clear the log to prevent a possible out of memory exception
                ' Splitting on CR counts lines: once the box already holds more than 500 lines it
                ' is emptied before the new entry is added.
                If txtLog.Text.Split(CType(vbCr, Char)).Length > iLogCount Then

                    'Clear the log
                    txtLog.Text = ""

                    'Manually run garbage collector
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                End If

                'Log event
                If txtLog.Text = "" Then
                    txtLog.Text &= sLog
                Else
                    txtLog.Text &= vbNewLine & sLog
                End If

                'Always show most recent event log entry
                txtLog.SelectionStart = txtLog.Text.Length
                txtLog.ScrollToCaret()

            Else
                'Write event log
                If bIsError Then

                    cLog.WriteEventLog(sLog, EventLogEntryType.Error, iEventID)

                Else

                    'Log information
                    cLog.WriteEventLog(sLog, EventLogEntryType.Information, iEventID)

                End If

            End If

        End If

    End Sub

#End Region

#End Region

#Region "Functions - TAPI"

    Public Sub CallConnected(ByVal Call_Info As cTAPI_Line)

        RefreshStatus_CallConnected(Call_Info)
        SetActivityInfo(Now & "|" & Call_Info.TL_InternalCallNumber)

    End Sub

    Public Sub CallDisconnected(ByVal Call_Info As cTAPI_Line)

        RefreshStatus_CallDisconnected(Call_Info)
        SetActivityInfo(Now & "|" & Call_Info.TL_InternalCallNumber)

    End Sub

    Public Sub CallOutgoing(ByVal Call_Info As cTAPI_Line)

        RefreshStatus_CallOutgoing(Call_Info)
        SetActivityInfo(Now & "|" & Call_Info.TL_InternalCallNumber)

    End Sub

    Public Sub CallIncoming(ByVal Call_Info As cTAPI_Line)

        RefreshStatus_CallIncoming(Call_Info)
        SetActivityInfo(Now & "|" & Call_Info.TL_InternalCallNumber)

    End Sub

#Region "Functions - Call Events"

    ''' <summary>
    ''' Events of the same kind are handled one at a time for each line index; connected,
    ''' disconnected, outgoing and incoming each have their own flag array, so different kinds can
    ''' still overlap on one line.
    ''' </summary>
    Private Sub RefreshStatus_CallConnected(ByVal Call_Info_Current As cTAPI_Line)

        If bIsClient Then
            ' A client only handles the internal number it was started with.
            If Not Call_Info_Current.TL_InternalCallNumber = cTAPI.sInitInternalCallNumber Then Exit Sub
        End If

        Dim i As Integer = Call_Info_Current.TL_Index
        Dim Call_Info_Current_Copy As New cTAPI_Line

        'Lock thread: the flag is taken in the same step as it is found clear.
        While Not TakeFlag(bCallConnected, i)

            ' Lets queued window messages, including other call events, run while this event waits
            ' for line i to be released.
            Application.DoEvents()

            'Progress disconnect
            If Call_Info_Current.TL_OnDisconnect Then Exit Sub

            'Remove lock
            If TakeFlag(bCallConnected, i) Then Exit While

            'Reduce CPU usage
            Thread.Sleep(20)

        End While

        ' Every path from here clears the flag, so no other connected event for line i waits
        ' forever; an early Exit Sub added after this point would block that line for good.
        'Progress disconnect
        If Call_Info_Current.TL_OnDisconnect Then bCallConnected(i) = False : Exit Sub

        Call_Info_Current_Copy = Call_Info_Current.Clone
        Dim sCall_Info As String = CallInfo(Call_Info_Current_Copy)

        ' Only changed display text is sent, so repeated identical events produce no socket or
        ' REST traffic. CALL_Info_Last is saved on the original object, not the copy, so the next
        ' event compares against it.
        If Not sCall_Info = Call_Info_Current_Copy.CALL_Info_Last Then

            'Save the current display information
            Call_Info_Current.CALL_Info_Last = sCall_Info

            'Check whether the current information is the end display information
            If Not Call_Info_Current_Copy.CALL_Begin = "" Then

                ' Refresh_CallMonitor changes the form, so it is run through Invoke on the UI
                ' thread.
                If bIsClient Then

                    'Set status button
                    Invoke(New Action(Of String)(AddressOf Refresh_CallMonitor), New Object() {sCall_Info})

                Else

                    Dim sCall_Info_Display As String = sCall_Info & CallInfo_Begin_End(Call_Info_Current_Copy)

                    'Send socket update
                    Dim sIntCallNo As String = GetInternalCallNumber(Call_Info_Current_Copy)
                    ' The socket send runs on its own thread so it cannot hold this line's lock.
                    ' The message is "index|CALL_CONNECTED|padded number|text".
                    Dim tSendThread As New System.Threading.Thread(AddressOf cStatusServer.SendCallInfo)
                    tSendThread.Start(i & "|CALL_CONNECTED|" & sIntCallNo & "|" & sCall_Info_Display)

                End If

                'Send REST Call Info POST message
                REST_POST_Call(Call_Info_Current_Copy, False)

            End If

        End If

        Call_Info_Current_Copy = Nothing
        bCallConnected(i) = False

    End Sub

    ''' <summary>
    ''' Unlike the other handlers, this one never aborts on TL_OnDisconnect and never skips
    ''' unchanged text: a disconnect is always sent, posted and logged.
    ''' </summary>
    Private Sub RefreshStatus_CallDisconnected(ByVal Call_Info_Current As cTAPI_Line)

        If bIsClient Then
            If Not Call_Info_Current.TL_InternalCallNumber = cTAPI.sInitInternalCallNumber Then Exit Sub
        End If

        Dim i As Integer = Call_Info_Current.TL_Index
        Dim Call_Info_Current_Copy As New cTAPI_Line

        'Lock thread: the flag is taken in the same step as it is found clear.
        While Not TakeFlag(bCallDisconnected, i)

            Application.DoEvents()

            'Remove lock
            If TakeFlag(bCallDisconnected, i) Then Exit While

            'Reduce CPU usage
            Thread.Sleep(20)

        End While

        ' Every path after this point reaches the reset at the end of the method, so a later
        ' disconnect on line i is not blocked.

        Call_Info_Current_Copy = Call_Info_Current.Clone
        Dim sCall_Info As String
        Dim sCall_Info_Display As String = ""
        sCall_Info = CallInfo(Call_Info_Current_Copy, True)

        'Save the current display information
        Call_Info_Current.CALL_Info_Last = sCall_Info

        ' An empty string tells Refresh_CallMonitor to hide the window.
        If bIsClient Then

            'Set status button
            Invoke(New Action(Of String)(AddressOf Refresh_CallMonitor), New Object() {""})

        Else

            sCall_Info_Display = sCall_Info & CallInfo_Begin_End(Call_Info_Current_Copy)

            'Send socket update
            Dim sIntCallNo As String = GetInternalCallNumber(Call_Info_Current_Copy)
            Dim tSendThread As New System.Threading.Thread(AddressOf cStatusServer.SendCallInfo)
            tSendThread.Start(i & "|CALL_DISCONNECTED|" & sIntCallNo & "|" & sCall_Info_Display)

        End If

        'Send REST Call Info POST message
        REST_POST_Call(Call_Info_Current_Copy, True)

        'Log
        If bUseLog Then
            ' In client mode sCall_Info_Display is still empty here, so only the padded internal
            ' number is written.
            sCall_Info_Display = GetInternalCallNumber(Call_Info_Current_Copy) & sCall_Info_Display
            cLog.WriteLogToFile(sCall_Info_Display)
        End If

        'Finish progress and pass it to the next disconnected thread
        Call_Info_Current_Copy = Nothing
        bCallDisconnected(i) = False

    End Sub

    Private Sub RefreshStatus_CallOutgoing(ByVal Call_Info_Current As cTAPI_Line)

        If bIsClient Then
            If Not Call_Info_Current.TL_InternalCallNumber = cTAPI.sInitInternalCallNumber Then Exit Sub
        End If

        Dim i As Integer = Call_Info_Current.TL_Index
        Dim Call_Info_Current_Copy As New cTAPI_Line

        'Lock thread: the flag is taken in the same step as it is found clear.
        While Not TakeFlag(bCallOutgoing, i)

            Application.DoEvents()

            'Progress disconnect
            If Call_Info_Current.TL_OnDisconnect Then Exit Sub

            'Remove lock
            If TakeFlag(bCallOutgoing, i) Then Exit While

            'Reduce CPU usage
            Thread.Sleep(20)

        End While

        'Progress disconnect
        If Call_Info_Current.TL_OnDisconnect Then bCallOutgoing(i) = False : Exit Sub

        Call_Info_Current_Copy = Call_Info_Current.Clone

        ' Calls that already have an end value are skipped here, and CALL_Info_Last stays
        ' unchanged for them.
        If Call_Info_Current_Copy.CALL_End = "" Then

            Dim sCall_Info As String = CallInfo(Call_Info_Current_Copy)

            If Not sCall_Info = Call_Info_Current_Copy.CALL_Info_Last Then

                'Save the current display information
                Call_Info_Current.CALL_Info_Last = sCall_Info

                'Check whether the current information is the end display information
                If Not Call_Info_Current_Copy.CALL_Begin = "" Then

                    If bIsClient Then

                        'Set status button
                        Invoke(New Action(Of String)(AddressOf Refresh_CallMonitor), New Object() {sCall_Info})

                    Else

                        Dim sCall_Info_Display As String = sCall_Info & CallInfo_Begin_End(Call_Info_Current_Copy)

                        'Send socket update
                        Dim sIntCallNo As String = GetInternalCallNumber(Call_Info_Current_Copy)
                        Dim tSendThread As New System.Threading.Thread(AddressOf cStatusServer.SendCallInfo)
                        tSendThread.Start(i & "|CALL_OUTGOING|" & sIntCallNo & "|" & sCall_Info_Display)

                    End If

                    'Send REST Call Info POST message
                    REST_POST_Call(Call_Info_Current_Copy, False)

                End If

            End If

        End If

        Call_Info_Current_Copy = Nothing
        bCallOutgoing(i) = False

    End Sub

    Private Sub RefreshStatus_CallIncoming(ByVal Call_Info_Current As cTAPI_Line)

        If bIsClient Then
            If Not Call_Info_Current.TL_InternalCallNumber = cTAPI.sInitInternalCallNumber Then Exit Sub
        End If

        Dim i As Integer = Call_Info_Current.TL_Index
        Dim Call_Info_Current_Copy As New cTAPI_Line

        'Lock thread: the flag is taken in the same step as it is found clear.
        While Not TakeFlag(bCallIncoming, i)

            Application.DoEvents()

            'Progress disconnect
            If Call_Info_Current.TL_OnDisconnect Then Exit Sub

            'Remove lock
            If TakeFlag(bCallIncoming, i) Then Exit While

            'Reduce CPU usage
            Thread.Sleep(20)

        End While

        'Progress disconnect
        If Call_Info_Current.TL_OnDisconnect Then bCallIncoming(i) = False : Exit Sub

        Call_Info_Current_Copy = Call_Info_Current.Clone

        If Call_Info_Current_Copy.CALL_End = "" Then

            Dim sCall_Info As String = CallInfo(Call_Info_Current_Copy)

            If Not sCall_Info = Call_Info_Current_Copy.CALL_Info_Last Then

                'Save the current display information
                Call_Info_Current.CALL_Info_Last = sCall_Info

                'Check whether the current information is the end display information
                If Not Call_Info_Current_Copy.CALL_Begin = "" Then

                    If bIsClient Then

                        'Set status button
                        Invoke(New Action(Of String)(AddressOf Refresh_CallMonitor), New Object() {sCall_Info})

                    Else

                        Dim sCall_Info_Display As String = sCall_Info & CallInfo_Begin_End(Call_Info_Current_Copy)

                        'Send socket update
                        Dim sIntCallNo As String = GetInternalCallNumber(Call_Info_Current_Copy)
                        Dim tSendThread As New System.Threading.Thread(AddressOf cStatusServer.SendCallInfo)
                        tSendThread.Start(i & "|CALL_INCOMING|" & sIntCallNo & "|" & sCall_Info_Display)

                    End If

                    'Send REST Call Info POST message
                    REST_POST_Call(Call_Info_Current_Copy, False)

                End If

            End If

        End If

        Call_Info_Current_Copy = Nothing
        bCallIncoming(i) = False

    End Sub

    ''' <summary>
    ''' frmCM is late-bound, so every property used here is resolved at runtime and must exist on
    ''' frmCallMonitor. An empty string hides the window instead of closing it.
    ''' </summary>
    Private Sub Refresh_CallMonitor(ByVal sCall_Info_Current As String)

        If Not cmAnrufmonitor.Checked Then Exit Sub

        'Get call monitor form
        If frmCM Is Nothing Then
            ' Type.GetType with only a namespace-qualified name searches the calling assembly, so
            ' frmCallMonitor must live in this assembly and in this form's namespace.
            Dim sCallMonitorName As String = Me.FindForm.GetType().Namespace & ".frmCallMonitor"
            frmCM = Activator.CreateInstance(Type.GetType(sCallMonitorName))
        End If

        'Check if call monitor is empty
        If sCall_Info_Current = "" Then

            'Make the window invisible instead of closing it because the other threads still can call the call monitor window
            frmCM.Opacity = 0

            'Save new location
            iCallMonitorLocationLeft = frmCM.Left
            iCallMonitorLocationTop = frmCM.Top
            frmCM.SaveWindowPosition()

            'Exit method
            Exit Sub

        End If

        'Incoming call
        If sCall_Info_Current.IndexOf("[E]") > -1 Then
            frmCM.lblCallType_Text = sExtern
        Else
            frmCM.lblCallType_Text = sIntern
        End If

        'Outgoing call (0) or incoming call (1)
        If sCall_Info_Current.IndexOf(sCharCallOutgoing) > -1 Then
            frmCM.lblInOut_ImageIndex = 0
        Else
            frmCM.lblInOut_ImageIndex = 1
        End If

        'Call not active but connected
        If sCall_Info_Current.IndexOf("[" & sCharCallConnected & "]") > -1 Then
            frmCM.lblCallNumber_ForeColor = Color.Green
        Else
            frmCM.lblCallNumber_ForeColor = Color.Blue
        End If

        'CallNumber
        If sCall_Info_Current.LastIndexOf("] ") > -1 Then frmCM.lblCallNumber_Text = sCall_Info_Current.Substring(sCall_Info_Current.LastIndexOf("] ") + 2)

        'Set a negative window position to 0
        If iCallMonitorLocationLeft < 0 Then iCallMonitorLocationLeft = 0
        If iCallMonitorLocationTop < 0 Then iCallMonitorLocationTop = 0

        'Is the screen too small for call monitor?
        If (iCallMonitorLocationLeft + frmCM.Width) > System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width Then iCallMonitorLocationLeft = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width - frmCM.Width
        If (iCallMonitorLocationTop + frmCM.Height) > System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height Then iCallMonitorLocationTop = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - frmCM.Height

        'Set location of the call monitor window
        If frmCM.Opacity = 0 Then
            frmCM.Left = iCallMonitorLocationLeft
            frmCM.Top = iCallMonitorLocationTop
        End If

        'Make the window visible after setting the position
        ShowWindow(frmCM.Handle, 4)
        frmCM.Opacity = 1

    End Sub

    Private Sub RefreshStatus_Call(ByVal cForeColor As Color, ByVal sTL_InternalCallNumber As String, ByVal sCall_Info_Current As String)

        'Get call info label
        Dim oLbl As Object = Nothing
        ' Finds the label by the name given in RefreshStatus_LineRegistered; Trim strips padding.
        ' If no label was registered for the number, nothing is shown or logged.
        oLbl = panStatus.Controls("CALL_INFO_" & sTL_InternalCallNumber.Trim)

        If Not oLbl Is Nothing Then

            'Set call info
            With oLbl
                .Visible = True
                .ForeColor = cForeColor
                .Text = sCall_Info_Current
            End With

            Log(sTL_InternalCallNumber & sCall_Info_Current, False, False, 1)

        End If

    End Sub

    ''' <summary>
    ''' Pads to the longest registered internal number plus one space; with a maximum of 3, "12"
    ''' becomes "12" followed by two spaces.
    ''' </summary>
    Private Function GetInternalCallNumber(ByVal Call_Info As cTAPI_Line) As String
        Return Call_Info.TL_InternalCallNumber.PadRight(cTAPI.iMaxLengthInternalCallNumber + 1)
    End Function

    ''' <summary>
    ''' Builds the fixed-width status text: active marker, direction, "[connected]" or "[ ]", "[I]"
    ''' or "[E]", then the number, padded to 34 characters. Refresh_CallMonitor finds the call type,
    ''' direction and number by searching for these markers, so their order and brackets must stay
    ''' in step. On any error the text built so far is returned without padding.
    ''' </summary>
    Private Function CallInfo(ByVal Call_Info As cTAPI_Line, Optional ByVal bCallDisconnected As Boolean = False) As String

        'Return parameter
        Dim sCallInfo As String = ""

        Try

            'Active call
            If bCallDisconnected Then
                sCallInfo = "  "
            Else
                If Call_Info.CALL_Active Then
                    sCallInfo = " " & sCharCallActive
                Else
                    sCallInfo = "  "
                End If
            End If

            'Outgoing call (0) or incoming call (1)
            If Call_Info.CALL_Outgoing Then
                sCallInfo &= " " & sCharCallOutgoing
            Else
                sCallInfo &= " " & sCharCallIncoming
            End If

            'Not active but connected
            If Call_Info.CALL_Connected Then
                sCallInfo &= " [" & sCharCallConnected & "]"
            Else
                sCallInfo &= " [ ]"
            End If

            'Internal call data
            Call_Info.CALL_Internal = cTAPI.IsInternalNumber(Call_Info.CALL_Number)
            If Call_Info.CALL_Internal Then
                sCallInfo &= " [I]"
            Else
                sCallInfo &= " [E]"
            End If

            'Call number
            If Call_Info.CALL_Internal Then
                sCallInfo &= " " & Call_Info.CALL_Number
            Else
                sCallInfo &= " " & GetRealCallNumber(Call_Info.CALL_Number)
            End If

            'Fill call info string
            sCallInfo = sCallInfo.PadRight(34)

        Catch
        End Try

        'Return value
        Return sCallInfo

    End Function

    ''' <summary>
    ''' Removes the prefix only when the option is on and a prefix is set, and only once from the
    ''' start; with prefix "0", "0301234" becomes "301234".
    ''' </summary>
    Private Function GetRealCallNumber(ByVal sCall_Number As String) As String

        'Remove TAPI prefix if option is enabled
        If bTAPI_RemovePrefix Then
            If Not sTAPI_Prefix = "" Then
                If sCall_Number.StartsWith(sTAPI_Prefix) Then
                    sCall_Number = sCall_Number.Remove(0, sTAPI_Prefix.Length)
                End If
            End If
        End If

        Return sCall_Number

    End Function

#End Region

#End Region

End Class
