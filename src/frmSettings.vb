''' <summary>
''' The client's settings dialog: own extension, TAPI mode and the two register options. Save
''' writes them to TAPI.ini where ReadSettings_Client reads them and sets bSaved; Cancel, or a save
''' without a change, leaves bSaved False. On first use a save stores what the dialog shows.
''' </summary>
Public Class frmSettings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' One entry per line; Nothing marks a skipped line and is left out of the list.
    ''' </summary>
    Public sAllNumbers() As String
    ''' <summary>
    ''' "0" saves the extension under section Client; any other value is used as the section name
    ''' instead.
    ''' </summary>
    Public sConnector_Port As String = "0"
    Public bFirstUse As Boolean
    Public iMaxLengthTapiLineName As Integer
    Public sInternalCallNumber As String = ""
    Public sStaffName As String = ""
    Public bIsActive As Boolean
    ''' <summary>
    ''' 1 Server-Services, 2 Anrufmonitor, 3 Server-Services with Anrufmonitor fallback.
    ''' </summary>
    Public iTAPI_Mode As Integer
    Public bTAPI_RegisterLines As Boolean
    Public bTAPI_RegisterAllLines As Boolean
    ''' <summary>
    ''' Set True only after the values were written.
    ''' </summary>
    Public bSaved As Boolean

    Private components As System.ComponentModel.IContainer
    Friend WithEvents lblStaffName As System.Windows.Forms.Label
    Friend WithEvents lblInternalNumber As System.Windows.Forms.Label
    Friend WithEvents cboInternalNumber As System.Windows.Forms.ComboBox
    Friend WithEvents lblTAPI_Mode As System.Windows.Forms.Label
    Friend WithEvents cboTAPI_Mode As System.Windows.Forms.ComboBox
    Friend WithEvents chkRegisterLines As System.Windows.Forms.CheckBox
    Friend WithEvents chkRegisterAllLines As System.Windows.Forms.CheckBox
    Friend WithEvents butSave As System.Windows.Forms.Button
    Friend WithEvents butCancel As System.Windows.Forms.Button

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.lblStaffName = New System.Windows.Forms.Label()
        Me.lblInternalNumber = New System.Windows.Forms.Label()
        Me.cboInternalNumber = New System.Windows.Forms.ComboBox()
        Me.lblTAPI_Mode = New System.Windows.Forms.Label()
        Me.cboTAPI_Mode = New System.Windows.Forms.ComboBox()
        Me.chkRegisterLines = New System.Windows.Forms.CheckBox()
        Me.chkRegisterAllLines = New System.Windows.Forms.CheckBox()
        Me.butSave = New System.Windows.Forms.Button()
        Me.butCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblStaffName
        '
        Me.lblStaffName.Location = New System.Drawing.Point(12, 12)
        Me.lblStaffName.Name = "lblStaffName"
        Me.lblStaffName.Size = New System.Drawing.Size(300, 18)
        '
        'lblInternalNumber
        '
        Me.lblInternalNumber.Location = New System.Drawing.Point(12, 40)
        Me.lblInternalNumber.Name = "lblInternalNumber"
        Me.lblInternalNumber.Size = New System.Drawing.Size(100, 18)
        Me.lblInternalNumber.Text = "Nebenstelle"
        '
        'cboInternalNumber
        '
        Me.cboInternalNumber.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboInternalNumber.Location = New System.Drawing.Point(120, 37)
        Me.cboInternalNumber.Name = "cboInternalNumber"
        Me.cboInternalNumber.Size = New System.Drawing.Size(192, 21)
        '
        'lblTAPI_Mode
        '
        Me.lblTAPI_Mode.Location = New System.Drawing.Point(12, 70)
        Me.lblTAPI_Mode.Name = "lblTAPI_Mode"
        Me.lblTAPI_Mode.Size = New System.Drawing.Size(100, 18)
        Me.lblTAPI_Mode.Text = "TAPI-Modus"
        '
        'cboTAPI_Mode
        '
        Me.cboTAPI_Mode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTAPI_Mode.Items.AddRange(New Object() {"Server-Services", "Anrufmonitor", "Server-Services, Fallback Anrufmonitor"})
        Me.cboTAPI_Mode.Location = New System.Drawing.Point(120, 67)
        Me.cboTAPI_Mode.Name = "cboTAPI_Mode"
        Me.cboTAPI_Mode.Size = New System.Drawing.Size(192, 21)
        '
        'chkRegisterLines
        '
        Me.chkRegisterLines.Location = New System.Drawing.Point(12, 98)
        Me.chkRegisterLines.Name = "chkRegisterLines"
        Me.chkRegisterLines.Size = New System.Drawing.Size(300, 20)
        Me.chkRegisterLines.Text = "TAPI-Lines registrieren"
        '
        'chkRegisterAllLines
        '
        Me.chkRegisterAllLines.Location = New System.Drawing.Point(12, 122)
        Me.chkRegisterAllLines.Name = "chkRegisterAllLines"
        Me.chkRegisterAllLines.Size = New System.Drawing.Size(300, 20)
        Me.chkRegisterAllLines.Text = "Alle TAPI-Lines registrieren"
        '
        'butSave
        '
        Me.butSave.Location = New System.Drawing.Point(132, 154)
        Me.butSave.Name = "butSave"
        Me.butSave.Size = New System.Drawing.Size(88, 24)
        Me.butSave.Text = "Speichern"
        '
        'butCancel
        '
        Me.butCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.butCancel.Location = New System.Drawing.Point(224, 154)
        Me.butCancel.Name = "butCancel"
        Me.butCancel.Size = New System.Drawing.Size(88, 24)
        Me.butCancel.Text = "Abbrechen"
        '
        'frmSettings
        '
        Me.AcceptButton = Me.butSave
        Me.CancelButton = Me.butCancel
        Me.ClientSize = New System.Drawing.Size(324, 190)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblStaffName, Me.lblInternalNumber, Me.cboInternalNumber, Me.lblTAPI_Mode, Me.cboTAPI_Mode, Me.chkRegisterLines, Me.chkRegisterAllLines, Me.butSave, Me.butCancel})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.TopMost = True
        Me.Name = "frmSettings"
        Me.Text = "Einstellungen"
        Me.ResumeLayout(False)
    End Sub

    Private Sub frmSettings_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        lblStaffName.Text = sStaffName
        ' sAllNumbers holds Nothing where a line was skipped.
        If sAllNumbers IsNot Nothing Then
            For Each sNumber As String In sAllNumbers
                If sNumber IsNot Nothing Then cboInternalNumber.Items.Add(sNumber)
            Next
        End If
        ' If the stored extension is not in the list, the drop-down list stays without a selection
        ' and Save keeps the stored extension.
        cboInternalNumber.SelectedItem = sInternalCallNumber
        ' A mode outside 1..3 leaves the combo empty, and Save then keeps iTAPI_Mode.
        If iTAPI_Mode >= 1 And iTAPI_Mode <= 3 Then cboTAPI_Mode.SelectedIndex = iTAPI_Mode - 1
        chkRegisterLines.Checked = bTAPI_RegisterLines
        chkRegisterAllLines.Checked = bTAPI_RegisterAllLines
    End Sub

    Private Sub butSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles butSave.Click
        Dim sNewNumber As String = cDefaultFunctions.ConvertToString(cboInternalNumber.SelectedItem)
        If sNewNumber = "" Then sNewNumber = sInternalCallNumber
        Dim iNewMode As Integer = If(cboTAPI_Mode.SelectedIndex < 0, iTAPI_Mode, cboTAPI_Mode.SelectedIndex + 1)

        ' Any single change writes all four values; toggling only chkRegisterLines also rewrites
        ' the extension and the mode.
        If bFirstUse Or sNewNumber <> sInternalCallNumber Or iNewMode <> iTAPI_Mode Or chkRegisterLines.Checked <> bTAPI_RegisterLines Or chkRegisterAllLines.Checked <> bTAPI_RegisterAllLines Then
            sInternalCallNumber = sNewNumber
            iTAPI_Mode = iNewMode
            bTAPI_RegisterLines = chkRegisterLines.Checked
            bTAPI_RegisterAllLines = chkRegisterAllLines.Checked

            cSettings.sINI_File = cSettings.GetAppDataPath & "TAPI.ini"
            cSettings.bError = False
            If sConnector_Port = "0" Then
                cSettings.WriteIniItem("InternalNumber", sInternalCallNumber, "Client")
            Else
                cSettings.WriteIniItem("InternalNumber", sInternalCallNumber, sConnector_Port)
            End If
            ' Mode and options always go to section Client, whatever the connector port.
            cSettings.WriteIniItem("TAPI_Mode", CStr(iTAPI_Mode), "Client")
            cSettings.WriteIniItem("TAPI_RegisterLines", If(bTAPI_RegisterLines, "1", "0"), "Client")
            cSettings.WriteIniItem("TAPI_RegisterAllLines", If(bTAPI_RegisterAllLines, "1", "0"), "Client")
            bSaved = True
        End If
        Me.Close()
    End Sub

End Class
