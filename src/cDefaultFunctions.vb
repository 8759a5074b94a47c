Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text

Public Class cDefaultFunctions

    ''' <summary>
    ''' FormClosing and WndProc compare the window title with this character: a title set to it
    ''' by another process means "close without asking".
    ''' </summary>
    Public Shared sWindowsTextCharToCheck As String = ""

    ''' <summary>
    ''' Looks for running processes named sProcessName (".exe" may be given). With bCheckOnly the
    ''' processes are left running and True means "one is running, do not start"; otherwise they
    ''' are closed and True means at least one was closed. The current process is never counted.
    ''' </summary>
    Public Shared Function CloseProcess(ByVal sProcessName As String, ByVal bCheckOnly As Boolean) As Boolean
        Dim bFound As Boolean = False
        Dim iOwnID As Integer = Process.GetCurrentProcess().Id
        Try
            For Each p As Process In Process.GetProcessesByName(Path.GetFileNameWithoutExtension(sProcessName))
                If p.Id <> iOwnID Then
                    bFound = True
                    If Not bCheckOnly Then
                        Try
                            p.Kill()
                        Catch
                        End Try
                    End If
                End If
            Next
        Catch
        End Try
        Return bFound
    End Function

    ''' <summary>
    ''' Sets bFlags(i) and returns True when it was clear. The test and the set are one step, so of
    ''' two threads waiting for the same flag only one takes it.
    ''' </summary>
    Public Shared Function TakeFlag(ByVal bFlags() As Boolean, ByVal i As Integer) As Boolean
        SyncLock bFlags
            If bFlags(i) Then Return False
            bFlags(i) = True
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Nothing, empty or non-numeric values give 0; "12" gives 12.
    ''' </summary>
    Public Shared Function ConvertToLong(ByVal oValue As Object) As Long
        Try
            If oValue Is Nothing OrElse IsDBNull(oValue) Then Return 0
            If Not IsNumeric(oValue) Then Return 0
            Return CLng(oValue)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Nothing and DBNull give "".
    ''' </summary>
    Public Shared Function ConvertToString(ByVal oValue As Object) As String
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return ""
        Return CStr(oValue)
    End Function

    ''' <summary>
    ''' Decrypts a value stored in TAPI.ini: Base64 of a 16-byte IV followed by the AES-CBC cipher
    ''' text, the key being the SHA-256 hash of sKey. A value that is not in that form comes back
    ''' as "".
    ''' </summary>
    Public Shared Function DCP(ByVal sText As String, ByVal sKey As String) As String
        Try
            If sText = "" Then Return ""
            Dim bData() As Byte = Convert.FromBase64String(sText)
            Using oAes As Aes = Aes.Create()
                oAes.Key = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(sKey))
                Dim bIV(15) As Byte
                Array.Copy(bData, bIV, 16)
                oAes.IV = bIV
                Dim bPlain() As Byte = oAes.CreateDecryptor().TransformFinalBlock(bData, 16, bData.Length - 16)
                Return Encoding.UTF8.GetString(bPlain)
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The program's version as "major.minor.build".
    ''' </summary>
    Public Shared Function GetVersion() As String
        Dim v As Version = Assembly.GetExecutingAssembly().GetName().Version
        Return v.Major & "." & v.Minor & "." & v.Build
    End Function

End Class
