Imports System.IO

Public Class cLog

    Public Const sEventLogName As String = "selnoTor-TAPI"
    Public Const sEventLogSource As String = "selnoTor TAPI"

    Public Shared bIsGUI As Boolean
    Public Shared bUseLog As Boolean

    ''' <summary>
    ''' Creates the event source and its log "selnoTor-TAPI" when they do not exist yet.
    ''' </summary>
    Public Shared Sub InitEventLog()
        Try
            If Not EventLog.SourceExists(sEventLogSource) Then
                EventLog.CreateEventSource(sEventLogSource, sEventLogName)
            End If
        Catch
        End Try
    End Sub

    Public Shared Sub WriteEventLog(ByVal sText As String, ByVal oType As EventLogEntryType, ByVal iEventID As Integer)
        Try
            InitEventLog()
            EventLog.WriteEntry(sEventLogSource, sText, oType, iEventID)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Appends one time-stamped line per call to "TAPI_Log.txt" in the app-data folder.
    ''' </summary>
    Public Shared Sub WriteLogToFile(ByVal sText As String)
        Try
            File.AppendAllText(cSettings.GetAppDataPath() & "TAPI_Log.txt", "[" & Now.ToString("dd.MM.yyyy HH:mm:ss") & "]  " & sText & Environment.NewLine)
        Catch
        End Try
    End Sub

End Class
