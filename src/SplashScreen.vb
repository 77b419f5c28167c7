''' <summary>
''' Shown by the application while Startup checks the account and connects to the batch catalog.
''' </summary>
Public Class SplashScreen
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Dim lblTitle As New System.Windows.Forms.Label
        lblTitle.Dock = System.Windows.Forms.DockStyle.Fill
        lblTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!)
        lblTitle.Text = "KC Batch Removal and Export Utility"
        lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.Controls.Add(lblTitle)
        Me.ClientSize = New System.Drawing.Size(420, 160)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.ControlBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    End Sub
End Class
