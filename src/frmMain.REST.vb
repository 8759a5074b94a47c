' Loads client settings from an INI file into form fields and the cTAPI class, and exchanges data
' with a REST server over HTTP: connecting and loading the staff list, registering this instance,
' and posting call records and dial errors. REST_Connect has to run before the posts, because it
' adds a trailing "/" to sURL and builds the LoginCredentials they send. Posts are serialized by
' flags: bOnPOST_Call and bOnPOST_DialError hold one slot per line, and single flags cover
' registration and errors without a line. Each wait loop pumps messages with DoEvents and sleeps
' 50 ms between checks, and bOnClose is checked before and after the wait so shutdown abandons
' pending work. Failures go to UpdateLog, or in client mode change the tray icon and fill
' sREST_Error for the error-report menu.
Imports System.Text
Imports System.Threading

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'URL, Benutzer, Passwort

    Private Sub ReadSettings_Client(ByVal sConnector_Port As String)

        Dim sINI As String
        sINI = cSettings.GetAppDataPath() & "TAPI.ini"
        ' Later GetIniItem and WriteIniItem calls read this file, so it is set before any item is
        ' read.
        cSettings.sINI_File = sINI

        Try
            ' An existing INI turns off the startup check of the internal number. A missing file
            ' leaves the flag unchanged, and an exception from the existence check is ignored.
            If IO.File.Exists(sINI) Then
                bTAPI_CheckInternalNumberOnStartup = False
            End If
        Catch

        End Try

        ' Port "0" reads the internal number from section Client. Any other port value reads it
        ' from the section of that name.
        If sConnector_Port = "0" Then
            cTAPI.sInitInternalCallNumber = cSettings.GetIniItem("InternalNumber", "Client")
        Else
            cTAPI.sInitInternalCallNumber = cSettings.GetIniItem("InternalNumber", sConnector_Port)
        End If

        'TAPI_Mode ================================================================================
        '1 Server-Services
        '2 Anrufmonitor
        '3 Server-Services, Fallback Anrufmonitor
        iTAPI_Mode = CInt(cDefaultFunctions.ConvertToLong(cSettings.GetIniItem("TAPI_Mode", "Client")))

        'TAPI_ShutdownBeforeInit ==================================================================
        If cDefaultFunctions.ConvertToLong(cSettings.GetIniItem("TAPI_ShutdownBeforeInit", "Client")) = 1 Then
            bTAPI_ShutdownBeforeInit = True
        Else
            bTAPI_ShutdownBeforeInit = False
        End If
        ' Only this flag is copied into cTAPI. The two register flags below stay on the form and
        ' reach the settings dialog from there.
        cTAPI.bTAPI_ShutdownBeforeInit = bTAPI_ShutdownBeforeInit

        'TAPI_RegisterLines =======================================================================
        If cDefaultFunctions.ConvertToLong(cSettings.GetIniItem("TAPI_RegisterLines", "Client")) = 1 Then
            bTAPI_RegisterLines = True
        Else
            bTAPI_RegisterLines = False
        End If

        'TAPI_RegisterAllLines =======================================================================
        If cDefaultFunctions.ConvertToLong(cSettings.GetIniItem("TAPI_RegisterAllLines", "Client")) = 1 Then
            bTAPI_RegisterAllLines = True
        Else
            bTAPI_RegisterAllLines = False
        End If

        'TAPI_LineFilter ========================================================================
        sTAPI_LineFilter = cSettings.GetIniItem("TAPI_LineFilter", "Client")
        ' Both parts are reset before parsing, so parts from an earlier read do not carry over
        ' when the filter changes or becomes empty.
        sTAPI_LineStartsWith = ""
        sTAPI_LineEndsWith = ""
        If sTAPI_LineFilter <> "" Then
            ' A star inside the filter splits it. For example, "AB*YZ" gives starts-with "AB" and
            ' ends-with "YZ". A filter with no star gives index -1, so both parts stay empty and
            ' only the full filter is passed on.
            If (sTAPI_LineFilter.StartsWith("*") = False) And (sTAPI_LineFilter.EndsWith("*") = False) Then
                Dim iWildcardIndex As Integer
                iWildcardIndex = sTAPI_LineFilter.IndexOf("*")
                If iWildcardIndex > 0 Then
                    sTAPI_LineStartsWith = sTAPI_LineFilter.Substring(0, iWildcardIndex)
                    sTAPI_LineEndsWith = sTAPI_LineFilter.Substring((iWildcardIndex + 1))
                End If
            Else
                'Wildcard am Anfang oder Ende
                If sTAPI_LineFilter.StartsWith("*") Then
                    ' Replace removes every star. So "*12" gives ends-with "12", "12*" gives
                    ' starts-with "12", and "*12*" sets both parts to "12".
                    sTAPI_LineEndsWith = sTAPI_LineFilter.Replace("*", "")
                End If
                If sTAPI_LineFilter.EndsWith("*") Then
                    sTAPI_LineStartsWith = sTAPI_LineFilter.Replace("*", "")
                End If
            End If
        End If
        ' A lone "*" already left both parts empty. Clearing the filter as well makes it behave
        ' like no filter at all.
        If sTAPI_LineFilter = "*" Then
            sTAPI_LineFilter = ""
        End If
        ' All three values are handed to cTAPI in upper case, whatever case the INI holds.
        cTAPI.sTAPI_LineFilter = sTAPI_LineFilter.ToUpper
        cTAPI.sTAPI_LineStartsWith = sTAPI_LineStartsWith.ToUpper
        cTAPI.sTAPI_LineEndsWith = sTAPI_LineEndsWith.ToUpper

        If sConnector_Port = "0" Then
            'Anrufmonitor
            Dim sCallMonitorLocation As String = ""
            Dim iCallMonitorLocationIndex As Integer

            sCallMonitorLocation = cSettings.GetIniItem("CallMonitor_Location", "Client")
            ' The stored form is "left|top", so "120|340" gives Left 120 and Top 340. Without a
            ' "|", the previous coordinates stay. A non-numeric part makes CInt throw, and this
            ' method does not catch that.
            iCallMonitorLocationIndex = sCallMonitorLocation.IndexOf("|")
            If iCallMonitorLocationIndex > -1 Then
                iCallMonitorLocationLeft = CInt(sCallMonitorLocation.Substring(0, iCallMonitorLocationIndex))
                iCallMonitorLocationTop = CInt(sCallMonitorLocation.Substring((iCallMonitorLocationIndex + 1)))
            End If

            ' Only the exact value "1" checks the menu item. Any other value leaves it as it is.
            If cSettings.GetIniItem("CallMonitor_Active", "Client") = "1" Then
                cmAnrufmonitor.Checked = True
                'Anrufmonitor wird nach Start Connect angezeigt
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sends one call record as a form-encoded POST to rest/calls/call. bDisconnected marks the
    ''' call as ended, and the time of this call stands in for the end when CALL_End is still empty.
    ''' </summary>
    Private Sub REST_POST_Call(ByVal Call_Info As cTAPI_Line, Optional ByVal bDisconnected As Boolean = False)
        If bOnClose Then Exit Sub
        Dim bytesToSend() As Byte
        Dim iTime As Integer
        Dim iTL_Index As Integer

        ' The line index picks the flag slot. Posts for different lines can overlap, while posts
        ' for the same line run one after another.
        iTL_Index = Call_Info.TL_Index

        ' The flag is taken in the same step as it is found clear.
        While Not TakeFlag(bOnPOST_Call, iTL_Index)
            Application.DoEvents()
            If TakeFlag(bOnPOST_Call, iTL_Index) Then
                Exit While
            Else
                Thread.Sleep(50)
            End If
        End While

        ' Shutdown may begin during the wait. The slot is released before leaving so it is not
        ' left taken.
        If bOnClose Then bOnPOST_Call(iTL_Index) = False : Exit Sub

        Dim sData As String
        Dim request As System.Net.HttpWebRequest
        Dim sCallNumber, sDate, sTimeFrom, sStaffInternalNumber, sDateTimeFrom, sDateTimeTo As String

        sCallNumber = ""
        sDateTimeFrom = ""
        sDateTimeTo = ""

        ' A number of "?" or a missing begin time means there is nothing to record. The slot is
        ' released and nothing is sent.
        If Call_Info.CALL_Number = "?" Then

            bOnPOST_Call(iTL_Index) = False
            Exit Sub
        End If
        If Call_Info.CALL_Begin = "" Then

            bOnPOST_Call(iTL_Index) = False
            Exit Sub
        End If

        ' Internal numbers are sent unchanged, and external ones go through GetRealCallNumber. An
        ' empty result from either path skips the post.
        Call_Info.CALL_Internal = cTAPI.IsInternalNumber(Call_Info.CALL_Number)
        If Call_Info.CALL_Internal Then
            sCallNumber = Call_Info.CALL_Number
        Else
            sCallNumber = GetRealCallNumber(Call_Info.CALL_Number)
        End If
        If sCallNumber = "" Then

            bOnPOST_Call(iTL_Index) = False
            Exit Sub
        End If
        ' CALL_Begin must contain a space. The part before the first space becomes date_from and
        ' the trimmed rest becomes time_from.
        iTime = Call_Info.CALL_Begin.IndexOf(" ")
        sDate = Call_Info.CALL_Begin.Substring(0, iTime).Trim
        sTimeFrom = Call_Info.CALL_Begin.Substring(iTime).Trim

        Dim sDateTo, sTimeTo, sCurrentDateTime As String

        sDateTimeFrom = "&date_from=" & sDate & "&time_from=" & sTimeFrom

        ' The end comes from CALL_End when it is set. Otherwise it is the current time from cTAPI,
        ' but only for a disconnect. A call still in progress is posted with no date_to or
        ' time_to.
        If Call_Info.CALL_End <> "" Then
            iTime = Call_Info.CALL_End.IndexOf(" ")
            sDateTo = Call_Info.CALL_End.Substring(0, iTime).Trim
            sTimeTo = Call_Info.CALL_End.Substring(iTime).Trim

            sDateTimeTo = "&date_to=" & sDateTo & "&time_to=" & sTimeTo

        Else
            If bDisconnected Then
                sCurrentDateTime = cTAPI.GetCurrentDateTime()
                iTime = sCurrentDateTime.IndexOf(" ")
                sDateTo = sCurrentDateTime.Substring(0, iTime).Trim
                sTimeTo = sCurrentDateTime.Substring(iTime).Trim

                sDateTimeTo = "&date_to=" & sDateTo & "&time_to=" & sTimeTo
            End If
        End If

        ' Client mode reports the logged-in user's original direct dial. Server mode reports the
        ' number stored with the line.
        If bIsClient Then
            sStaffInternalNumber = sInternalCallNumberOriginal_CurrentUser
        Else
            sStaffInternalNumber = Call_Info.sStaffInternalNumberOriginal
        End If

        ' Booleans are concatenated as "True" or "False". The values are joined without escaping,
        ' unlike the message in REST_POST_DialError.
        sData = "dial=" & sStaffInternalNumber
        sData &= "&phone=" & sCallNumber
        sData &= "&active_call=" & Call_Info.CALL_Outgoing
        sData &= "&received=" & Call_Info.CALL_Connected
        sData &= "&disconnected=" & bDisconnected
        sData &= "&staff_location=" & iTAPI_UnitNumber
        sData &= "&is_internal=" & Call_Info.CALL_Internal
        sData &= sDateTimeFrom
        sData &= sDateTimeTo

        ' ASCIIEncoding.UTF8 is the shared UTF-8 encoding reached through the derived class.
        ' ContentLength takes the byte count, which is larger than the string length for non-ASCII
        ' characters.
        bytesToSend = ASCIIEncoding.UTF8.GetBytes(sData)
        request = Nothing
        Try
            request = System.Net.WebRequest.Create(sURL & "rest/calls/call")
            request.Method = "POST"
            request.Credentials = LoginCredentials
            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = bytesToSend.Length

            Dim requestStream = request.GetRequestStream()
            requestStream.Write(bytesToSend, 0, bytesToSend.Length)
            requestStream.Close()

            Dim bGotResponse As Boolean
            Dim response As System.Net.WebResponse = Nothing

            bGotResponse = False
            ' A failure of the first GetResponse is swallowed, and one retry follows after 200 ms.
            ' An exception from the retry reaches the outer Catch and the error handling there.
            Try
                response = request.GetResponse
                bGotResponse = True
            Catch
            End Try
            If bGotResponse = False Then
                Thread.Sleep(200)
                response = request.GetResponse
            End If

            ' Closing the response frees the connection for later requests. Errors while closing
            ' are ignored.
            Try
                response.Close()
            Catch
            End Try

            Try
                ' In client mode, a successful post restores the active icon and strips a trailing
                ' " [..." marker, such as " [ERROR]", from the tray text.
                If bIsClient Then
                    niMain.Icon = New Icon(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("selnoTor.TAPI_Status.TAPI_Active.ico"))
                    Dim sText As String

                    sText = niMain.Text
                    If sText.LastIndexOf(" [") > -1 Then
                        sText = sText.Substring(0, sText.LastIndexOf(" ["))
                        niMain.Text = sText
                    End If
                End If

            Catch
            End Try

        Catch ex As Exception
            ' The error marker is appended only when the text has no " [" yet, so repeated
            ' failures do not stack it. The result is cut to 63 characters before it is assigned
            ' to the tray text.
            If bOnClose Then Exit Sub
            If bIsClient Then
                'Anruf konnte nicht protokolliert werden
                niMain.Icon = New Icon(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("selnoTor.TAPI_Status.TAPI_Error.ico"))
                Dim sText As String

                sText = niMain.Text
                If sText.LastIndexOf(" [") = -1 Then
                    sText = sText & " [ERROR]"
                    If sText.Length > 63 Then
                        sText = sText.Substring(0, 63)
                    End If
                    niMain.Text = sText
                End If

                ' The outer and inner messages are kept in sREST_Error for the error-report
                ' dialog. Invoke runs ShowMenuErrorLog on the form's UI thread.
                If ex IsNot Nothing Then
                    If ex.Message IsNot Nothing Then
                        sREST_Error = ex.Message
                        If ex.InnerException IsNot Nothing Then
                            If ex.InnerException.Message IsNot Nothing Then
                                sREST_Error &= vbCrLf & ex.InnerException.Message
                            End If
                        End If

                        Me.Invoke(New Action(AddressOf ShowMenuErrorLog))
                    End If
                End If
            Else
                ' Server mode logs code 4001 and starts a thread that sends a CALL_ERROR notice of
                ' the form "index|CALL_ERROR|internal number|text".
                UpdateLog("Anruf wurde nicht protokolliert. " & ex.Message, True, True, 4001)

                Dim tSendCallInfo As New Thread(AddressOf cStatusServer.SendCallInfo)
                tSendCallInfo.Start(iTL_Index & "|CALL_ERROR|" & Call_Info.TL_InternalCallNumber & "|" & "  FEHLER: Anruf wurde nicht protokolliert.")
            End If
        End Try

        ' Released on the normal paths so the next post for this line can proceed.
        bOnPOST_Call(iTL_Index) = False
    End Sub

    ''' <summary>
    ''' Makes up to iConnectionAttemptsMax attempts to load rest/staff/all into cTAPI.Staff, and in
    ''' client mode to find the current user. bREST_Error_OnConnect holds the result of the last
    ''' attempt.
    ''' </summary>
    Private Sub REST_Connect()
        Dim sResponse As String

        sResponse = ""

        Dim iRetries As Integer
        For iRetries = 1 To Me.iConnectionAttemptsMax
            If bOnClose Then Exit Sub
            Me.bREST_Error_OnConnect = False

            ' sURL itself is changed, so every later path such as "rest/staff/all" can be appended
            ' directly.
            If sURL.EndsWith("/") = False Then
                sURL &= "/"
            End If

            sREST_Response = ""
            Try
                'http://stackoverflow.com/questions/26776956/ensure-ssl-tls-version-in-net
                Try
                    ' ServicePointManager settings apply to the whole process. Protocol sets are
                    ' tried from the widest to narrower ones; a set the runtime rejects throws,
                    ' and the next one is tried. If all fail, the earlier setting stays.
                    System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12 Or System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Ssl3
                Catch
                    Try
                        'SSLv3, Tls11, Tls
                        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Ssl3 Or System.Net.SecurityProtocolType.Tls11
                    Catch
                        Try
                            'SSLv3, Tls
                            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Ssl3
                        Catch
                        End Try
                    End Try
                End Try

                ' The callback is installed only when the flag is set. RemoteCertValidate checks
                ' the flag again on each call.
                If bDisableCertificateValidation = True Then
                    Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf RemoteCertValidate
                End If

                ' The credential cache is rebuilt on each attempt from sBenutzer and sPasswort,
                ' with Basic authentication registered under sURL plus "rest/auth".
                LoginCredentials = New System.Net.CredentialCache
                LoginCredentials.Add(New Uri(sURL & "rest/auth"), "Basic", New System.Net.NetworkCredential(sBenutzer, sPasswort))

                Dim request As System.Net.HttpWebRequest
                request = System.Net.WebRequest.Create(sURL & "rest/staff/all")
                request.Method = "GET"
                request.Credentials = LoginCredentials
                Application.DoEvents()

                Dim respGet As System.Net.HttpWebResponse
                ' GetResponse throws on HTTP error statuses, so the check below records only
                ' non-OK codes that arrive without an exception.
                respGet = request.GetResponse
                If bIsClient Then
                    'Statuscode speichern
                    sREST_Error = ""
                    Try
                        If respGet.StatusCode <> System.Net.HttpStatusCode.OK Then
                            sREST_Error = CInt(respGet.StatusCode) & " " & respGet.StatusDescription & vbCrLf
                        End If
                    Catch
                    End Try
                End If
                Dim stream As IO.Stream
                stream = respGet.GetResponseStream
                Dim reader As New IO.StreamReader(stream)
                sResponse = reader.ReadToEnd
                reader.Close()
                reader = Nothing
                stream.Close()
                stream = Nothing
                respGet.Close()
                respGet = Nothing
                request.Abort()
                request = Nothing

                Dim iStaff As Integer = 0
                Dim i As Integer

                ' Every row is cleared first, so entries from an earlier connect do not remain.
                ' Rows are then filled by node position, because iStaff counts every child node,
                ' and rows for other locations stay empty.
                For i = 0 To cTAPI.Staff.GetLength(0) - 1
                    cTAPI.Staff(i, 0) = ""
                    cTAPI.Staff(i, 1) = ""
                    cTAPI.Staff(i, 2) = ""
                Next

                ' i is reused below as the character index in the direct-dial loop.
                i = 0

                Dim xNode As Xml.XmlNode
                Dim x As New Xml.XmlDocument
                x.LoadXml(sResponse)

                Dim xNodes As Xml.XmlNodeList
                ' The root element must be "xml", and each child node is one staff entry. If that
                ' root is missing, Item(0) is Nothing and the outer Catch handles the attempt.
                xNodes = x.SelectNodes("/xml")
                For Each xNode In xNodes.Item(0).ChildNodes
                    Try
                        ' A missing staff_location_id, staff_name or direct_dial attribute is
                        ' treated as an incompatible server version. The method logs code 1003 and
                        ' returns at once, with no further attempts.
                        If xNode.Attributes.GetNamedItem("staff_location_id") Is Nothing Then
                            Me.bREST_Error_OnConnect = True

                            UpdateLog(sStatusVersionNotCompatible, True, True, 1003)

                            Exit Sub
                        End If

                        Dim sStaffLocation As String
                        sStaffLocation = cDefaultFunctions.ConvertToString(xNode.Attributes.GetNamedItem("staff_location_id").Value)
                        sStaffLocation = sStaffLocation.Trim
                        ' An empty location counts as unit 0. A non-numeric value makes CInt throw
                        ' into the per-node Catch, which marks the attempt as failed but carries
                        ' on with the next node.
                        If sStaffLocation = "" Then
                            sStaffLocation = "0"
                        End If

                        If CInt(sStaffLocation) = iTAPI_UnitNumber Then
                            'the user is available at this location
                            Dim sStaff As String
                            If xNode.Attributes.GetNamedItem("staff_name") Is Nothing Then
                                Me.bREST_Error_OnConnect = True

                                UpdateLog(sStatusVersionNotCompatible, True, True, 1003)

                                Exit Sub
                            End If
                            sStaff = cDefaultFunctions.ConvertToString(xNode.Attributes.GetNamedItem("staff_name").Value)
                            sStaff = sStaff.Trim
                            cTAPI.Staff(iStaff, 0) = sStaff

                            Dim sStaffInternalNumberOriginal, sStaffInternalNumber As String
                            sStaffInternalNumberOriginal = ""
                            sStaffInternalNumber = ""

                            If xNode.Attributes.GetNamedItem("direct_dial") Is Nothing Then
                                Me.bREST_Error_OnConnect = True

                                UpdateLog(sStatusVersionNotCompatible, True, True, 1003)

                                Exit Sub
                            End If
                            sStaffInternalNumberOriginal = cDefaultFunctions.ConvertToString(xNode.Attributes.GetNamedItem("direct_dial").Value)
                            sStaffInternalNumberOriginal = sStaffInternalNumberOriginal.Trim
                            If sStaffInternalNumberOriginal <> "" Then
                                ' Column 1 keeps only the digits and column 2 keeps the trimmed
                                ' original. For example, "(12) 34" gives "1234".
                                For i = 0 To sStaffInternalNumberOriginal.Length - 1
                                    If IsNumeric(sStaffInternalNumberOriginal.Chars(i)) Then
                                        sStaffInternalNumber &= sStaffInternalNumberOriginal.Chars(i)
                                    End If
                                Next
                            End If
                            cTAPI.Staff(iStaff, 1) = sStaffInternalNumber
                            cTAPI.Staff(iStaff, 2) = sStaffInternalNumberOriginal

                            ' Only in client mode, the node whose "id" equals iStaffID supplies
                            ' the current user's name and numbers. A missing id attribute throws
                            ' into the per-node Catch.
                            If bIsClient Then
                                If CDbl(xNode.Attributes.GetNamedItem("id").Value) = iStaffID Then
                                    Me.sCurrentUser = sStaff
                                    Me.sInternalCallNumber_CurrentUser = sStaffInternalNumber
                                    Me.sInternalCallNumberOriginal_CurrentUser = sStaffInternalNumberOriginal
                                End If
                            End If
                        End If

                        iStaff += 1
                    Catch ex As Exception
                        ' A failing node does not stop the loop. The message is logged only on the
                        ' last attempt, so earlier attempts stay quiet.
                        Me.bREST_Error_OnConnect = True

                        'maybe it is version con-/incompatibility
                        If iRetries = Me.iConnectionAttemptsMax Then
                            UpdateLog("Benutzerdaten konnten nicht ermittelt werden. " & ex.Message, True, True, 1004)
                        End If
                    End Try
                Next
            Catch ex As Exception
                Me.bREST_Error_OnConnect = True

                ' Only the final attempt reports. In client mode, the raw response and the
                ' messages (after any status line stored earlier) go to the error menu; the log
                ' entry with code 1002 is written in every mode.
                If iRetries = Me.iConnectionAttemptsMax Then
                    If bIsClient Then
                        Me.sREST_Response = sResponse
                        If ex IsNot Nothing Then
                            If ex.Message IsNot Nothing Then
                                sREST_Error &= ex.Message

                                If ex.InnerException IsNot Nothing Then
                                    If ex.InnerException.Message IsNot Nothing Then
                                        sREST_Error &= vbCrLf & ex.InnerException.Message
                                    End If
                                End If
                            End If
                        End If

                        Me.Invoke(New Action(AddressOf ShowMenuErrorLog))
                    End If

                    UpdateLog("REST-Verbindung konnte nicht hergestellt werden. " & ex.Message, True, True, 1002)
                End If
            End Try

            ' Waiting and early exit apply only without a GUI. From the second attempt on, server
            ' mode also calls SendConnectToREST, and attempts are 5 s apart. With a GUI, a failed
            ' attempt goes straight into the next one, and success always ends the loop.
            If bREST_Error_OnConnect Then
                If bIsGUI = False Then
                    If bIsClient = False Then
                        If iRetries > 1 Then
                            cStatusServer.SendConnectToREST()
                        End If
                    End If

                    If iRetries = Me.iConnectionAttemptsMax Then
                        Exit Sub
                    Else
                        If bOnClose Then Exit Sub

                        System.Threading.Thread.Sleep(5000)
                    End If
                End If
            Else
                Exit For
            End If
        Next iRetries
    End Sub

    ''' <summary>
    ''' With certificate validation disabled, a certificate error is accepted only for a request to
    ''' the configured server (sURL); every other connection of the process keeps the check.
    ''' </summary>
    Private Function RemoteCertValidate(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        If sslPolicyErrors = Net.Security.SslPolicyErrors.None Then Return True
        ' A sender that is not an HttpWebRequest gives Nothing here, so its certificate error is
        ' rejected.
        Dim oRequest As System.Net.HttpWebRequest = TryCast(sender, System.Net.HttpWebRequest)
        Return bDisableCertificateValidation AndAlso oRequest IsNot Nothing AndAlso oRequest.RequestUri.Host = New Uri(sURL).Host
    End Function

    ''' <summary>
    ''' Posts the unit number, dialer port and IP to rest/tapi/register and stores the token from
    ''' the reply in cDialerServer.sToken. bREST_RegisterServerError holds the outcome.
    ''' </summary>
    Private Sub REST_RegisterServer()
        If bOnClose Then Exit Sub
        While bOnPOST_RegisterServer = True
            Application.DoEvents()
            If bOnPOST_RegisterServer = False Then
                Exit While
            Else
                Thread.Sleep(50)
            End If
        End While

        If bOnClose Then Exit Sub

        bOnPOST_RegisterServer = True

        ' Reset before the request, so a failure from an earlier registration does not remain.
        bREST_RegisterServerError = False

        Dim bytesToSend() As Byte
        Dim sData As String
        Dim requestStream As IO.Stream
        Dim request As System.Net.HttpWebRequest
        Dim response As System.Net.WebResponse

        sData = "staff_location=" & iTAPI_UnitNumber
        sData &= "&port=" & sDialer_Port
        sData &= "&ip=" & sIP_Address

        bytesToSend = ASCIIEncoding.UTF8.GetBytes(sData)

        request = Nothing
        response = Nothing
        requestStream = Nothing

        'Registrierung erfolgt direkt beim Hauptprogramm
        '------------------------------------------------------------------------------------------
        Try
            request = System.Net.WebRequest.Create(sURL & "rest/tapi/register")
            request.Method = "POST"
            request.Credentials = LoginCredentials
            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = bytesToSend.Length

            requestStream = request.GetRequestStream()
            requestStream.Write(bytesToSend, 0, bytesToSend.Length)
            requestStream.Close()

            ' Every failure up to here is logged with code 2000, whatever its cause, and the reply
            ' is then not read.
            response = request.GetResponse

        Catch ex As Exception
            If bOnClose Then Exit Sub

            bREST_RegisterServerError = True

            UpdateLog("TAPI-Server wurde nicht registriert. Ungültiger REST-Benutzer. " & ex.Message, True, True, 2000)
        End Try

        If bREST_RegisterServerError = False Then
            Try
                requestStream = response.GetResponseStream
                Dim reader As New IO.StreamReader(requestStream)
                sData = reader.ReadToEnd
                reader.Close()

                requestStream.Close()

                response.Close()

                Dim xNode As Xml.XmlNode
                Dim x As New Xml.XmlDocument
                x.LoadXml(sData)

                ' The body must have a root "xml" whose inner text is the token. A missing root
                ' logs 2001, and Exit Try skips to the flag reset.
                xNode = x.SelectSingleNode("/xml")
                If xNode Is Nothing Then
                    If bOnClose Then Exit Sub

                    bREST_RegisterServerError = True

                    UpdateLog(sStatusNoRegisterData, True, True, 2001)
                    Exit Try
                End If

                ' The token is stored before its length is checked. A trimmed length other than 16
                ' logs 2002 and sets the error flag, while the value stays in sToken.
                cDialerServer.sToken = cDefaultFunctions.ConvertToString(xNode.InnerText).Trim
                If cDialerServer.sToken.Length <> 16 Then
                    If bOnClose Then Exit Sub

                    bREST_RegisterServerError = True

                    UpdateLog(sStatusInvalidRegisterData, True, True, 2002)
                    Exit Try
                End If

            Catch ex As Exception
                If bOnClose Then Exit Sub

                bREST_RegisterServerError = True

                UpdateLog("Registrierungsdaten konnten nicht ermittelt werden. " & ex.Message, True, True, 2003)
            End Try

        End If

        ' Released so a waiting registration can start.
        bOnPOST_RegisterServer = False

    End Sub

    Private Sub DialError(ByVal iTAPI_Line_Index As Integer, ByVal sInternalCallNumber As String, ByVal sError As String)
        REST_POST_DialError(iTAPI_Line_Index, sInternalCallNumber, sError)
    End Sub

    ''' <summary>
    ''' Posts a dial error to rest/tapi/error. An index of -1 means no TAPI line and uses the single
    ''' NoLine flag; any other index uses that line's slot.
    ''' </summary>
    Private Sub REST_POST_DialError(ByVal iTAPI_Line_Index As Integer, ByVal sInternalCallNumber As String, ByVal sError As String)
        If bOnClose Then Exit Sub
        Dim bytesToSend() As Byte

        Dim sData As String
        Dim request As System.Net.HttpWebRequest
        Dim bGotResponse As Boolean

        If iTAPI_Line_Index <> -1 Then
            'Dial Error Start Event

            While bOnPOST_DialError(iTAPI_Line_Index) = True
                Application.DoEvents()
                If bOnPOST_DialError(iTAPI_Line_Index) = False Then
                    Exit While
                Else
                    Thread.Sleep(50)
                End If
            End While

            If bOnClose Then Exit Sub

            bOnPOST_DialError(iTAPI_Line_Index) = True

        Else
            'NO TAPI LINE
            'Dial Error Start Event

            While bOnPOST_DialError_NoLine = True
                Application.DoEvents()
                If bOnPOST_DialError_NoLine = False Then
                    Exit While
                Else
                    Thread.Sleep(50)
                End If
            End While

            If bOnClose Then Exit Sub

            bOnPOST_DialError_NoLine = True

        End If

        sData = "staff_location=" & iTAPI_UnitNumber
        ' Only the message is escaped. For example, "a b&c" becomes "a%20b%26c", so spaces and "&"
        ' cannot split the form fields.
        sData &= "&message=" & Uri.EscapeDataString(sError)
        sData &= "&direct_dial=" & sInternalCallNumber

        bytesToSend = ASCIIEncoding.UTF8.GetBytes(sData)
        request = Nothing
        Try
            request = System.Net.WebRequest.Create(sURL & "rest/tapi/error")
            request.Method = "POST"
            request.Credentials = LoginCredentials
            request.ContentType = "application/x-www-form-urlencoded"
            request.ContentLength = bytesToSend.Length

            Dim requestStream = request.GetRequestStream()
            requestStream.Write(bytesToSend, 0, bytesToSend.Length)
            requestStream.Close()

            Dim response As System.Net.WebResponse = Nothing

            ' Same single retry as in REST_POST_Call: after a swallowed first failure, a second
            ' GetResponse follows 200 ms later, and its exception goes to the outer Catch.
            bGotResponse = False
            Try
                response = request.GetResponse
                bGotResponse = True
            Catch
            End Try
            If bGotResponse = False Then
                Threading.Thread.Sleep(200)
                response = request.GetResponse
            End If

            Try
                response.Close()
            Catch

            End Try

        Catch ex As Exception
            If bOnClose Then Exit Sub
            ' A failed report is only logged, with code 5000, and is not resent.
            UpdateLog("Fehlerbericht konnte nicht übermittelt werden. " & ex.Message, True, True, 5000)
        End Try

        ' The slot taken above is released, chosen by the same test on the index.
        If iTAPI_Line_Index <> -1 Then
            bOnPOST_DialError(iTAPI_Line_Index) = False
        Else
            bOnPOST_DialError_NoLine = False
        End If
    End Sub

    ''' <summary>
    ''' Hides the form without closing it: it becomes fully transparent, leaves the taskbar and
    ''' takes the tool-window style, and bDoNotClose is set.
    ''' </summary>
    Private Sub HideWindow()
        Me.Opacity = 0
        Me.MinimumSize = New System.Drawing.Size(WindowMinimumWidth, WindowMinimumHeight)
        Me.ShowInTaskbar = False
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.SizableToolWindow

        bDoNotClose = True
    End Sub
End Class
