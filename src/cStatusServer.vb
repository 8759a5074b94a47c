' Runs a small text-line status server on loopback. StartServer starts InitServer on a thread;
' InitServer builds the listener and starts ConnectionListener. For each client,
' ConnectionListener grows the shared per-client arrays, accepts the connection and starts a
' ListenAndSend thread for that slot. A REGISTER_STATUS line makes that slot the target, in
' iIndex_Status, of the public Send methods that take no index. Replies go out only while the
' slot's accepted flag is set and the client is connected. StopServer closes readers, stops the
' listener and waits for the tracked threads to end.
Imports System
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Net

Public Class cStatusServer
    ''' <summary>
    ''' Parallel per-client arrays, resized together under oArrayLock; index i in each belongs to
    ''' the same connection.
    ''' </summary>
    Private Shared client() As TcpClient
    Private Shared stream() As NetworkStream
    Private Shared streamr() As StreamReader
    Private Shared server As TcpListener
    Private Shared sStatus_Port As String = ""
    ''' <summary>
    ''' Set by REGISTER_STATUS or REGISTER_CHECKER and required before status replies or Send
    ''' methods write to a slot; a send that finds the client disconnected clears it, so later sends
    ''' skip that slot until it registers again.
    ''' </summary>
    Private Shared bClientAccepted() As Boolean
    ''' <summary>
    ''' Holds only the most recently started handler thread, so StopServer waits on that one alone.
    ''' </summary>
    Private Shared thMainFunction As Thread
    ''' <summary>
    ''' Created once when the type initializes; starting the same Thread object twice throws, so
    ''' StartServer can succeed only once per process.
    ''' </summary>
    Private Shared thInitServer As New System.Threading.Thread(AddressOf InitServer)
    Private Shared thServer As Thread = Nothing
    ''' <summary>
    ''' Highest slot allocated so far, including the one currently waiting in AcceptTcpClient.
    ''' </summary>
    Private Shared iStreamRW_Index As Integer
    ''' <summary>
    ''' Slot of the last client that sent REGISTER_STATUS; a later registration from another client
    ''' takes over as the target.
    ''' </summary>
    Private Shared iIndex_Status As Integer
    ''' <summary>
    ''' Busy flags for call-info indexes 0 to 400, used by SendCallInfo so that sends for one index
    ''' never overlap; an index above 400 throws.
    ''' </summary>
    Public Shared bOnSendCallInfo(400) As Boolean
    Public Shared Event LineInfoCompleted()
    Public Shared Event ServiceInitCompleted()
    ''' <summary>
    ''' Until this is True, GET_SERVICE_INIT_COMPLETED gets no reply at all, and the client has to
    ''' ask again.
    ''' </summary>
    Public Shared bServiceInitCompleted As Boolean
    ''' <summary>
    ''' Appended after the "|" in the SERVICE_INIT_COMPLETED reply.
    ''' </summary>
    Public Shared sProviderInfo As String = ""
    Private Shared oArrayLock As New Object

    ''' <summary>
    ''' Returns at once; a bad port or failed start is only written to the event log.
    ''' </summary>
    Public Shared Sub StartServer(ByVal sPort As String)
        sStatus_Port = sPort
        thInitServer.Start()
    End Sub

    Public Shared Sub StopServer()
        ' Each Close has its own Try so that a reader already closed does not stop the rest;
        ' closing a StreamReader also closes its NetworkStream.
        For i As Integer = 1 To iStreamRW_Index
            Try
                streamr(i).Close()
            Catch
            End Try
        Next
        streamr = Nothing

        Try
            ' Stopping the listener makes a blocked AcceptTcpClient throw, which sends
            ' ConnectionListener out of its loop.
            server.Stop()
        Catch
        End Try
        server = Nothing

        If thMainFunction IsNot Nothing Then
            ' DoEvents keeps the UI message loop running while this polls every 100 ms for the
            ' thread to finish.
            Do While thMainFunction.IsAlive = True
                Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(100)
            Loop
        End If

        If thServer IsNot Nothing Then
            Do While thServer.IsAlive = True
                Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(100)
            Loop
        End If
    End Sub

    Private Shared Sub InitServer()
        Try
            ' Listens on loopback only. A non-numeric port throws here and is logged, so no
            ' listener thread starts.
            server = New TcpListener(IPAddress.Parse("127.0.0.1"), CInt(sStatus_Port))
            thServer = New Thread(AddressOf ConnectionListener)
            thServer.Start()
        Catch ex As Exception
            cLog.WriteEventLog("Status-Server (Port " & sStatus_Port & ") konnte nicht gestartet werden. " & ex.Message, EventLogEntryType.Error, 1005)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on thServer and loops until an exception, usually from StopServer, ends it.
    ''' </summary>
    Private Shared Sub ConnectionListener()
        Try
            ' If the socket cannot be bound, the failure is logged and the thread ends without
            ' accepting anyone.
            server.Start()
        Catch ex As Exception
            cLog.WriteEventLog("Status-Server (Port " & sStatus_Port & ") konnte nicht gestartet werden. " & ex.Message, EventLogEntryType.Error, 1005)
            Exit Sub
        End Try
        While 1 = 1
            Try
                ' The index grows before Accept, so slot 0 is never filled and live slots run from
                ' 1 to iStreamRW_Index, which is the range StopServer walks.
                ' A flag that a handler thread sets while the arrays are copied is kept: both
                ' take oArrayLock.
                SyncLock oArrayLock
                    iStreamRW_Index = iStreamRW_Index + 1
                    ReDim Preserve bClientAccepted(iStreamRW_Index)
                    ReDim Preserve client(iStreamRW_Index)
                    ReDim Preserve stream(iStreamRW_Index)
                    ReDim Preserve streamr(iStreamRW_Index)
                End SyncLock
                ' Blocks until a client connects; the slot was already reserved above.
                client(iStreamRW_Index) = server.AcceptTcpClient
                stream(iStreamRW_Index) = client(iStreamRW_Index).GetStream
                streamr(iStreamRW_Index) = New StreamReader(stream(iStreamRW_Index))
                ' Each client gets its own thread, with the slot number passed as an Object
                ' argument.
                thMainFunction = New Thread(AddressOf ListenAndSend)
                thMainFunction.Start(iStreamRW_Index)
                ' Waits 100 ms before the next accept.
                Thread.Sleep(100)
            Catch
                Exit While
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Reads one line at a time and answers known commands. ReadLine returns Nothing at end of
    ''' stream, which matches no command. That case, an empty line and any unknown text all leave
    ''' the loop.
    ''' </summary>
    Private Shared Sub ListenAndSend(ByVal iIndex As Object)
        Try
            While 1 = 1
                Dim sMessage As String = streamr(iIndex).ReadLine
                If sMessage = "REGISTER_STATUS" Then
                    If client(iIndex).Connected = True Then
                        iIndex_Status = iIndex
                        If cTAPI.bOnClose = True Then Exit Sub
                        Try
                            ' A new writer wraps the shared stream for each reply and is never
                            ' disposed, because disposing it would close the NetworkStream.
                            Dim sWriter As New StreamWriter(stream(iIndex))
                            sWriter.WriteLine("REGISTER_STATUS_OK")
                            sWriter.Flush()
                            sWriter = Nothing
                            GC.Collect()
                            GC.WaitForPendingFinalizers()
                        Catch
                            If cTAPI.bOnClose = True Then Exit Sub
                        End Try

                        ' The flag is set one second after the reply. Until then, Send methods on
                        ' other threads skip this client. Later lines on this connection wait,
                        ' because this same thread reads them.
                        Thread.Sleep(1000)
                        SyncLock oArrayLock
                            bClientAccepted(iIndex) = True
                        End SyncLock
                    End If
                ElseIf sMessage = "GET_SERVICE_VERSION" Then
                    SendServiceVersion(iIndex)
                ElseIf sMessage = "GET_SERVICE_INIT_COMPLETED" Then
                    ' Both events are raised on this client's thread, so their handlers run there
                    ' before the reply is sent.
                    If bServiceInitCompleted = True Then
                        RaiseEvent LineInfoCompleted()
                        RaiseEvent ServiceInitCompleted()
                        SendServiceInitCompleted(iIndex)
                    End If
                ElseIf sMessage = "REGISTER_CHECKER" Then
                    If client(iIndex).Connected = True Then
                        ' A repeated REGISTER_CHECKER on an already accepted slot gets no second
                        ' reply.
                        If bClientAccepted(iIndex) = False Then
                            SyncLock oArrayLock
                                bClientAccepted(iIndex) = True
                            End SyncLock

                            If cTAPI.bOnClose = True Then Exit Sub
                            Try
                                Dim sWriter As New StreamWriter(stream(iIndex))
                                sWriter.WriteLine("REGISTER_CHECKER_OK")
                                sWriter.Flush()
                                cLog.WriteEventLog("TAPI-Checker registriert.", EventLogEntryType.Information, 800)
                            Catch
                                If cTAPI.bOnClose = True Then Exit Sub
                            End Try

                        End If
                    End If
                ElseIf sMessage = "GET_TAPI_SERVICE_STATUS" Then
                    ' Unaccepted clients get no answer; an accepted client that is no longer
                    ' connected loses its flag instead.
                    If bClientAccepted(iIndex) = True Then
                        If client(iIndex).Connected = True Then
                            If cTAPI.bOnClose = True Then Exit Sub
                            Try
                                Dim sWriter As New StreamWriter(stream(iIndex))
                                ' The reply is STATUS_RESTART while a service stop is flagged,
                                ' otherwise the current time followed by STATUS_OK.
                                If cTAPI.bStopService = True Then
                                    sWriter.WriteLine("STATUS_RESTART")
                                Else
                                    sWriter.WriteLine(cTAPI.GetCurrentDateTime & " STATUS_OK")
                                End If
                                sWriter.Flush()
                                sWriter = Nothing
                                GC.Collect()
                                GC.WaitForPendingFinalizers()
                            Catch
                                If cTAPI.bOnClose = True Then Exit Sub
                            End Try
                        Else
                            bClientAccepted(iIndex) = False
                        End If
                    End If
                Else
                    Exit While
                End If
            End While
        Catch
        Finally
            ' A client that left or sent an unknown line is closed with its thread.
            client(iIndex).Close()
        End Try
    End Sub

    ''' <summary>
    ''' The argument is "index|text"; for example "3|abc" waits for flag 3, sends "abc" to the
    ''' status client and then clears flag 3. Members are resolved on the Object at run time.
    ''' </summary>
    Public Shared Sub SendCallInfo(ByVal sCallInfo As Object)
        If cTAPI.bOnClose = True Then Exit Sub

        ' The text before the first "|" is converted to Integer; with no "|" IndexOf gives -1 and
        ' Substring throws.
        Dim iIndex As Integer = sCallInfo.Substring(0, sCallInfo.IndexOf("|"))
        ' The per-index busy flag keeps sends for the same index one at a time; it is taken in
        ' the same step as it is found clear. The wait keeps pumping messages, polls every 50 ms
        ' and ends when close begins.
        Do Until cDefaultFunctions.TakeFlag(cStatusServer.bOnSendCallInfo, iIndex)
            Application.DoEvents()
            If cTAPI.bOnClose = True Then Exit Sub
            If cDefaultFunctions.TakeFlag(cStatusServer.bOnSendCallInfo, iIndex) Then Exit Do
            Thread.Sleep(50)
        Loop
        ' If close began after the flag was taken, the flag is released before leaving.
        If cTAPI.bOnClose = True Then cStatusServer.bOnSendCallInfo(iIndex) = False : Exit Sub

        ' Strips the index prefix, so the status client receives only the text after the first
        ' "|".
        sCallInfo = sCallInfo.Substring(sCallInfo.IndexOf("|") + 1)

        If bClientAccepted(iIndex_Status) = True Then
            If client(iIndex_Status).Connected = True Then
                If cTAPI.bOnClose = True Then Exit Sub
                Try
                    Dim sWriter As New StreamWriter(stream(iIndex_Status))
                    sWriter.WriteLine(sCallInfo)
                    sWriter.Flush()
                Catch
                    If cTAPI.bOnClose = True Then Exit Sub
                End Try
            Else
                bClientAccepted(iIndex_Status) = False
            End If
        End If

        ' Releases the index so the next waiting SendCallInfo for it can proceed.
        cStatusServer.bOnSendCallInfo(iIndex) = False
    End Sub

    ''' <summary>
    ''' Writes PROGRESS_BAR_MAXIMUM|value to the status slot, for example 40 gives
    ''' "PROGRESS_BAR_MAXIMUM|40"; write errors are swallowed.
    ''' </summary>
    Public Shared Sub SendProgressMaximum(ByVal iValue As Integer)
        If cTAPI.bOnClose = True Then Exit Sub
        If bClientAccepted(iIndex_Status) = True Then
            If client(iIndex_Status).Connected = True Then
                If cTAPI.bOnClose = True Then Exit Sub
                Try
                    Dim sWriter As New StreamWriter(stream(iIndex_Status))
                    sWriter.WriteLine("PROGRESS_BAR_MAXIMUM|" & CStr(iValue))
                    sWriter.Flush()
                Catch
                    If cTAPI.bOnClose = True Then Exit Sub
                End Try
            Else
                bClientAccepted(iIndex_Status) = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same checks as SendProgressMaximum; sends PROGRESS_BAR_UPDATE|value.
    ''' </summary>
    Public Shared Sub SendProgressBarUpdate(ByVal iValue As Integer)
        If cTAPI.bOnClose = True Then Exit Sub
        If bClientAccepted(iIndex_Status) = True Then
            If client(iIndex_Status).Connected = True Then
                If cTAPI.bOnClose = True Then Exit Sub
                Try
                    Dim sWriter As New StreamWriter(stream(iIndex_Status))
                    sWriter.WriteLine("PROGRESS_BAR_UPDATE|" & CStr(iValue))
                    sWriter.Flush()
                Catch
                    If cTAPI.bOnClose = True Then Exit Sub
                End Try
            Else
                bClientAccepted(iIndex_Status) = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the command with an empty field after the "|".
    ''' </summary>
    Public Shared Sub SendConnectToREST()
        If cTAPI.bOnClose = True Then Exit Sub
        If bClientAccepted(iIndex_Status) = True Then
            If client(iIndex_Status).Connected = True Then
                If cTAPI.bOnClose = True Then Exit Sub
                Try
                    Dim sWriter As New StreamWriter(stream(iIndex_Status))
                    sWriter.WriteLine("CONNECT_TO_REST|")
                    sWriter.Flush()
                    sWriter = Nothing
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                Catch
                    If cTAPI.bOnClose = True Then Exit Sub
                End Try
            Else
                bClientAccepted(iIndex_Status) = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the command with an empty field after the "|", under the same accepted and connected
    ''' checks.
    ''' </summary>
    Public Shared Sub SendInitTAPI()
        If cTAPI.bOnClose = True Then Exit Sub
        If bClientAccepted(iIndex_Status) = True Then
            If client(iIndex_Status).Connected = True Then
                If cTAPI.bOnClose = True Then Exit Sub
                Try
                    Dim sWriter As New StreamWriter(stream(iIndex_Status))
                    sWriter.WriteLine("INIT_TAPI|")
                    sWriter.Flush()
                    sWriter = Nothing
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                Catch
                    If cTAPI.bOnClose = True Then Exit Sub
                End Try
            Else
                bClientAccepted(iIndex_Status) = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fields are joined with "|" and not escaped, so (2, "A", "100") becomes "LINE_INFO|2|A|100",
    ''' and a "|" inside a name adds a field.
    ''' </summary>
    Public Shared Sub SendLineInfo(ByVal iTapiLineIndex As Integer, ByVal sAddressName As String, ByVal sDialableAddress As String)
        If cTAPI.bOnClose = True Then Exit Sub
        If bClientAccepted(iIndex_Status) = True Then
            If client(iIndex_Status).Connected = True Then
                If cTAPI.bOnClose = True Then Exit Sub
                Try
                    Dim sWriter As New StreamWriter(stream(iIndex_Status))
                    sWriter.WriteLine("LINE_INFO|" & iTapiLineIndex & "|" & sAddressName & "|" & sDialableAddress)
                    sWriter.Flush()
                    sWriter = Nothing
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                Catch
                    If cTAPI.bOnClose = True Then Exit Sub
                End Try
            Else
                bClientAccepted(iIndex_Status) = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends six "|"-separated fields after LINE_REGISTERED, in parameter order.
    ''' </summary>
    Public Shared Sub SendLineRegistered(ByVal iLineCountRegistered As Integer, ByVal iMaxLengthInternalCallNumber As Integer, ByVal sTL_Name As String, ByVal sTL_InternalCallNumber As String, ByVal sStaffName As String, ByVal iTL_RegisteredEvent As Integer)
        If cTAPI.bOnClose = True Then Exit Sub
        If bClientAccepted(iIndex_Status) = True Then
            If client(iIndex_Status).Connected = True Then
                If cTAPI.bOnClose = True Then Exit Sub
                Try
                    Dim sWriter As New StreamWriter(stream(iIndex_Status))
                    sWriter.WriteLine("LINE_REGISTERED|" & iLineCountRegistered & "|" & iMaxLengthInternalCallNumber & "|" & sTL_Name & "|" & sTL_InternalCallNumber & "|" & sStaffName & "|" & iTL_RegisteredEvent)
                    sWriter.Flush()
                Catch
                    If cTAPI.bOnClose = True Then Exit Sub
                End Try
            Else
                bClientAccepted(iIndex_Status) = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes to the given slot rather than the status slot, since it answers the client that
    ''' asked.
    ''' </summary>
    Public Shared Sub SendServiceInitCompleted(ByVal iIndex As Integer)
        If cTAPI.bOnClose = True Then Exit Sub
        If bClientAccepted(iIndex) = True Then
            If client(iIndex).Connected = True Then
                If cTAPI.bOnClose = True Then Exit Sub
                Try
                    Dim sWriter As New StreamWriter(stream(iIndex))
                    sWriter.WriteLine("SERVICE_INIT_COMPLETED|" & sProviderInfo)
                    sWriter.Flush()
                Catch
                    If cTAPI.bOnClose = True Then Exit Sub
                End Try
            Else
                bClientAccepted(iIndex) = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Answers the given slot with "SERVICE_VERSION|" and the version text.
    ''' </summary>
    Public Shared Sub SendServiceVersion(ByVal iIndex As Integer)
        If cTAPI.bOnClose = True Then Exit Sub
        If bClientAccepted(iIndex) = True Then
            If client(iIndex).Connected = True Then
                If cTAPI.bOnClose = True Then Exit Sub
                Try
                    ' Stays empty if no matching process is found or reading the version fails.
                    Dim sVersion As String = ""
                    Try
                        ' With a process of this name running, sends "major.minor" of the
                        ' product version; for example, product version 2.5.1 gives "2.5". With no
                        ' such process, or if reading it fails, the reply is "SERVICE_VERSION|".
                        Dim processCollection() As Process = Process.GetProcessesByName("selnoTor_TAPI")
                        If processCollection.Length > 0 Then
                            ' Under Mono MainModule is the runtime, so the version comes from the
                            ' program's own file, which every such process runs.
                            Dim oFileVersion As FileVersionInfo = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location)
                            sVersion = CStr(oFileVersion.ProductMajorPart) & "." & CStr(oFileVersion.ProductMinorPart)
                        End If
                    Catch
                    End Try

                    Dim sWriter As New StreamWriter(stream(iIndex))
                    sWriter.WriteLine("SERVICE_VERSION|" & sVersion)
                    sWriter.Flush()
                Catch
                    If cTAPI.bOnClose = True Then Exit Sub
                End Try
            Else
                bClientAccepted(iIndex) = False
            End If
        End If
    End Sub

End Class
