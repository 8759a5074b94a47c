' Runs a TCP server on the loopback address that turns text lines from local clients into dial
' events. StartServer starts an init thread, which creates the listener and starts an accept
' thread. Each accepted client gets the next slot in three parallel arrays and its own reader
' thread, which parses one request per line. StopServer closes the readers and stops the listener,
' which ends the accept loop, then waits for the threads while pumping window messages.
Imports System.Net.Sockets
Imports System.IO

Public Class cDialerServer
    ''' <summary>
    ''' Parallel per-client arrays indexed by connection number; the index is raised before the
    ''' first resize, so slot 0 stays Nothing and clients start at 1.
    ''' </summary>
    Private Shared client() As TcpClient
    Private Shared stream() As NetworkStream
    Private Shared streamr() As StreamReader
    Private Shared server As TcpListener
    Private Shared thMainFunction As Threading.Thread
    ''' <summary>
    ''' Highest slot in use; it is raised before AcceptTcpClient, so while the accept thread waits,
    ''' the top slot has no reader yet.
    ''' </summary>
    Private Shared iStreamRW_Index As Integer
    Private Shared sDialer_Port As String = ""
    Private Shared thInitServer As New Threading.Thread(AddressOf InitServer)
    Private Shared thServer As Threading.Thread = Nothing
    ''' <summary>
    ''' A dial request from the TAPI-Dialer; the receiver checks unit number and token.
    ''' </summary>
    Public Shared Event DialNumber_Dialer(ByVal sInternalNumber As String, ByVal sDialNumber As String, ByVal iStaffLocationID As Integer, ByVal sToken_Dialer As String)
    ''' <summary>
    ''' A dial request from the web application, raised only with this unit number and sToken.
    ''' </summary>
    Public Shared Event DialNumber_Web(ByVal sInternalNumber As String, ByVal sDialNumber As String)
    Public Shared iTAPI_UnitNumber As Integer
    ''' <summary>
    ''' The 16-character token the web application gave at registration.
    ''' </summary>
    Public Shared sToken As String = ""

    ''' <summary>
    ''' The web application hands its registration token on to its TAPI-Dialer.
    ''' </summary>
    Public Shared ReadOnly Property sToken_Dialer As String
        Get
            Return sToken
        End Get
    End Property

    Shared Sub StartServer(sPort As String)
        sDialer_Port = sPort
        thInitServer.Start()
    End Sub

    Shared Sub StopServer()
        For i = 1 To iStreamRW_Index
            ' Each close has its own Try because the top slot may still be empty and throw, which
            ' must not stop the others.
            Try
                streamr(i).Close()
            Catch
            End Try
        Next
        streamr = Nothing

        Try
            ' Stopping the listener makes a waiting AcceptTcpClient throw, which leaves the accept
            ' loop through its Catch.
            server.Stop()
        Catch
        End Try
        server = Nothing

        ' thMainFunction holds only the most recently started reader thread, so only that one is
        ' waited for; DoEvents keeps the window responsive meanwhile.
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
            server = New TcpListener(Net.IPAddress.Parse("127.0.0.1"), CInt(sDialer_Port))

            thServer = New Threading.Thread(AddressOf ConnectionListener)
            thServer.Start()
        Catch ex As Exception
            cLog.WriteEventLog("Dialer-Server (Port " & sDialer_Port & ") konnte nicht gestartet werden. " & ex.Message, EventLogEntryType.Error, 1005)
        End Try
    End Sub

    Private Shared Sub ConnectionListener()
        Try
            server.Start()
        Catch ex As Exception
            cLog.WriteEventLog("Dialer-Server (Port " & sDialer_Port & ") konnte nicht gestartet werden. " & ex.Message, EventLogEntryType.Error, 1005)
            Exit Sub
        End Try

        Do While True
            Try
                ' First connection: the index becomes 1 and each array is resized to 0..1, keeping
                ' earlier entries.
                iStreamRW_Index = iStreamRW_Index + 1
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

    Private Shared Sub ListenAndSend(iIndex As Object)
        Dim sRead As String = ""

        Try
            Do While True
                ' When the client closes the connection ReadLine returns Nothing, the Split below
                ' throws and the loop ends through the Catch.
                sRead = streamr(CInt(iIndex)).ReadLine

                ' Requests: DIAL_DIALER|internal number|dial number|staff location|token and
                ' DIAL_WEB|internal number|dial number|staff location|token.
                Dim sFields() As String = sRead.Split("|"c)
                If sFields(0) = "DIAL_DIALER" And sFields.Length = 5 Then
                    ' A non-numeric staff location becomes 0 through ConvertToLong; the token is
                    ' passed on unchecked.
                    RaiseEvent DialNumber_Dialer(sFields(1), sFields(2), CInt(cDefaultFunctions.ConvertToLong(sFields(3))), sFields(4))

                ElseIf sFields(0) = "DIAL_WEB" And sFields.Length = 5 Then
                    ' Example with unit number 3: a fourth field of 3 and a fifth field equal to a
                    ' non-empty sToken raise the event; with 4 the request is dropped, but the
                    ' connection stays open for the next line.
                    If cDefaultFunctions.ConvertToLong(sFields(3)) = iTAPI_UnitNumber And sToken <> "" And sFields(4) = sToken Then
                        RaiseEvent DialNumber_Web(sFields(1), sFields(2))
                    End If

                Else
                    ' Anything else, including a known keyword with the wrong field count, ends
                    ' the connection.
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
