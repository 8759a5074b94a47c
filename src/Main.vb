Module Main

  Public Const sAppTitle As String = "selnoTor TAPI-Status"

  <STAThread()> _
  Public Sub UtStr_Main()

    System.Windows.Forms.Application.EnableVisualStyles()

    ' Ends at once when CloseProcess returns True, before any form is created.
    If cDefaultFunctions.CloseProcess("norviTix.exe", True) = True Then End

    Dim frmMain As New selnoTor.TAPI_Status.frmMain

    frmMain.ShowDialog()
    frmMain.Dispose()

    System.Windows.Forms.Application.Exit()

    End

  End Sub

End Module
