Imports System.Net.Sockets
Imports System.IO

Public Class cConnectorServer
    Private Shared client() As TcpClient
    Private Shared stream() As NetworkStream
    Private Shared streamr() As StreamReader
    Private Shared server As TcpListener
    Private Shared bClientAccepted() As Boolean
    Private Shared thMainFunction As Threading.Thread
    Private Shared iStreamRW_Index As Integer
    Private Shared sClient_Port As String = ""
    ''' <summary>
    ''' Created once; since a Thread starts only once, StartServer can run at most once per process.
    ''' </summary>
    Private Shared thInitServer As New Threading.Thread(AddressOf InitServer)
    Private Shared thServer As Threading.Thread = Nothing
    ''' <summary>
    ''' Raised on the connection's handler thread, not the UI thread, so UI handlers must marshal
    ''' their work.
    ''' </summary>
    Public Shared Event DialNumber_Connector(ByVal sDialNumber As String)

    Shared Sub StartServer(sPort As String)
        sClient_Port = sPort
        thInitServer.Start()
    End Sub

    Shared Sub StopServer()
        ' Closing each reader ends its handler's blocking ReadLine; stopping the listener then
        ' ends the accept loop.
        For i = 1 To iStreamRW_Index
            Try
                streamr(i).Close()
            Catch
            End Try
        Next
        streamr = Nothing

        Try
            server.Stop()
        Catch
        End Try
        server = Nothing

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

    Private Shared Sub InitServer()
        Try
            server = New TcpListener(Net.IPAddress.Parse("127.0.0.1"), CInt(sClient_Port))

            thServer = New Threading.Thread(AddressOf ConnectionListener)
            thServer.Start()
        Catch ex As Exception
            cLog.WriteEventLog("Connector-Server (Port " & sClient_Port & ") konnte nicht gestartet werden. " & ex.Message, EventLogEntryType.Error, 1005)
        End Try
    End Sub

    Private Shared Sub ConnectionListener()
        Try
            server.Start()
        Catch ex As Exception
            cLog.WriteEventLog("Connector-Server (Port " & sClient_Port & ") konnte nicht gestartet werden. " & ex.Message, EventLogEntryType.Error, 1005)
            Exit Sub
        End Try

        Do While True
            Try
                ' The slot is reserved before the accept blocks; if the accept fails, the slot
                ' stays empty.
                iStreamRW_Index = iStreamRW_Index + 1
                ReDim Preserve bClientAccepted(iStreamRW_Index)
                ReDim Preserve client(iStreamRW_Index)
                ReDim Preserve stream(iStreamRW_Index)
                ReDim Preserve streamr(iStreamRW_Index)

                client(iStreamRW_Index) = server.AcceptTcpClient
                stream(iStreamRW_Index) = client(iStreamRW_Index).GetStream
                streamr(iStreamRW_Index) = New StreamReader(stream(iStreamRW_Index))

                thMainFunction = New Threading.Thread(AddressOf ListenAndSend)
                thMainFunction.Start(iStreamRW_Index)
                Threading.Thread.Sleep(100)
            Catch
                Exit Do
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' At end of stream ReadLine returns Nothing. That fails the REGISTER test, then StartsWith
    ''' throws, and the Catch and Finally close the client.
    ''' </summary>
    Private Shared Sub ListenAndSend(iIndex As Object)
        Dim sRead As String = ""

        Try
            Do While True
                sRead = streamr(CInt(iIndex)).ReadLine

                If sRead = "REGISTER_CONNECTOR" Then
                    If client(CInt(iIndex)).Connected Then
                        If cTAPI.bOnClose Then Exit Sub

                        Try
                            ' Left undisposed so the shared NetworkStream stays open for later
                            ' reads.
                            Dim sendw As New StreamWriter(stream(CInt(iIndex)))
                            sendw.WriteLine("REGISTER_CONNECTOR_OK")
                            sendw.Flush()

                            sendw = Nothing
                            GC.Collect()
                            GC.WaitForPendingFinalizers()
                        Catch
                            If cTAPI.bOnClose Then Exit Sub
                        End Try

                        ' The registration flag is set only after a one-second pause that follows
                        ' the reply.
                        System.Threading.Thread.Sleep(1000)
                        bClientAccepted(CInt(iIndex)) = True
                    End If

                ElseIf sRead.StartsWith("DIAL|") Then
                    ' Replace removes every "DIAL|" occurrence, not just the prefix: "DIAL|123"
                    ' yields "123", and "DIAL|12DIAL|3" yields "123".
                    RaiseEvent DialNumber_Connector(sRead.Replace("DIAL|", ""))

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
End Class
