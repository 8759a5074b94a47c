' Part of the main form: it turns dial strings into digit-only numbers with the configured prefix,
' polls the service until its start-up is done, and reorders the status panel's rows by internal
' number, by line name or back to their original order. The three sort routines share one layout
' rule: each row has a number, a line name and a call-info control, and a row is found by control
' name or by Tag. It also opens the settings dialog and, when the user saves, stops the running
' Init thread before starting a new one.
Imports System.Runtime.InteropServices

Partial Public Class frmMain
  Inherits System.Windows.Forms.Form

  ''' <summary>
  ''' Builds a dialable string. For example, with country code "0049" and prefix "0", "+49 (30)
  ''' 1234" becomes "0049301234", then "301234", then "0301234", then "00301234".
  ''' </summary>
  Private Function PrepareDialNumber(ByVal sDialNumber As String) As String

    Dim sCall As String = sDialNumber
    Dim sCallDial As String = ""
    Dim i As Integer

    ' The "+" is rewritten before the digit filter below, because that filter would otherwise drop
    ' it.
    sCall = sCall.Replace("+", "00")

    For i = 0 To sCall.Length - 1

      ' Spaces, brackets, dashes and letters are dropped, so only the digits 0 to 9 remain.
      If sCall(i) >= "0" And sCall(i) <= "9" Then sCallDial += sCall(i)

    Next

    If sTAPI_CountryCode <> "" Then

      ' The match is made on the digits-only string, so the country code must be written the way
      ' it appears after "+" has become "00".
      If sCallDial.StartsWith(sTAPI_CountryCode) Then

        sCallDial = sCallDial.Substring(sTAPI_CountryCode.Length)

        ' A leading "0" is added only when the rest lacks one, so a number that already starts
        ' with "0" does not get a second one.
        If sCallDial.StartsWith("0") = False Then sCallDial = "0" & sCallDial

      End If

    End If

    sCallDial = sTAPI_Prefix & sCallDial

    Return sCallDial

  End Function

  '***************************************************************************************

  Private Sub tmrCheckServiceInitCompleted_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrCheckServiceInitCompleted.Tick

    ' Once the flag is set, the timer stops itself and no further requests are sent.
    If bServiceInitCompleted = True Then

      tmrCheckServiceInitCompleted.Stop()

      Exit Sub

    End If

    ' A failed write is swallowed, and the next tick sends the request again.
    Try

      If Not streamw Is Nothing Then

        streamw.WriteLine("GET_SERVICE_INIT_COMPLETED")
        streamw.Flush()

      End If

    Catch

    End Try

  End Sub

  Private Sub cmSortedInternalNumber_Click(sender As Object, e As EventArgs) Handles cmSortedInternalNumber.Click

    ' Clicks are ignored while start-up is restoring the menu state.
    If bOnStartupStatus = True Then Exit Sub

    ' The two sort items are kept exclusive: checking one unchecks the other, and unchecking the
    ' active one restores the original order.
    If cmSortedInternalNumber.Checked = True Then

      cmSortedLine.Checked = False
      Sort_InternalNumber()

    Else

      Sort_Clear()

    End If

  End Sub

  Private Sub cmSortedLine_Click(sender As Object, e As EventArgs) Handles cmSortedLine.Click

    If bOnStartupStatus = True Then Exit Sub

    If cmSortedLine.Checked = True Then

      cmSortedInternalNumber.Checked = False
      Sort_LineName()

    Else

      Sort_Clear()

    End If

  End Sub

  ''' <summary>
  ''' Orders rows by internal number, numerically. Numeric keys resolve controls by name, and other
  ''' keys fall back to a Tag search.
  ''' </summary>
  Private Sub Sort_InternalNumber()

    Dim iIndex As Integer
    Dim iMaxHeightLDN As Integer
    Dim iTabIndex As Integer
    Dim iTop As Integer
    Dim sArray() As String
    Dim sKey As String
    Dim sTag As String
    Dim slSort As New SortedList

    ' Focus moves to the tab control before the panel's controls are hidden and moved.
    tabMain.Focus()

    ' With auto-scroll, Top is relative to the visible area, so scrolling back to 0,0 makes iTop =
    ' -1 the real top of the panel.
    panStatus.AutoScrollPosition = New Drawing.Point(0, 0)

    For iIndex = 0 To panStatus.Controls.Count - 1

      sTag = ConvertToString(panStatus.Controls(iIndex).Tag)

      If sTag.StartsWith("INTERNAL_NUMBER") = True Then

        sArray = sTag.Split("|")

        Try

          ' Padding to five digits makes the string keys sort numerically: 7 becomes "00007" and
          ' 123 becomes "00123". A repeated extension gets "|" and its index, like the error rows,
          ' so it sorts beside the first one and is placed by tag.
          If IsNumeric(sArray(1)) = True Then
            ' Die 'normale' Sortierung
            sKey = ConvertToLong(sArray(1)).ToString("0000#")
            If slSort.ContainsKey(sKey) Then sKey &= "|" & iIndex
            slSort.Add(sKey, sArray(1) & "|" & sArray(2))

          Else

            ' A row whose number is "ERROR_" plus digits is padded the same way, so it sorts among
            ' the numbered rows.
            sTag = sArray(1).Replace("ERROR_", "")

            If IsNumeric(sTag) = True Then

              slSort.Add(ConvertToLong(sTag).ToString("0000#|" & iIndex), sArray(1) & "|" & sArray(2))

            Else

              ' An entry that cannot be keyed ends the sort before any control has been moved.
              Exit Sub

            End If

          End If

        Catch ex As Exception

          Exit Sub

        End Try

      End If

      ' Every control is marked with 10000, meaning "not yet placed". The fallback searches below
      ' take only controls that still carry this mark, so a duplicate tag is placed once.
      panStatus.Controls(iIndex).TabIndex = 10000

    Next

    iTop = -1
    ' The panel stays hidden and layout stays suspended until every row has moved, so the panel is
    ' laid out and painted once rather than after each move.
    panStatus.Visible = False

    Me.SuspendLayout()

    For iIndex = 0 To slSort.Count - 1

      sKey = slSort.GetKey(iIndex)

      ' A key that contains "|" is not numeric. "x" then names no control, the lookup returns
      ' Nothing, setting Top throws, and the Catch block places the row by Tag instead.
      If IsNumeric(sKey) = False Then

        sKey = "x"

      Else

        ' Converting the key back to a number removes the padding, so "00007" finds the control
        ' named INTERNAL_NUMBER_7.
        sKey = ConvertToLong(slSort.GetKey(iIndex)).ToString

      End If

      Try

        ' Offsets within a row: the line name sits 1 pixel higher and the call info 4 pixels lower
        ' than the number.
        panStatus.Controls("INTERNAL_NUMBER_" & sKey).Top = iTop
        panStatus.Controls("TAPI_LINE_NAME_" & sKey).Top = (iTop - 1)
        panStatus.Controls("CALL_INFO_" & sKey).Top = (iTop + 4)

        panStatus.Controls("INTERNAL_NUMBER_" & sKey).TabIndex = iTabIndex
        panStatus.Controls("TAPI_LINE_NAME_" & sKey).TabIndex = iTabIndex
        panStatus.Controls("CALL_INFO_" & sKey).TabIndex = iTabIndex

        ' Each row advances by its line-name height minus 1. With a height of 25, rows start at
        ' -1, 23 and 47.
        iTop += (panStatus.Controls("TAPI_LINE_NAME_" & sKey).Height - 1)

      Catch exKey As Exception
        'keinen Schlüssel finden
        sKey = slSort.GetByIndex(iIndex)

        ' INTERNAL_NUMBER
        For i As Integer = 0 To panStatus.Controls.Count - 1

          ' The value stored in the list ("number|name") completes the Tag, so each of the three
          ' searches matches one row.
          If panStatus.Controls(i).Tag = "INTERNAL_NUMBER|" & sKey Then
            If panStatus.Controls(i).TabIndex = 10000 Then
              panStatus.Controls(i).Top = iTop
              panStatus.Controls(i).TabIndex = iTabIndex
              Exit For
            End If
          End If
        Next

        ' TAPI_LINE_NAME
        For i As Integer = 0 To panStatus.Controls.Count - 1

          If panStatus.Controls(i).Tag = "TAPI_LINE_NAME|" & sKey Then
            If panStatus.Controls(i).TabIndex = 10000 Then
              panStatus.Controls(i).Top = (iTop - 1)
              panStatus.Controls(i).TabIndex = iTabIndex
              ' The line-name height is kept so the call-info step can advance iTop. If no
              ' call-info control is found, iTop does not move and the next row overlaps this one.
              iMaxHeightLDN = panStatus.Controls(i).Height
              Exit For
            End If
          End If
        Next

        ' CALL_INFO
        For i As Integer = 0 To panStatus.Controls.Count - 1

          If panStatus.Controls(i).Tag = "CALL_INFO|" & sKey Then
            If panStatus.Controls(i).TabIndex = 10000 Then
              panStatus.Controls(i).Top = (iTop + 4)
              panStatus.Controls(i).TabIndex = iTabIndex
              iTop += (iMaxHeightLDN - 1)
              Exit For
            End If
          End If
        Next

      End Try

      iTabIndex += 1

    Next

    Me.ResumeLayout(True)

    panStatus.Visible = True

  End Sub

  ''' <summary>
  ''' Same layout as Sort_InternalNumber, but keyed by line name. Names are compared as strings, not
  ''' as numbers.
  ''' </summary>
  Private Sub Sort_LineName()

    Dim iIndex As Integer
    Dim iMaxHeightLDN As Integer
    Dim iTabIndex As Integer
    Dim iTop As Integer
    Dim sArray() As String
    Dim sIndexGet As String
    Dim sTag As String
    Dim slSort As New SortedList

    tabMain.Focus()

    panStatus.AutoScrollPosition = New Drawing.Point(0, 0)

    For iIndex = 0 To panStatus.Controls.Count - 1

      sTag = ConvertToString(panStatus.Controls(iIndex).Tag)

      If sTag.StartsWith("INTERNAL_NUMBER") = True Then

        sArray = sTag.Split("|")

        ' Error rows are keyed by the text after "ERROR_" plus "_" and the control index, so
        ' several error rows keep distinct keys.
        If sArray(2).StartsWith("ERROR_") = True Then

          sTag = sArray(2).Replace("ERROR_", "")

          slSort.Add(sTag & "_" & iIndex, sArray(1) & "|" & sArray(2))

        Else

          ' SortedList.Add throws on a duplicate key, so a second row with the same name is added
          ' again with "_" and its index.
          Try
            slSort.Add(sArray(2), sArray(1) & "|" & sArray(2))

          Catch
            slSort.Add(sArray(2) & "_" & iIndex, sArray(1) & "|" & sArray(2))

          End Try

        End If

      End If

      panStatus.Controls(iIndex).TabIndex = 10000

    Next

    iTop = -1
    panStatus.Visible = False

    Me.SuspendLayout()

    For iIndex = 0 To slSort.Count - 1

      sArray = ConvertToString(slSort.GetByIndex(iIndex)).Split("|")
      ' The internal number, the first part of the stored value, names the row's controls. The key
      ' itself is used only for ordering.
      sIndexGet = sArray(0)

      Try

        panStatus.Controls("INTERNAL_NUMBER_" & sIndexGet).Top = iTop
        panStatus.Controls("TAPI_LINE_NAME_" & sIndexGet).Top = (iTop - 1)
        panStatus.Controls("CALL_INFO_" & sIndexGet).Top = (iTop + 4)

        panStatus.Controls("INTERNAL_NUMBER_" & sIndexGet).TabIndex = iTabIndex
        panStatus.Controls("TAPI_LINE_NAME_" & sIndexGet).TabIndex = iTabIndex
        panStatus.Controls("CALL_INFO_" & sIndexGet).TabIndex = iTabIndex

        iTop += (panStatus.Controls("TAPI_LINE_NAME_" & sIndexGet).Height - 1)

      Catch exKey As Exception

        'keinen Schlüssel finden
        sIndexGet = slSort.GetByIndex(iIndex)

        ' INTERNAL_NUMBER
        For i As Integer = 0 To panStatus.Controls.Count - 1

          If panStatus.Controls(i).Tag = "INTERNAL_NUMBER|" & sIndexGet Then
            If panStatus.Controls(i).TabIndex = 10000 Then
              panStatus.Controls(i).Top = iTop
              panStatus.Controls(i).TabIndex = iTabIndex
              Exit For
            End If
          End If
        Next

        ' TAPI_LINE_NAME
        For i As Integer = 0 To panStatus.Controls.Count - 1

          If panStatus.Controls(i).Tag = "TAPI_LINE_NAME|" & sIndexGet Then
            If panStatus.Controls(i).TabIndex = 10000 Then
              panStatus.Controls(i).Top = (iTop - 1)
              panStatus.Controls(i).TabIndex = iTabIndex
              iMaxHeightLDN = panStatus.Controls(i).Height
              Exit For
            End If
          End If
        Next

        ' CALL_INFO
        For i As Integer = 0 To panStatus.Controls.Count - 1

          If panStatus.Controls(i).Tag = "CALL_INFO|" & sIndexGet Then
            If panStatus.Controls(i).TabIndex = 10000 Then
              panStatus.Controls(i).Top = (iTop + 4)
              panStatus.Controls(i).TabIndex = iTabIndex
              iTop += (iMaxHeightLDN - 1)
              Exit For
            End If
          End If
        Next

      End Try

      iTabIndex += 1

    Next

    Me.ResumeLayout(True)

    panStatus.Visible = True

  End Sub

  ''' <summary>
  ''' Restores the original order. Row k uses the controls whose ImageIndex is 3k, 3k+1 and 3k+2,
  ''' for example 3, 4 and 5 for row 1.
  ''' </summary>
  Private Sub Sort_Clear()

    tabMain.Focus()

    panStatus.AutoScrollPosition = New Drawing.Point(0, 0)
    panStatus.Visible = False

    Dim iMaxHeightLDN As Integer
    Dim iTop As Integer
    Dim iIndex As Integer
    Dim i As Integer
    Dim iIndexAdd As Integer
    Dim iTabIndex As Integer

    Me.SuspendLayout()

    iTop = -1

    For iIndex = 0 To iLineCount - 1

      For i = 0 To panStatus.Controls.Count - 1

        ' ImageIndex is resolved at run time through CObj, so every control in the panel must have
        ' that property.
        If CObj(panStatus.Controls(i)).ImageIndex = iIndex + iIndexAdd Then

          panStatus.Controls(i).Top = iTop
          panStatus.Controls(i).TabIndex = iTabIndex

          Exit For

        End If

      Next

      ' iIndexAdd grows by 2 per row, and iIndex by 1, which makes the step 3 per row.
      iIndexAdd += 1

      For i = 0 To panStatus.Controls.Count - 1

        If CObj(panStatus.Controls(i)).ImageIndex = iIndex + iIndexAdd Then

          panStatus.Controls(i).Top = (iTop - 1)
          panStatus.Controls(i).TabIndex = iTabIndex

          iMaxHeightLDN = panStatus.Controls(i).Height

          Exit For

        End If

      Next

      iIndexAdd += 1

      For i = 0 To panStatus.Controls.Count - 1

        If CObj(panStatus.Controls(i)).ImageIndex = iIndex + iIndexAdd Then

          panStatus.Controls(i).Top = (iTop + 4)
          panStatus.Controls(i).TabIndex = iTabIndex

          iTop += (iMaxHeightLDN - 1)

          Exit For

        End If

      Next

      iTabIndex += 1

    Next

    Me.ResumeLayout(True)

    panStatus.Visible = True

  End Sub

  Private Sub cmEinstellungen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmEinstellungen.Click
    OpenSettings(False)
  End Sub

  ''' <summary>
  ''' Builds the settings form by type name in this form's namespace, fills it from current state,
  ''' and applies the result only when the dialog reports it was saved.
  ''' </summary>
  Private Sub OpenSettings(ByVal bFirstUse As Boolean)

    Dim objSettings As Object
    Dim sFrmSettings As String
    Dim sAllNumbers() As String
    Dim iMaxLengthTapiLineName As Integer = 0
    Dim sTAPILineName As String = ""
    ' The static flag stops a second call from opening another dialog and is cleared at the end.
    ' The form is created before this check and disposed when the call leaves there.
    Static bIsActive As Boolean

    sFrmSettings = Me.FindForm.GetType().Namespace & ".frmSettings"
    objSettings = Activator.CreateInstance(System.Type.GetType(sFrmSettings))

    If bIsActive = True Then

      objSettings.Dispose()
      Exit Sub

    Else

      bIsActive = True

    End If

    ' On first use, a 3x3 topmost window is placed under the cursor and clicked, so the
    ' synthesized click falls on a window of this process.
    If bFirstUse = True Then

      Dim objDummy As Object
      Dim sFrmDummy As String

      sFrmDummy = Me.FindForm.GetType().Namespace & ".frmDummy"
      objDummy = Activator.CreateInstance(System.Type.GetType(sFrmDummy))

      objDummy.Left = 0
      objDummy.Top = 0

      objDummy.Show()

      Dim p As New POINT(0, 0)

      GetCursorPos(p)

      MoveWindow(objDummy.Handle, p.X, p.Y, 3, 3, True)

      ' Switching TopMost off and then on applies the topmost z-order again to the window that is
      ' already shown.
      objDummy.TopMost = False
      objDummy.TopMost = True

      ShowWindow(objDummy.Handle, SW_SHOWNORMAL)

      objDummy.BringToFront()
      objDummy.Activate()

      ' Klick:
      '   send a left click
      mouse_event(MouseFlag.LEFTDOWN, 1, 1, 0, 0)
      mouse_event(MouseFlag.LEFTUP, 1, 1, 0, 0)

      objDummy.Dispose()
      objDummy = Nothing

    End If

    ' When there are no lines or reading them fails, the dialog receives Nothing or the names
    ' gathered so far.
    sAllNumbers = Nothing

    Try

      If Not oTAPI Is Nothing Then

        If Not oTAPI.TAPI_Lines Is Nothing Then

          For i As Integer = 0 To oTAPI.TAPI_Lines.GetLength(0) - 1

            sTAPILineName = oTAPI.TAPI_Lines(i, 1)

            If sTAPILineName.StartsWith("ERROR_") = False And sTAPILineName = "" = False Then

              ' The array is indexed by line position, so skipped lines leave Nothing gaps. Names
              ' "A", "ERROR_1" and "B" give {"A", Nothing, "B"}.
              ReDim Preserve sAllNumbers(i)
              sAllNumbers(i) = sTAPILineName

              If iMaxLengthTapiLineName < sTAPILineName.Length Then iMaxLengthTapiLineName = sTAPILineName.Length

            End If

          Next

        End If

      End If

    Catch

    End Try

    objSettings.sAllNumbers = sAllNumbers
    objSettings.sConnector_Port = sConnector_Port
    objSettings.bFirstUse = bFirstUse

    objSettings.iMaxLengthTapiLineName = iMaxLengthTapiLineName

    objSettings.sInternalCallNumber = cTAPI.sInitInternalCallNumber
    objSettings.sStaffName = sCurrentUser
    objSettings.bIsActive = bLoggingClient

    objSettings.iTAPI_Mode = iTAPI_Mode

    objSettings.bTAPI_RegisterLines = bTAPI_RegisterLines
    objSettings.bTAPI_RegisterAllLines = bTAPI_RegisterAllLines

    objSettings.ShowDialog()

    ' bSaved = False -> keine Änderungen oder Nein geklickt
    bSettingsChanged = objSettings.bSaved

    ' bSaved = True changed
    If bSettingsChanged = True Then

      ' SERVICE
      cTAPI.bOnClose = True

      ' bOnClose tells the running Init to end. Waiting for it keeps two Init threads from running
      ' at once.
      If Not thInitMain Is Nothing Then

        ' DoEvents keeps the window pumping messages while the loop waits in 100 ms steps.
        Do While thInitMain.IsAlive

          Application.DoEvents()
          System.Threading.Thread.Sleep(100)

        Loop

      End If

      cTAPI.bOnClose = False
      ' SERVICE

      bInitTAPI_Failed = False
      bInitTAPI_Refreshed = False

      cTAPI.sInitInternalCallNumber = objSettings.sInternalCallNumber

      iTAPI_Mode = objSettings.iTAPI_Mode

      bTAPI_RegisterLines = objSettings.bTAPI_RegisterLines
      bTAPI_RegisterAllLines = objSettings.bTAPI_RegisterAllLines

      ' Init runs again on a new thread with the saved values copied above.
      thInitMain = New System.Threading.Thread(AddressOf Init)
      thInitMain.Start()

    End If

    objSettings.Dispose()
    objSettings = Nothing

    bIsActive = False

  End Sub

  Private Sub RestartClient()

    ' Needs at least one command-line argument. The marker is stripped before it is appended, so
    ' it appears exactly once. The separator is the platform's: under Mono a "\" in the program's
    ' path hides its .config file from the runtime.
    Process.Start(System.Windows.Forms.Application.StartupPath & IO.Path.DirectorySeparatorChar & "telephony.exe", Environment.GetCommandLineArgs()(1).Replace("|RESTART_CLIENT", "") & "|RESTART_CLIENT")

  End Sub

  Private Sub lvwEvents_VisibleChanged(sender As Object, e As EventArgs) Handles lvwEvents.VisibleChanged

    If lvwEvents.Visible = True Then
      ' The last column takes the remaining width. With a width of 500, columns of 100 and 150,
      ' and a 17-pixel scroll bar, it becomes 233.
      lvwEvents.Columns(2).Width = (lvwEvents.Width - lvwEvents.Columns(0).Width - lvwEvents.Columns(1).Width) - SystemInformation.VerticalScrollBarWidth
    End If

  End Sub

  Private Sub lvwInformations_VisibleChanged(sender As Object, e As EventArgs) Handles lvwInformations.VisibleChanged

    If lvwInformations.Visible = True Then
      lvwInformations.Columns(1).Width = (lvwInformations.Width - lvwInformations.Columns(0).Width) - SystemInformation.VerticalScrollBarWidth
    End If

  End Sub


  Private Sub cmAnrufmonitor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmAnrufmonitor.Click

    ' The check mark is toggled here, and the new state is saved right after.
    cmAnrufmonitor.Checked = Not cmAnrufmonitor.Checked

    Dim s As String = cSettings.GetAppDataPath & "TAPI.ini"

    ' The shared settings object is pointed at TAPI.ini, and its error flag is cleared before
    ' writing.
    cSettings.sINI_File = s
    cSettings.bError = False

    If cmAnrufmonitor.Checked = True Then
      cSettings.WriteIniItem("CallMonitor_Active", "1", "Client")
    Else
      cSettings.WriteIniItem("CallMonitor_Active", "0", "Client")
    End If

  End Sub

  Private Sub cmFehlerbericht_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmFehlerbericht.Click

    Dim sError As String

    If bREST_Error_OnConnect = True Then
      sError = sStatusConnectToRESTFailed
    Else
      sError = "Anruf wurde nicht protokolliert." & vbNewLine & vbNewLine & "Überprüfen Sie die Nebenstelle (DW) des Mitarbeiters auf ungültige Zeichen (Modul 'Team')."
    End If

    If MessageBox.Show(Me, sError & vbNewLine & vbNewLine & sREST_Error & vbNewLine & vbNewLine & sDetailBericht, sInformation, MessageBoxButtons.YesNo, MessageBoxIcon.Error) = DialogResult.Yes Then
      ' The copied text contains the REST response rather than the detail report shown in the
      ' dialog. Passing True keeps it on the clipboard after the program exits.
      Clipboard.SetDataObject(sError & vbNewLine & vbNewLine & sREST_Error & vbNewLine & vbNewLine & sREST_Response, True)
    End If

  End Sub

  Private Sub tabMain_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabMain.SelectedIndexChanged

    If Me.tabMain.SelectedIndex <> 0 Then Exit Sub
    ' The log scrolls to its caret only when its text has grown since the last visit to the first
    ' tab.
    If iLogTextLength = Me.txtLog.Text.Length Then Exit Sub

    iLogTextLength = Me.txtLog.Text.Length
    Me.txtLog.ScrollToCaret()

  End Sub

#Region "NATIVE - Functions"

  ''' <summary>
  ''' Sequential layout with two Int32 fields matches the native POINT that GetCursorPos fills.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential)> _
  Public Structure POINT
    Public X As Int32
    Public Y As Int32

    Sub New(X As Int32, Y As Int32)
      Me.X = X
      Me.Y = Y
    End Sub
  End Structure

#End Region

End Class
