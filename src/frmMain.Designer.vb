Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Threading

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Var"

    ' Status Strings

#End Region

    'Control wird in der Windows Form-Designer benötigt.

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.niMain = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.cm = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmEinstellungen = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmAnrufmonitor = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmStatus = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmInfo = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmBeenden = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.prgStatus = New System.Windows.Forms.ProgressBar()
        Me.panStatus = New System.Windows.Forms.Panel()
        Me.cmSort = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmSortedInternalNumber = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmSortedLine = New System.Windows.Forms.ToolStripMenuItem()
        Me.tabMain = New System.Windows.Forms.TabControl()
        Me.tabpageLogs = New System.Windows.Forms.TabPage()
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.panLog = New System.Windows.Forms.Panel()
        Me.tabpageEvents = New System.Windows.Forms.TabPage()
        Me.lvwEvents = New System.Windows.Forms.ListView()
        Me.colType = New System.Windows.Forms.ColumnHeader()
        Me.colDateTime = New System.Windows.Forms.ColumnHeader()
        Me.colEvent = New System.Windows.Forms.ColumnHeader()
        Me.imlEvents = New System.Windows.Forms.ImageList(Me.components)
        Me.tabpageInformations = New System.Windows.Forms.TabPage()
        Me.lvwInformations = New System.Windows.Forms.ListView()
        Me.colElement = New System.Windows.Forms.ColumnHeader()
        Me.colValue = New System.Windows.Forms.ColumnHeader()
        Me.tipMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.chkLog = New System.Windows.Forms.CheckBox()
        Me.lblCopyright = New System.Windows.Forms.Label()
        Me.picLogo = New System.Windows.Forms.PictureBox()
        Me.butDeleteLog = New System.Windows.Forms.Button()
        Me.lblStatusMain = New System.Windows.Forms.Label()
        Me.lblStatusType = New System.Windows.Forms.Label()
        Me.panTop = New System.Windows.Forms.Panel()
        Me.cmFehlerbericht = New System.Windows.Forms.ToolStripMenuItem()
        Me.cm.SuspendLayout()
        Me.cmSort.SuspendLayout()
        Me.tabMain.SuspendLayout()
        Me.tabpageLogs.SuspendLayout()
        Me.tabpageEvents.SuspendLayout()
        Me.tabpageInformations.SuspendLayout()
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'niMain
        '
        Me.niMain.ContextMenuStrip = Me.cm
        Me.niMain.Icon = CType(resources.GetObject("niMain.Icon"), System.Drawing.Icon)
        '
        'cm
        '
        Me.cm.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmEinstellungen, Me.cmAnrufmonitor, Me.cmStatus, Me.cmFehlerbericht, Me.cmInfo, Me.cmBeenden})
        Me.cm.Name = "cm"
        Me.cm.Size = New System.Drawing.Size(153, 158)
        '
        'cmEinstellungen
        '
        Me.cmEinstellungen.Name = "cmEinstellungen"
        Me.cmEinstellungen.Size = New System.Drawing.Size(152, 22)
        Me.cmEinstellungen.Text = "Einstellungen"
        Me.cmEinstellungen.Visible = False
        '
        'cmAnrufmonitor
        '
        Me.cmAnrufmonitor.Name = "cmAnrufmonitor"
        Me.cmAnrufmonitor.Size = New System.Drawing.Size(152, 22)
        Me.cmAnrufmonitor.Text = "Anrufmonitor"
        Me.cmAnrufmonitor.Visible = False
        '
        'cmStatus
        '
        Me.cmStatus.Name = "cmStatus"
        Me.cmStatus.Size = New System.Drawing.Size(152, 22)
        Me.cmStatus.Text = "Öffnen"
        '
        'cmInfo
        '
        Me.cmInfo.Name = "cmInfo"
        Me.cmInfo.Size = New System.Drawing.Size(152, 22)
        Me.cmInfo.Text = "Info"
        '
        'cmBeenden
        '
        Me.cmBeenden.Name = "cmBeenden"
        Me.cmBeenden.Size = New System.Drawing.Size(152, 22)
        Me.cmBeenden.Text = "Beenden"
        '
        'lblStatus
        '
        Me.lblStatus.BackColor = System.Drawing.Color.White
        Me.lblStatus.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.ForeColor = System.Drawing.Color.Black
        Me.lblStatus.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblStatus.ImageKey = "(Keine)"
        Me.lblStatus.Location = New System.Drawing.Point(31, 27)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(528, 24)
        Me.lblStatus.TabIndex = 18
        '
        'prgStatus
        '
        Me.prgStatus.BackColor = System.Drawing.Color.White
        Me.prgStatus.ForeColor = System.Drawing.Color.LimeGreen
        Me.prgStatus.Location = New System.Drawing.Point(392, 40)
        Me.prgStatus.Name = "prgStatus"
        Me.prgStatus.Size = New System.Drawing.Size(167, 14)
        Me.prgStatus.Step = 1
        Me.prgStatus.TabIndex = 69
        Me.prgStatus.Visible = False
        '
        'panStatus
        '
        Me.panStatus.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.panStatus.AutoScroll = True
        Me.panStatus.BackColor = System.Drawing.Color.White
        Me.panStatus.ContextMenuStrip = Me.cmSort
        Me.panStatus.Location = New System.Drawing.Point(12, 60)
        Me.panStatus.Name = "panStatus"
        Me.panStatus.Size = New System.Drawing.Size(611, 189)
        Me.panStatus.TabIndex = 0
        '
        'cmSort
        '
        Me.cmSort.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmSortedInternalNumber, Me.cmSortedLine})
        Me.cmSort.Name = "cm"
        Me.cmSort.Size = New System.Drawing.Size(212, 48)
        '
        'cmSortedInternalNumber
        '
        Me.cmSortedInternalNumber.CheckOnClick = True
        Me.cmSortedInternalNumber.Enabled = False
        Me.cmSortedInternalNumber.Name = "cmSortedInternalNumber"
        Me.cmSortedInternalNumber.Size = New System.Drawing.Size(211, 22)
        Me.cmSortedInternalNumber.Text = "sortiert nach Nebenstelle"
        '
        'cmSortedLine
        '
        Me.cmSortedLine.CheckOnClick = True
        Me.cmSortedLine.Enabled = False
        Me.cmSortedLine.Name = "cmSortedLine"
        Me.cmSortedLine.Size = New System.Drawing.Size(211, 22)
        Me.cmSortedLine.Text = "sortiert nach Bezeichnung"
        '
        'tabMain
        '
        Me.tabMain.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabMain.Controls.Add(Me.tabpageLogs)
        Me.tabMain.Controls.Add(Me.tabpageEvents)
        Me.tabMain.Controls.Add(Me.tabpageInformations)
        Me.tabMain.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tabMain.Location = New System.Drawing.Point(12, 273)
        Me.tabMain.Name = "tabMain"
        Me.tabMain.SelectedIndex = 0
        Me.tabMain.Size = New System.Drawing.Size(613, 182)
        Me.tabMain.TabIndex = 0
        '
        'tabpageLogs
        '
        Me.tabpageLogs.Controls.Add(Me.txtLog)
        Me.tabpageLogs.Controls.Add(Me.panLog)
        Me.tabpageLogs.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tabpageLogs.ForeColor = System.Drawing.SystemColors.ControlText
        Me.tabpageLogs.Location = New System.Drawing.Point(4, 24)
        Me.tabpageLogs.Name = "tabpageLogs"
        Me.tabpageLogs.Padding = New System.Windows.Forms.Padding(3)
        Me.tabpageLogs.Size = New System.Drawing.Size(605, 154)
        Me.tabpageLogs.TabIndex = 1
        Me.tabpageLogs.Text = "Protokoll"
        Me.tabpageLogs.UseVisualStyleBackColor = True
        '
        'txtLog
        '
        Me.txtLog.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtLog.BackColor = System.Drawing.SystemColors.Control
        Me.txtLog.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtLog.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLog.ForeColor = System.Drawing.SystemColors.ControlText
        Me.txtLog.Location = New System.Drawing.Point(5, 7)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ReadOnly = True
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtLog.ShortcutsEnabled = False
        Me.txtLog.Size = New System.Drawing.Size(593, 143)
        Me.txtLog.TabIndex = 73
        '
        'panLog
        '
        Me.panLog.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.panLog.AutoScroll = True
        Me.panLog.BackColor = System.Drawing.Color.White
        Me.panLog.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.panLog.Location = New System.Drawing.Point(4, 6)
        Me.panLog.Name = "panLog"
        Me.panLog.Size = New System.Drawing.Size(595, 145)
        Me.panLog.TabIndex = 77
        '
        'tabpageEvents
        '
        Me.tabpageEvents.Controls.Add(Me.lvwEvents)
        Me.tabpageEvents.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tabpageEvents.ForeColor = System.Drawing.SystemColors.ControlText
        Me.tabpageEvents.Location = New System.Drawing.Point(4, 24)
        Me.tabpageEvents.Name = "tabpageEvents"
        Me.tabpageEvents.Padding = New System.Windows.Forms.Padding(3)
        Me.tabpageEvents.Size = New System.Drawing.Size(605, 154)
        Me.tabpageEvents.TabIndex = 0
        Me.tabpageEvents.Text = "Ereignisse"
        Me.tabpageEvents.UseVisualStyleBackColor = True
        '
        'lvwEvents
        '
        Me.lvwEvents.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwEvents.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lvwEvents.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colType, Me.colDateTime, Me.colEvent})
        Me.lvwEvents.FullRowSelect = True
        Me.lvwEvents.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvwEvents.Location = New System.Drawing.Point(4, 6)
        Me.lvwEvents.MultiSelect = False
        Me.lvwEvents.Name = "lvwEvents"
        Me.lvwEvents.Size = New System.Drawing.Size(595, 145)
        Me.lvwEvents.SmallImageList = Me.imlEvents
        Me.lvwEvents.TabIndex = 77
        Me.lvwEvents.UseCompatibleStateImageBehavior = False
        Me.lvwEvents.View = System.Windows.Forms.View.Details
        '
        'colType
        '
        Me.colType.Text = "Typ"
        Me.colType.Width = 42
        '
        'colDateTime
        '
        Me.colDateTime.Text = "Datum und Uhrzeit"
        Me.colDateTime.Width = 165
        '
        'colEvent
        '
        Me.colEvent.Text = "Ereignis"
        Me.colEvent.Width = 477
        '
        'imlEvents
        '
        Me.imlEvents.ImageStream = CType(resources.GetObject("imlEvents.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlEvents.TransparentColor = System.Drawing.Color.Transparent
        Me.imlEvents.Images.SetKeyName(0, "info.png")
        Me.imlEvents.Images.SetKeyName(1, "warning.png")
        Me.imlEvents.Images.SetKeyName(2, "error.png")
        '
        'tabpageInformations
        '
        Me.tabpageInformations.Controls.Add(Me.lvwInformations)
        Me.tabpageInformations.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tabpageInformations.ForeColor = System.Drawing.SystemColors.ControlText
        Me.tabpageInformations.Location = New System.Drawing.Point(4, 24)
        Me.tabpageInformations.Name = "tabpageInformations"
        Me.tabpageInformations.Padding = New System.Windows.Forms.Padding(3)
        Me.tabpageInformations.Size = New System.Drawing.Size(605, 154)
        Me.tabpageInformations.TabIndex = 2
        Me.tabpageInformations.Text = "Informationen"
        Me.tabpageInformations.UseVisualStyleBackColor = True
        '
        'lvwInformations
        '
        Me.lvwInformations.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwInformations.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lvwInformations.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colElement, Me.colValue})
        Me.lvwInformations.FullRowSelect = True
        Me.lvwInformations.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvwInformations.Location = New System.Drawing.Point(4, 6)
        Me.lvwInformations.MultiSelect = False
        Me.lvwInformations.Name = "lvwInformations"
        Me.lvwInformations.Size = New System.Drawing.Size(595, 145)
        Me.lvwInformations.TabIndex = 78
        Me.lvwInformations.UseCompatibleStateImageBehavior = False
        Me.lvwInformations.View = System.Windows.Forms.View.Details
        '
        'colElement
        '
        Me.colElement.Text = "Element"
        Me.colElement.Width = 270
        '
        'colValue
        '
        Me.colValue.Text = "Wert"
        Me.colValue.Width = 414
        '
        'tipMain
        '
        Me.tipMain.AutomaticDelay = 0
        Me.tipMain.UseAnimation = False
        Me.tipMain.UseFading = False
        '
        'chkLog
        '
        Me.chkLog.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkLog.BackColor = System.Drawing.Color.Transparent
        Me.chkLog.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkLog.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLog.Location = New System.Drawing.Point(497, 265)
        Me.chkLog.Name = "chkLog"
        Me.chkLog.Size = New System.Drawing.Size(127, 24)
        Me.chkLog.TabIndex = 2
        Me.chkLog.Text = "&Protokollierung"
        Me.chkLog.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkLog.UseVisualStyleBackColor = True
        '
        'lblCopyright
        '
        Me.lblCopyright.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCopyright.AutoSize = True
        Me.lblCopyright.BackColor = System.Drawing.Color.White
        Me.lblCopyright.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCopyright.ForeColor = System.Drawing.Color.Gray
        Me.lblCopyright.Location = New System.Drawing.Point(390, 5)
        Me.lblCopyright.Name = "lblCopyright"
        Me.lblCopyright.Size = New System.Drawing.Size(175, 13)
        Me.lblCopyright.TabIndex = 75
        Me.lblCopyright.Text = "selnoTor software GmbH"
        Me.lblCopyright.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'picLogo
        '
        Me.picLogo.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.picLogo.BackColor = System.Drawing.Color.White
        Me.picLogo.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picLogo.Image = CType(resources.GetObject("picLogo.Image"), System.Drawing.Image)
        Me.picLogo.Location = New System.Drawing.Point(575, 6)
        Me.picLogo.Name = "picLogo"
        Me.picLogo.Size = New System.Drawing.Size(48, 48)
        Me.picLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picLogo.TabIndex = 76
        Me.picLogo.TabStop = False
        '
        'butDeleteLog
        '
        Me.butDeleteLog.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butDeleteLog.BackColor = System.Drawing.SystemColors.Control
        Me.butDeleteLog.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.butDeleteLog.FlatAppearance.BorderSize = 0
        Me.butDeleteLog.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.butDeleteLog.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butDeleteLog.Location = New System.Drawing.Point(378, 264)
        Me.butDeleteLog.Name = "butDeleteLog"
        Me.butDeleteLog.Size = New System.Drawing.Size(113, 24)
        Me.butDeleteLog.TabIndex = 1
        Me.butDeleteLog.Text = "Protokoll lö&schen"
        Me.butDeleteLog.UseVisualStyleBackColor = True
        '
        'lblStatusMain
        '
        Me.lblStatusMain.BackColor = System.Drawing.Color.White
        Me.lblStatusMain.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatusMain.ForeColor = System.Drawing.Color.RoyalBlue
        Me.lblStatusMain.Location = New System.Drawing.Point(10, 6)
        Me.lblStatusMain.Name = "lblStatusMain"
        Me.lblStatusMain.Size = New System.Drawing.Size(362, 24)
        Me.lblStatusMain.TabIndex = 77
        Me.lblStatusMain.Text = "TAPI-STATUS"
        Me.lblStatusMain.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblStatusType
        '
        Me.lblStatusType.BackColor = System.Drawing.Color.White
        Me.lblStatusType.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatusType.ForeColor = System.Drawing.Color.Black
        Me.lblStatusType.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblStatusType.ImageIndex = 0
        Me.lblStatusType.ImageList = Me.imlEvents
        Me.lblStatusType.Location = New System.Drawing.Point(10, 30)
        Me.lblStatusType.Name = "lblStatusType"
        Me.lblStatusType.Size = New System.Drawing.Size(20, 24)
        Me.lblStatusType.TabIndex = 78
        Me.lblStatusType.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'panTop
        '
        Me.panTop.Anchor = CType(((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right)), System.Windows.Forms.AnchorStyles)
        Me.panTop.AutoScroll = True
        Me.panTop.BackColor = System.Drawing.Color.White
        Me.panTop.Location = New System.Drawing.Point(0, 0)
        Me.panTop.Name = "panTop"
        Me.panTop.Size = New System.Drawing.Size(634, 255)
        Me.panTop.TabIndex = 79
        '
        'cmFehlerbericht
        '
        Me.cmFehlerbericht.Name = "cmFehlerbericht"
        Me.cmFehlerbericht.Size = New System.Drawing.Size(152, 22)
        Me.cmFehlerbericht.Text = "Fehlerbericht"
        Me.cmFehlerbericht.Visible = False
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(636, 464)
        Me.Controls.Add(Me.prgStatus)
        Me.Controls.Add(Me.butDeleteLog)
        Me.Controls.Add(Me.chkLog)
        Me.Controls.Add(Me.tabMain)
        Me.Controls.Add(Me.picLogo)
        Me.Controls.Add(Me.lblCopyright)
        Me.Controls.Add(Me.panStatus)
        Me.Controls.Add(Me.lblStatusType)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.lblStatusMain)
        Me.Controls.Add(Me.panTop)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.Opacity = 0R
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "selnoTor TAPI-Status"
        Me.TopMost = True
        Me.cm.ResumeLayout(False)
        Me.cmSort.ResumeLayout(False)
        Me.tabMain.ResumeLayout(False)
        Me.tabpageLogs.ResumeLayout(False)
        Me.tabpageLogs.PerformLayout()
        Me.tabpageEvents.ResumeLayout(False)
        Me.tabpageInformations.ResumeLayout(False)
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    ''' <summary>
    ''' The status strings and the menu texts below stay Nothing or keep their designer text until
    ''' this runs. Call it before any status message is built.
    ''' </summary>
    Private Sub InitLanguage()
        ' Only these menu items are replaced. cmStatus, the sort items, the tab pages and the
        ' buttons keep their designer texts.
        cmEinstellungen.Text = cLanguage.GetLngString(1565, Nothing)
        cmAnrufmonitor.Text = cLanguage.GetLngString(5450, Nothing)
        cmFehlerbericht.Text = cLanguage.GetLngString(5451, Nothing)
        cmInfo.Text = cLanguage.GetLngString(2482, Nothing)
        cmBeenden.Text = cLanguage.GetLngString(5399, Nothing)
        sStatusInternalCallNumber = cLanguage.GetLngString(5500, Nothing)
        sStatusUnknownInternalCallNumber = cLanguage.GetLngString(5501, Nothing)
        sStatusInitTAPI = cLanguage.GetLngString(5502, Nothing)
        sStatusSuccessLine = cLanguage.GetLngString(5503, Nothing)
        sStatusErrorLine = cLanguage.GetLngString(5504, Nothing)
        sVersionText = cLanguage.GetLngString(5406, Nothing)
        sInformation = cLanguage.GetLngString(163, Nothing)
        sActive = cLanguage.GetLngString(234, Nothing)
        sInActive = cLanguage.GetLngString(235, Nothing)
        sIntern = cLanguage.GetLngString(5518, Nothing)
        sExtern = cLanguage.GetLngString(5519, Nothing)
        sDetailBericht = cLanguage.GetLngString(5452, Nothing)
    End Sub

    ''' <summary>
    ''' Clears and restores the tray icon, then waits 100 ms. It does nothing unless the tray icon
    ''' exists and is visible. The wait runs even when no icon is set, and it blocks the calling
    ''' thread.
    ''' </summary>
    Private Sub HideBallonTip()
        If niMain IsNot Nothing AndAlso niMain.Visible Then
            If niMain.Icon IsNot Nothing Then
                ' The icon is kept here first so the same object can be put back after the
                ' property is set to Nothing.
                niIconTmp = niMain.Icon
                niMain.Icon = Nothing
                niMain.Icon = niIconTmp
            End If
            ' Thread.Sleep blocks the calling thread. If this runs on the UI thread, the form
            ' stops responding for the full 100 ms.
            Thread.Sleep(100)
        End If
    End Sub

End Class
