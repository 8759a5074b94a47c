Module Main

  Public Const sAppTitle As String = "selnoTor TAPI-Status"

  <STAThread()> _
  Public Sub Main()

    System.Windows.Forms.Application.EnableVisualStyles()

    ' Ends at once when CloseProcess returns True, before any form is created.
    If cDefaultFunctions.CloseProcess("norviTix.exe", True) = True Then End

    Dim frmMain As New selnoTor.TAPI_Status.frmMain
    SetMode(frmMain, Environment.GetCommandLineArgs())

    frmMain.ShowDialog()
    frmMain.Dispose()

    System.Windows.Forms.Application.Exit()

    End

  End Sub

  ''' <summary>
  ''' No argument: status window; the client's pipe-separated argument: client; any other
  ''' argument (e.g. "service"): the TAPI service. The client also sets bIsService, since StartUp
  ''' treats every instance without it as the status window.
  ''' </summary>
  Public Sub SetMode(ByVal frm As frmMain, ByVal sArgs() As String)
    If sArgs.Length < 2 Then Exit Sub
    frm.bIsClient = sArgs(1).Contains("|")
    frm.bIsService = True
  End Sub

End Module
