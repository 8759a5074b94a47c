''' <summary>
''' The small topmost helper window that OpenSettings(True) moves under the cursor and clicks, so
''' that the settings dialog opens in the foreground.
''' </summary>
Public Class frmDummy
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.ClientSize = New System.Drawing.Size(3, 3)
        Me.MinimumSize = New System.Drawing.Size(3, 3)
        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.Name = "frmDummy"
        Me.ResumeLayout(False)
    End Sub

End Class
