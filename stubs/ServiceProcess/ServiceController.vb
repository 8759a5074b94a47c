' Stand-in for the Windows service manager (System.ServiceProcess.ServiceController), which these
' machines lack and whose Status throws under Mono. It holds only what the status window calls.
' A service named "selnoTor TAPI" is run by the program "selnoTor_TAPI.exe" (blanks become
' underscores) with one plain argument, as the service mode starts; the service is Running while
' such a process is found in /proc, and Stopped when none is.
Imports System.IO

Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending = 2
        Running = 4
    End Enum

    Public Class ServiceController
        Private ReadOnly sProgram As String
        Private eStatus As ServiceControllerStatus

        Public Sub New(ByVal sServiceName As String)
            sProgram = sServiceName.Replace(" ", "_") & ".exe"
            Refresh()
        End Sub

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Return eStatus
            End Get
        End Property

        Public Sub Refresh()
            eStatus = ServiceControllerStatus.Stopped
            For Each sDir As String In Directory.GetDirectories("/proc")
                Dim sArgs() As String
                Try
                    sArgs = File.ReadAllText(Path.Combine(sDir, "cmdline")).TrimEnd(ChrW(0)).Split(ChrW(0))
                Catch
                    Continue For
                End Try
                For i As Integer = 0 To sArgs.Length - 2
                    If Path.GetFileName(sArgs(i)).Equals(sProgram, StringComparison.OrdinalIgnoreCase) Then
                        If i = sArgs.Length - 2 AndAlso Not sArgs(i + 1).Contains("|") Then eStatus = ServiceControllerStatus.Running
                        Exit For
                    End If
                Next
            Next
        End Sub

        Public Sub Close()
        End Sub
    End Class

End Namespace
