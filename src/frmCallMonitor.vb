''' <summary>
''' Shows the current call of the client's extension: call type (Intern/Extern), direction and
''' number. Refresh_CallMonitor sets it late-bound and hides it with Opacity 0 when the call ends.
''' </summary>
Public Class frmCallMonitor
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer
    Friend WithEvents lblCallType As System.Windows.Forms.Label
    Friend WithEvents lblInOut As System.Windows.Forms.Label
    Friend WithEvents lblCallNumber As System.Windows.Forms.Label
    Friend WithEvents imlInOut As System.Windows.Forms.ImageList

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.lblCallType = New System.Windows.Forms.Label()
        Me.lblInOut = New System.Windows.Forms.Label()
        Me.lblCallNumber = New System.Windows.Forms.Label()
        Me.imlInOut = New System.Windows.Forms.ImageList(Me.components)
        Me.SuspendLayout()
        '
        'imlInOut: 0 outgoing, 1 incoming (blank placeholders)
        '
        Me.imlInOut.ImageSize = New System.Drawing.Size(16, 16)
        Me.imlInOut.Images.Add(New System.Drawing.Bitmap(16, 16))
        Me.imlInOut.Images.Add(New System.Drawing.Bitmap(16, 16))
        '
        'lblInOut
        '
        Me.lblInOut.ImageList = Me.imlInOut
        Me.lblInOut.Location = New System.Drawing.Point(8, 8)
        Me.lblInOut.Name = "lblInOut"
        Me.lblInOut.Size = New System.Drawing.Size(20, 20)
        '
        'lblCallType
        '
        Me.lblCallType.Location = New System.Drawing.Point(32, 10)
        Me.lblCallType.Name = "lblCallType"
        Me.lblCallType.Size = New System.Drawing.Size(60, 18)
        '
        'lblCallNumber
        '
        Me.lblCallNumber.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Bold)
        Me.lblCallNumber.Location = New System.Drawing.Point(96, 8)
        Me.lblCallNumber.Name = "lblCallNumber"
        Me.lblCallNumber.Size = New System.Drawing.Size(180, 20)
        '
        'frmCallMonitor
        '
        Me.ClientSize = New System.Drawing.Size(284, 36)
        Me.Controls.Add(Me.lblInOut)
        Me.Controls.Add(Me.lblCallType)
        Me.Controls.Add(Me.lblCallNumber)
        Me.ControlBox = False
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.Opacity = 0
        Me.Name = "frmCallMonitor"
        Me.Text = "Anrufmonitor"
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Public wrappers around the labels, so Refresh_CallMonitor can set the display by name
    ''' through late binding.
    ''' </summary>
    Public Property lblCallType_Text As String
        Get
            Return lblCallType.Text
        End Get
        Set(ByVal value As String)
            lblCallType.Text = value
        End Set
    End Property

    ''' <summary>
    ''' 0 shows the outgoing and 1 the incoming image of imlInOut; -1 shows none.
    ''' </summary>
    Public Property lblInOut_ImageIndex As Integer
        Get
            Return lblInOut.ImageIndex
        End Get
        Set(ByVal value As Integer)
            lblInOut.ImageIndex = value
        End Set
    End Property

    Public Property lblCallNumber_ForeColor As System.Drawing.Color
        Get
            Return lblCallNumber.ForeColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            lblCallNumber.ForeColor = value
        End Set
    End Property

    Public Property lblCallNumber_Text As String
        Get
            Return lblCallNumber.Text
        End Get
        Set(ByVal value As String)
            lblCallNumber.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the window position as "left|top" under CallMonitor_Location in section Client,
    ''' where ReadSettings_Client reads it back.
    ''' </summary>
    Public Sub SaveWindowPosition()
        ' cSettings keeps the target file and error flag in shared fields, so both are set right
        ' before writing.
        cSettings.sINI_File = cSettings.GetAppDataPath & "TAPI.ini"
        cSettings.bError = False
        ' Example: Left 100 and Top 250 are stored as "100|250".
        cSettings.WriteIniItem("CallMonitor_Location", Me.Left & "|" & Me.Top, "Client")
    End Sub

End Class
