' Runs a TCP server that sends activity text to clients that have registered. StartServer picks
' the bind address and port and starts a thread that builds the listener. That thread starts a
' second thread that accepts connections. Each accepted connection gets a slot, numbered from 1,
' in four parallel shared arrays, plus its own reader thread. A client must send
' REGISTER_ACTIVITYMONITOR before it can poll with GET_LAST_ACTIVITY, and each assignment to
' ActivityInfo is pushed to every registered, connected client. StopServer closes the readers and
' the listener, then waits for the threads to end while still pumping UI messages.
Imports System.Net.Sockets
Imports System.IO

Public Class cActivityMonitorServer
    ''' <summary>
    ''' Parallel arrays indexed by connection slot. Slot 0 is never filled because the index is
    ''' incremented before the first use.
    ''' </summary>
    Private Shared client() As TcpClient
    Private Shared stream() As NetworkStream
    Private Shared streamr() As StreamReader
    Private Shared server As TcpListener
    Private Shared bClientAccepted() As Boolean
    Private Shared thMainFunction As Threading.Thread
    ''' <summary>
    ''' Highest slot allocated so far. Slots are never reused, so the arrays grow by one for each
    ''' connection attempt.
    ''' </summary>
    Private Shared iStreamRW_Index As Integer
    Private Shared sActivityMonitor_Port As String = ""
    Private Shared IPAddr As System.Net.IPAddress
    ''' <summary>
    ''' Created once when the type initializes. A Thread can be started only once, so StartServer
    ''' can run at most once per process.
    ''' </summary>
    Private Shared thInitServer As New Threading.Thread(AddressOf InitServer)
    Private Shared thServer As Threading.Thread = Nothing
    ''' <summary>
    ''' This is the value a polling client receives until ActivityInfo is first assigned.
    ''' </summary>
    Private Shared m_ActivityInfo As String = "|"
    Private Shared m_LastActivityText As String = "|"
    Private Shared m_LastEventText As String = ""
    Private Shared oArrayLock As New Object

    ''' <summary>
    ''' True binds all interfaces; false accepts only loopback connections. Returns at once, so a
    ''' bad port or bind failure shows up only in the event log.
    ''' </summary>
    Shared Sub StartServer(sPort As String, bActivityMonitor_Active As Boolean)
        If bActivityMonitor_Active Then
            IPAddr = System.Net.IPAddress.Any
        Else
            IPAddr = System.Net.IPAddress.Parse("127.0.0.1")
        End If

        sActivityMonitor_Port = sPort
        thInitServer.Start()
    End Sub

    Shared Sub StopServer()
        ' Closing each reader closes its network stream, so the handler's blocked ReadLine fails
        ' and its Finally closes the client.
        For i = 1 To iStreamRW_Index
            Try
                streamr(i).Close()
            Catch
            End Try
        Next
        streamr = Nothing

        Try
            ' Stopping the listener makes the blocked AcceptTcpClient throw, and that exception
            ' ends the accept loop.
            server.Stop()
        Catch
        End Try
        server = Nothing

        ' thMainFunction holds only the most recently started handler thread. DoEvents keeps the
        ' UI thread responsive while it waits.
        If thMainFunction IsNot Nothing Then
            Do While thMainFunction.IsAlive
                Application.DoEvents()
                Threading.Thread.Sleep(100)
            Loop
        End If

        If thServer IsNot Nothing Then
            Do While thServer.IsAlive
                Application.DoEvents()
                Threading.Thread.Sleep(100)
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Only constructs the listener. A non-numeric or out-of-range port fails here, while binding
    ''' errors come later from Start in ConnectionListener.
    ''' </summary>
    Private Shared Sub InitServer()
        Try
            server = New TcpListener(IPAddr, CInt(sActivityMonitor_Port))

            thServer = New Threading.Thread(AddressOf ConnectionListener)
            thServer.Start()
        Catch ex As Exception
            cLog.WriteEventLog("Aktivitätsmonitor-Server (Port " & sActivityMonitor_Port & ") konnte nicht gestartet werden. " & ex.Message, EventLogEntryType.Error, 1005)
        End Try
    End Sub

    Private Shared Sub ConnectionListener()
        Try
            server.Start()
        Catch ex As Exception
            cLog.WriteEventLog("Aktivitätsmonitor-Server (Port " & sActivityMonitor_Port & ") konnte nicht gestartet werden. " & ex.Message, EventLogEntryType.Error, 1005)
            Exit Sub
        End Try

        Do While True
            Try
                ' A flag that a handler thread sets while the arrays are copied is kept: both
                ' take oArrayLock.
                SyncLock oArrayLock
                    ' The slot is reserved before the blocking accept. If that accept fails, the
                    ' slot keeps bClientAccepted False and the ActivityInfo setter skips it.
                    iStreamRW_Index = iStreamRW_Index + 1
                    ReDim Preserve bClientAccepted(iStreamRW_Index)
                    ReDim Preserve client(iStreamRW_Index)
                    ReDim Preserve stream(iStreamRW_Index)
                    ReDim Preserve streamr(iStreamRW_Index)
                End SyncLock

                ' Blocks until a client connects.
                client(iStreamRW_Index) = server.AcceptTcpClient
                stream(iStreamRW_Index) = client(iStreamRW_Index).GetStream
                streamr(iStreamRW_Index) = New StreamReader(stream(iStreamRW_Index))

                thMainFunction = New Threading.Thread(AddressOf ListenAndSend)
                ' The slot index is passed boxed as the thread argument, so each handler works
                ' only on its own slot.
                thMainFunction.Start(iStreamRW_Index)
                Threading.Thread.Sleep(100)
            Catch
                Exit Do
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Serves one connection until its stream ends or it sends an unrecognised line. At end of
    ''' stream ReadLine returns Nothing, which matches neither command and so leaves the loop.
    ''' </summary>
    Private Shared Sub ListenAndSend(iIndex As Object)
        Try
            Do While True
                Dim sRead As String = streamr(CInt(iIndex)).ReadLine

                If sRead = "REGISTER_ACTIVITYMONITOR" Then
                    If client(CInt(iIndex)).Connected Then
                        SyncLock oArrayLock
                            bClientAccepted(CInt(iIndex)) = True
                        End SyncLock
                        ' Once cTAPI.bOnClose is set, the thread returns without replying; Finally
                        ' still closes the client.
                        If cTAPI.bOnClose Then Exit Sub

                        Try
                            ' Each write to a client's stream holds that stream, so lines from
                            ' this thread and from the ActivityInfo setter do not interleave.
                            SyncLock stream(CInt(iIndex))
                                ' The writer is never disposed, because disposing it would also
                                ' close the shared NetworkStream; Flush sends the line
                                ' immediately.
                                Dim sendw As New StreamWriter(stream(CInt(iIndex)))
                                sendw.WriteLine("REGISTER_ACTIVITYMONITOR_OK")
                                sendw.Flush()
                            End SyncLock
                        Catch
                            If cTAPI.bOnClose Then Exit Sub
                        End Try
                    End If

                ElseIf sRead = "GET_LAST_ACTIVITY" Then
                    ' Polls from a client that has not registered are ignored and get no reply.
                    If bClientAccepted(CInt(iIndex)) Then
                        If client(CInt(iIndex)).Connected Then
                            If cTAPI.bOnClose Then Exit Sub

                            Try
                                SyncLock stream(CInt(iIndex))
                                    Dim sendw As New StreamWriter(stream(CInt(iIndex)))
                                    sendw.WriteLine(ActivityInfo)
                                    sendw.Flush()
                                End SyncLock
                            Catch
                                If cTAPI.bOnClose Then Exit Sub
                            End Try
                        Else
                            ' A dropped client loses its registration, so the setter stops writing
                            ' to it.
                            bClientAccepted(CInt(iIndex)) = False
                        End If
                    End If

                Else
                    Exit Do
                End If
            Loop
        Catch
        Finally
            ' A client that left or sent an unknown line is closed with its thread.
            client(CInt(iIndex)).Close()
        End Try
    End Sub

    Public Shared Property ActivityInfo() As String
        Get
            Return m_ActivityInfo
        End Get
        Set(ByVal sActivityInfo As String)
            ' While closing, the new value is neither stored nor sent.
            If cTAPI.bOnClose Then Exit Property

            m_ActivityInfo = sActivityInfo
            Try
                ' Walks every slot up to the current index; reserved but unaccepted slots are
                ' skipped because their flag is False.
                For i = 1 To iStreamRW_Index
                    If bClientAccepted(i) Then
                        If client(i).Connected Then
                            If cTAPI.bOnClose Then Exit Property

                            ' A failed write to one client is swallowed, so the remaining clients
                            ' still get the line.
                            Try
                                SyncLock stream(i)
                                    Dim sendw As New StreamWriter(stream(i))
                                    sendw.WriteLine(m_ActivityInfo)
                                    sendw.Flush()
                                End SyncLock
                                Continue For
                            Catch
                                If cTAPI.bOnClose Then Exit Property
                            End Try
                        Else
                            bClientAccepted(i) = False
                        End If
                    End If
                Next
            Catch
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Only stored; nothing in this class sends it to clients.
    ''' </summary>
    Public Shared Property LastActivityText() As String
        Get
            Return m_LastActivityText
        End Get
        Set(ByVal value As String)
            m_LastActivityText = value
        End Set
    End Property

    Public Shared Property LastEventText() As String
        Get
            Return m_LastEventText
        End Get
        Set(ByVal value As String)
            m_LastEventText = value
        End Set
    End Property
End Class
