Public Class cPers

    ''' <summary>
    ''' 0 germanarch, 1 german/germanch, 2 english, 4 french (StartUp sets it).
    ''' </summary>
    Public Shared LanguageID As Integer = 1

End Class

''' <summary>
''' Image indexes of lblStatusType.
''' </summary>
Public Enum tapiStatusImage
    Automatic = 0
    Busy = 1
End Enum

''' <summary>
''' Event ids passed to Log.
''' </summary>
Public Enum tapiLogType
    Application = 0
End Enum
