''' <summary>
''' Holds the state of one line and its current call: identity and handle, registration, dial and
''' disconnect flags, and the call's number, direction, timestamps and IDs, with _TMP and _Last
''' fields beside some values. Clone makes a shallow copy; all fields are values or strings, so the
''' copy changes independently.
''' </summary>
Public Class cTAPI_Line
    Public TL_Index As Integer
    Public TL_Name As String
    Public TL_InternalCallNumber As String
    Public TL_RegisteredEvent As Integer
    Public TL_OnRegisterEvent As Boolean
    Public TL_OnDisconnect As Boolean
    Public TL_OnDial As Boolean
    Public TL_Handle As IntPtr
    Public TL_Request As Long
    Public CALL_Active As Boolean
    Public CALL_Number As String
    Public CALL_Number_TMP As String
    Public CALL_Internal As Boolean
    Public CALL_Outgoing As Boolean
    Public CALL_Outgoing_TMP As Boolean
    Public CALL_Connected As Boolean
    Public CALL_Begin As String
    Public CALL_Begin_Timestamp As String
    Public CALL_Begin_Timestamp_Last As String
    Public CALL_End As String
    Public CALL_ID As Long
    Public CALL_ID_TMP As Long
    Public CALL_Info_Last As String
    Public CALL_Handle_Last As IntPtr
    Public StaffName As String
    Public sStaffInternalNumberOriginal As String

    Public Function Clone() As cTAPI_Line
        Return DirectCast(MemberwiseClone(), cTAPI_Line)
    End Function
End Class
