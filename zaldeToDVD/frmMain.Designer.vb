Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents DVDPlayer As AxMSWEBDVDLib.AxMSWebDVD
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents TimerFade As System.Windows.Forms.Timer
    Friend WithEvents pnlStatus As System.Windows.Forms.Panel
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents pnlTitleBar As System.Windows.Forms.Panel
    Friend WithEvents DVDButtons As AxShockwaveFlashObjects.AxShockwaveFlash

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmMain))
        Me.DVDPlayer = New AxMSWEBDVDLib.AxMSWebDVD
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.TimerFade = New System.Windows.Forms.Timer(Me.components)
        Me.pnlStatus = New System.Windows.Forms.Panel
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.pnlTitleBar = New System.Windows.Forms.Panel
        Me.DVDButtons = New AxShockwaveFlashObjects.AxShockwaveFlash
        CType(Me.DVDPlayer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DVDButtons, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DVDPlayer
        '
        Me.DVDPlayer.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.DVDPlayer.Enabled = True
        Me.DVDPlayer.Name = "DVDPlayer"
        Me.DVDPlayer.OcxState = CType(resources.GetObject("DVDPlayer.OcxState"), System.Windows.Forms.AxHost.State)
        Me.DVDPlayer.Size = New System.Drawing.Size(832, 512)
        Me.DVDPlayer.TabIndex = 0
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'TimerFade
        '
        Me.TimerFade.Interval = 5000
        '
        'pnlStatus
        '
        Me.pnlStatus.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.pnlStatus.BackColor = System.Drawing.Color.Black
        Me.pnlStatus.Font = New System.Drawing.Font("Arial Black", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlStatus.ForeColor = System.Drawing.Color.Lime
        Me.pnlStatus.Location = New System.Drawing.Point(680, 0)
        Me.pnlStatus.Name = "pnlStatus"
        Me.pnlStatus.Size = New System.Drawing.Size(152, 36)
        Me.pnlStatus.TabIndex = 2
        '
        'Timer2
        '
        Me.Timer2.Interval = 50
        '
        'pnlTitleBar
        '
        Me.pnlTitleBar.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)
        Me.pnlTitleBar.BackColor = System.Drawing.Color.Black
        Me.pnlTitleBar.Location = New System.Drawing.Point(0, 474)
        Me.pnlTitleBar.Name = "pnlTitleBar"
        Me.pnlTitleBar.Size = New System.Drawing.Size(832, 36)
        Me.pnlTitleBar.TabIndex = 3
        '
        'DVDButtons
        '
        Me.DVDButtons.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.DVDButtons.Enabled = True
        Me.DVDButtons.Location = New System.Drawing.Point(312, 464)
        Me.DVDButtons.Name = "DVDButtons"
        Me.DVDButtons.OcxState = CType(resources.GetObject("DVDButtons.OcxState"), System.Windows.Forms.AxHost.State)
        Me.DVDButtons.Size = New System.Drawing.Size(192, 192)
        Me.DVDButtons.TabIndex = 4
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(12, 27)
        Me.ClientSize = New System.Drawing.Size(832, 510)
        Me.ControlBox = False
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.DVDButtons, Me.pnlTitleBar, Me.pnlStatus, Me.DVDPlayer})
        Me.Font = New System.Drawing.Font("Arial Black", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.Text = "simpleDVD"
        CType(Me.DVDPlayer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DVDButtons, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
