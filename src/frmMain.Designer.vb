<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.AxWindowsMediaPlayer1 = New AxWMPLib.AxWindowsMediaPlayer()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.tmrRegistration = New System.Windows.Forms.Timer(Me.components)
        Me.tmrKeepAlive = New System.Windows.Forms.Timer(Me.components)
        Me.tmrThumbnail = New System.Windows.Forms.Timer(Me.components)
        Me.tmrLicense = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'AxWindowsMediaPlayer1
        '
        Me.AxWindowsMediaPlayer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AxWindowsMediaPlayer1.Name = "AxWindowsMediaPlayer1"
        '
        'lblMessage
        '
        Me.lblMessage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblMessage.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!)
        Me.lblMessage.ForeColor = System.Drawing.Color.White
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tmrRegistration
        '
        Me.tmrRegistration.Interval = 60000
        '
        'frmMain
        '
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.AxWindowsMediaPlayer1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmMain"
        Me.Text = "ElnoTix"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents AxWindowsMediaPlayer1 As AxWMPLib.AxWindowsMediaPlayer
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents tmrRegistration As System.Windows.Forms.Timer
    Friend WithEvents tmrKeepAlive As System.Windows.Forms.Timer
    Friend WithEvents tmrThumbnail As System.Windows.Forms.Timer
    Friend WithEvents tmrLicense As System.Windows.Forms.Timer
End Class
