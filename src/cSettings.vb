' Keeps program settings in an INI file and finds a shared application-data folder. WriteIniItem
' and GetIniItem call managed versions of the Windows profile-string routines. These read the
' whole file into a list of lines and locate the section and key through FindIniSection and
' FindIniKey. Both public methods need the shared sINI_File to be set first, and a failed write is
' reported only through the shared bError flag. GetAppDataPath asks GetSpecialFolder for the
' common application-data folder, appends a fixed two-level subfolder and, when that subfolder is
' absent, creates it with inheritable access rules.
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Windows

Public Class cSettings

    ''' <summary>
    ''' SHGetFolderPath casts these numbers straight to Environment.SpecialFolder, so changing a
    ''' value changes which folder is returned.
    ''' </summary>
    Public Enum CSIDLS As Integer
        CSIDL_DESKTOP = 0
        CSIDL_INTERNET = 1
        CSIDL_PROGRAMS = 2
        CSIDL_CONTROLS = 3
        CSIDL_PRINTERS = 4
        CSIDL_PERSONAL = 5
        CSIDL_FAVORITES = 6
        CSIDL_STARTUP = 7
        CSIDL_RECENT = 8
        CSIDL_SENDTO = 9
        CSIDL_BITBUCKET = 10
        CSIDL_STARTMENU = 11
        CSIDL_MYMUSIC = 13
        CSIDL_MYVIDEO = 14
        CSIDL_DESKTOPDIRECTORY = 16
        CSIDL_DRIVES = 17
        CSIDL_NETWORK = 18
        CSIDL_NETHOOD = 19
        CSIDL_FONTS = 20
        CSIDL_TEMPLATES = 21
        CSIDL_COMMON_STARTMENU = 22
        CSIDL_COMMON_PROGRAMS = 23
        CSIDL_COMMON_STARTUP = 24
        CSIDL_COMMON_DESKTOPDIRECTORY = 25
        CSIDL_APPDATA = 26
        CSIDL_PRINTHOOD = 27
        CSIDL_LOCAL_APPDATA = 28
        CSIDL_COMMON_FAVORITES = 31
        CSIDL_INTERNET_CACHE = 32
        CSIDL_COOKIES = 33
        CSIDL_HISTORY = 34
        CSIDL_COMMON_APPDATA = 35
        CSIDL_WINDOWS = 36
        CSIDL_SYSTEM = 37
        CSIDL_PROGRAM_FILES = 38
        CSIDL_MYPICTURES = 39
        CSIDL_PROFILE = 40
        CSIDL_SYSTEMX86 = 41
        CSIDL_PROGRAM_FILES_COMMON = 43
        CSIDL_COMMON_TEMPLATES = 45
        CSIDL_COMMON_DOCUMENTS = 46
        CSIDL_COMMON_ADMINTOOLS = 47
        CSIDL_ADMINTOOLS = 48
    End Enum

    ''' <summary>
    ''' These flags sit in the high byte of the folder number, which CSIDL_FLAG_MASK selects so
    ''' SHGetFolderPath can strip them before the cast.
    ''' </summary>
    Private Const CSIDL_FLAG_DONT_VERIFY As Integer = &H4000
    Private Const CSIDL_FLAG_CREATE As Integer = &H8000
    Private Const CSIDL_FLAG_MASK As Integer = &HFF00
    Private Const SHGFP_TYPE_CURRENT As Integer = 0
    Private Const SHGFP_TYPE_DEFAULT As Integer = 1
    ''' <summary>
    ''' Used as the length of the space-filled buffer in GetSpecialFolder.
    ''' </summary>
    Private Const MAX_PATH As Integer = 260
    Private Const S_OK As Integer = 0
    Private Const S_FALSE As Integer = 1
    Private Const E_INVALIDARG As Integer = &H80070057

    ''' <summary>
    ''' Must hold the INI path before WriteIniItem or GetIniItem runs; if the file is missing on
    ''' read, the empty default comes back.
    ''' </summary>
    Public Shared sINI_File As String
    ''' <summary>
    ''' WriteIniItem sets this when a write fails, and nothing in this class resets it.
    ''' </summary>
    Public Shared bError As Boolean


    Private Shared Function SHGetFolderPath(
            hWndOwner As Integer, Folder As Integer, hToken As Integer, Flags As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef strPath As String
    ) As Long
        'Rückgabewerte: SHGFP_TYPE_DEFAULT oder SHGFP_TYPE_CURRENT
        ' Managed body: the CSIDL numbers are those of Environment.SpecialFolder.
        Dim sFolder As String = Environment.GetFolderPath(CType(Folder And Not CSIDL_FLAG_MASK, Environment.SpecialFolder))
        ' Environment.GetFolderPath gives an empty string for a folder with no path on this
        ' system, which is reported as an invalid argument.
        If sFolder = "" Then Return E_INVALIDARG
        ' Creating the folder before the existence check lets the create flag satisfy the verify
        ' step.
        If (Folder And CSIDL_FLAG_CREATE) <> 0 Then IO.Directory.CreateDirectory(sFolder)
        ' Example: GetAppDataPath passes 35 Or &H8000 without the don't-verify bit; masking with
        ' Not &HFF00 leaves 35, the folder is created, then the existence check passes.
        If (Folder And CSIDL_FLAG_DONT_VERIFY) = 0 And Not IO.Directory.Exists(sFolder) Then Return E_INVALIDARG
        ' The trailing null marks where GetSpecialFolder cuts the space-padded result.
        strPath = sFolder & vbNullChar
        Return S_OK
    End Function


#Region "IniFile Methoden"
    Private Shared Function WritePrivateProfileString(
        <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpAppName As String,
        <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpKeyName As String,
        <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpString As String,
        <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFileName As String
    ) As Integer
        ' Managed body: sets the key in its section (names case-insensitive), adding the file,
        ' the section or the key when missing. Returns 1 on success.
        Dim oLines As New List(Of String)
        If IO.File.Exists(lpFileName) Then oLines.AddRange(IO.File.ReadAllLines(lpFileName))
        Dim iSection As Integer = FindIniSection(oLines, lpAppName)
        ' When the section is missing, a new header and the key are appended at the end of the
        ' file.
        If iSection = -1 Then
            oLines.Add("[" & lpAppName & "]")
            oLines.Add(lpKeyName & "=" & lpString)
        Else
            Dim iKey As Integer = FindIniKey(oLines, iSection, lpKeyName)
            If iKey > -1 Then
                ' The whole line is replaced, so spacing around the original "=" is lost.
                oLines(iKey) = lpKeyName & "=" & lpString
            Else
                ' Scans forward to the next section header, so a new key lands at the end of its
                ' section. Example: with [Server], Host=a, [Other], a new key is inserted at index
                ' 2, before [Other]; blank lines at the section end stay above it.
                Dim iInsert As Integer = iSection + 1
                Do While iInsert < oLines.Count AndAlso Not oLines(iInsert).Trim.StartsWith("[")
                    iInsert += 1
                Loop
                oLines.Insert(iInsert, lpKeyName & "=" & lpString)
            End If
        End If
        ' The file is rewritten in full, and any write exception becomes a 0 return, which
        ' WriteIniItem turns into bError.
        Try
            IO.File.WriteAllLines(lpFileName, oLines)
            Return 1
        Catch
            Return 0
        End Try
    End Function

    Private Shared Function GetPrivateProfileString(
        <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpAppName As String,
        <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpKeyName As String,
        <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpDefault As String,
        <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpReturnedString As String,
        ByVal nSize As Integer,
        <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFileName As String
    ) As Integer
        ' Managed body: copies the value of the key (or the default) into the buffer, at most
        ' nSize - 1 characters, and returns the number copied.
        Dim sValue As String = lpDefault
        If IO.File.Exists(lpFileName) Then
            Dim oLines As New List(Of String)(IO.File.ReadAllLines(lpFileName))
            Dim iKey As Integer = FindIniKey(oLines, FindIniSection(oLines, lpAppName), lpKeyName)
            ' Everything after the first "=" is the value, trimmed, so values may themselves
            ' contain "=".
            If iKey > -1 Then sValue = oLines(iKey).Substring(oLines(iKey).IndexOf("=") + 1).Trim
        End If
        ' Leaves room for a terminator as the Windows routine does. Example: nSize 256 allows at
        ' most 255 characters.
        If sValue.Length > nSize - 1 Then sValue = sValue.Substring(0, nSize - 1)
        ' Overwrites only the start of the caller's buffer and keeps its remaining padding, so the
        ' caller must cut at the returned length.
        lpReturnedString = sValue & lpReturnedString.Substring(Math.Min(sValue.Length, lpReturnedString.Length))
        Return sValue.Length
    End Function

    Private Shared Function FindIniSection(oLines As List(Of String), sSection As String) As Integer
        For i As Integer = 0 To oLines.Count - 1
            ' Header lines match after trimming and without regard to case; with duplicate
            ' sections, the first one wins.
            If String.Equals(oLines(i).Trim, "[" & sSection & "]", StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    Private Shared Function FindIniKey(oLines As List(Of String), iSection As Integer, sKey As String) As Integer
        ' A missing section (-1) means no key can be found, which makes GetPrivateProfileString
        ' fall back to the default.
        If iSection = -1 Then Return -1
        For i As Integer = iSection + 1 To oLines.Count - 1
            Dim sLine As String = oLines(i).Trim
            ' The search ends at the next header, so keys of later sections are never matched.
            If sLine.StartsWith("[") Then Exit For
            ' A line needs a key name before "="; lines starting with "=" are skipped. The first
            ' matching key wins when duplicates exist.
            If sLine.IndexOf("=") > 0 AndAlso String.Equals(sLine.Substring(0, sLine.IndexOf("=")).Trim, sKey, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Funktion steuert das Schreiben der Einstellungen in eine Ini Datei
    ''' </summary>
    Public Shared Sub WriteIniItem(sKey As String, sValue As String, Optional sSection As String = "Server")
        Dim i As Integer
        ' Section and key are passed ByRef because of the VBByRefStr marshalling on the helper's
        ' parameters.
        i = WritePrivateProfileString(sSection, sKey, sValue, sINI_File)
        If i <> 1 Then
            bError = True
        End If
    End Sub

    ''' <summary>
    ''' Die Funktion steuert das Lesen von Einstellungen aus einer Ini Datei
    ''' </summary>
    Public Shared Function GetIniItem(sKey As String, Optional sSection As String = "Server") As String
        Dim sSetting As String
        Dim i As Integer
        Dim sDefault As String
        ' The 256-space buffer and the size 256 limit values to 255 characters.
        sSetting = Space(256)
        sDefault = ""
        i = GetPrivateProfileString(sSection, sKey, sDefault, sSetting, 256, sINI_File)
        ' Example: for value "abc" the buffer becomes "abc" plus 253 spaces and i is 3, so only
        ' "abc" is kept.
        sSetting = sSetting.Substring(0, i)
        Return sSetting.Trim
    End Function

#End Region

    ''' <summary>
    ''' Die Funktion sucht den Pfad zum Anwendungsdaten Ordner
    ''' </summary>
    Public Shared Function GetAppDataPath() As String
        Dim sReturnAppDataPath As String = ""
        Dim sAppDataPath As String = Application.StartupPath.ToLower
        Dim sSubStr As String

        'Startup Pfad verkürzen
        Do While sAppDataPath.EndsWith("\")
            sAppDataPath = sAppDataPath.Remove(sAppDataPath.Length - 1, 1)
        Loop

        sSubStr = "TAPI"
        Try
            ' Create and Verify are both True, so the folder is created if needed and must exist
            ' afterwards; any exception thrown on the way becomes an empty string here.
            sReturnAppDataPath = GetSpecialFolder(CSIDLS.CSIDL_COMMON_APPDATA, True, True)
        Catch
            sReturnAppDataPath = ""
        End Try
        If sReturnAppDataPath = "" Then
            Return ""
        End If
        ' The fixed subfolder is appended with a trailing backslash, so callers can add file names
        ' directly.
        sReturnAppDataPath += "\selnoTor software GmbH\" & sSubStr & "\"
        ' An existing folder is returned as is, and its access rules are not changed.
        If Not IO.Directory.Exists(sReturnAppDataPath) Then
            Try
                Dim Security As New DirectorySecurity()

                '' Buildin User, also Menschen die als Users Mitglied sind, dürfen alles
                Dim User As New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)
                ' Each of the three rules grants the same set of rights. ContainerInherit and
                ' ObjectInherit pass them to the subfolders and files created later.
                Dim Rights As New FileSystemAccessRule(User, _
                                                       FileSystemRights.ReadData Or _
                                                       FileSystemRights.WriteData Or _
                                                       FileSystemRights.AppendData Or _
                                                       FileSystemRights.ReadExtendedAttributes Or _
                                                       FileSystemRights.WriteExtendedAttributes Or _
                                                       FileSystemRights.ExecuteFile Or _
                                                       FileSystemRights.ReadAttributes Or _
                                                       FileSystemRights.WriteAttributes Or _
                                                       FileSystemRights.Delete Or _
                                                       FileSystemRights.ReadPermissions Or _
                                                       FileSystemRights.Synchronize, _
                                                       (InheritanceFlags.ContainerInherit Or _
                                                       InheritanceFlags.ObjectInherit), _
                                                       PropagationFlags.None, AccessControlType.Allow)

                '' wir fügen unsere Rechteregel hinzu  
                Security.AddAccessRule(Rights)

                '' nun die gleichen Rechte für die Administratoren
                User = New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing)
                Rights = New FileSystemAccessRule(User, _
                                                 FileSystemRights.ReadData Or _
                                                 FileSystemRights.WriteData Or _
                                                 FileSystemRights.AppendData Or _
                                                 FileSystemRights.ReadExtendedAttributes Or _
                                                 FileSystemRights.WriteExtendedAttributes Or _
                                                 FileSystemRights.ExecuteFile Or _
                                                 FileSystemRights.ReadAttributes Or _
                                                 FileSystemRights.WriteAttributes Or _
                                                 FileSystemRights.Delete Or _
                                                 FileSystemRights.ReadPermissions Or _
                                                 FileSystemRights.Synchronize, _
                                                 (InheritanceFlags.ContainerInherit Or _
                                                 InheritanceFlags.ObjectInherit), _
                                                 PropagationFlags.None, AccessControlType.Allow)

                'Wir fügen unsere Rechteregel hinzu  
                Security.AddAccessRule(Rights)

                'nun die gleichen Rechte für SYSTEM
                User = New SecurityIdentifier(WellKnownSidType.LocalSystemSid, Nothing)
                Rights = New FileSystemAccessRule(User, _
                                                 FileSystemRights.ReadData Or _
                                                 FileSystemRights.WriteData Or _
                                                 FileSystemRights.AppendData Or _
                                                 FileSystemRights.ReadExtendedAttributes Or _
                                                 FileSystemRights.WriteExtendedAttributes Or _
                                                 FileSystemRights.ExecuteFile Or _
                                                 FileSystemRights.ReadAttributes Or _
                                                 FileSystemRights.WriteAttributes Or _
                                                 FileSystemRights.Delete Or _
                                                 FileSystemRights.ReadPermissions Or _
                                                 FileSystemRights.Synchronize, _
                                                 (InheritanceFlags.ContainerInherit Or _
                                                 InheritanceFlags.ObjectInherit), _
                                                 PropagationFlags.None, AccessControlType.Allow)

                'Wir fügen unsere Rechteregel hinzu  
                Security.AddAccessRule(Rights)

                'Verzeichnis anlegen
                IO.Directory.CreateDirectory(sReturnAppDataPath, Security)
                Return sReturnAppDataPath
            Catch ex As Exception
                ' A failed creation is shown to the user and reported to the caller only as an
                ' empty string.
                MessageBox.Show(ex.Message)
                Return ""
            End Try
        Else
            Return sReturnAppDataPath
        End If
    End Function

    ''' <summary>
    ''' Funktion steuert den Zugriff auf einen Pfad. Bei nicht Existieren kann der Pfad angelegt werden
    ''' </summary>
    Public Shared Function GetSpecialFolder(CSIDL As CSIDLS, Optional ByVal Create As Boolean = False, Optional ByVal Verify As Boolean = False) As String
        Dim RetVal As Long
        Dim Path As String
        Dim FolderID As Integer

        ' Filled with spaces so there is a fixed-length buffer for SHGetFolderPath to write into.
        Path = Space(MAX_PATH)

        FolderID = CSIDL
        If Create Then FolderID = FolderID Or CSIDL_FLAG_CREATE
        ' Without Verify, the don't-verify flag skips the existence check, so a path can come back
        ' for a folder that is not there yet.
        If Not Verify Then FolderID = FolderID Or CSIDL_FLAG_DONT_VERIFY

        RetVal = SHGetFolderPath(0, FolderID, 0, 0, Path)
        Path = Path.Trim()
        ' Keeps only the text before the null that SHGetFolderPath appends after the path.
        Return Left(Path, InStr(1, Path, vbNullChar) - 1)
    End Function

End Class
