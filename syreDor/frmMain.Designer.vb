<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmMain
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmMain))
        Me.XLabel1 = New System.Windows.Forms.Panel
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.ToolBar1 = New System.Windows.Forms.ToolBar
        Me.btnBack = New System.Windows.Forms.ToolBarButton
        Me.btnRefresh = New System.Windows.Forms.ToolBarButton
        Me.btnForward = New System.Windows.Forms.ToolBarButton
        Me.btnMenu = New System.Windows.Forms.ToolBarButton
        Me.btnSettings = New System.Windows.Forms.ToolBarButton
        Me.btnURL = New System.Windows.Forms.ToolBarButton
        Me.txtURLEntry = New Cylerio.NETXP.Controls.AutoTextBox
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.timerKeyPress = New System.Windows.Forms.Timer(Me.components)
        Me.WebBrowser = New RenbeTra.WebBrowser
        Me.pnlProgress = New System.Windows.Forms.Panel
        Me.SuspendLayout()
        '
        'XLabel1
        '
        Me.XLabel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.XLabel1.Enabled = False
        Me.XLabel1.Font = New System.Drawing.Font("Arial Black", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.XLabel1.ForeColor = System.Drawing.Color.Black
        Me.XLabel1.Location = New System.Drawing.Point(0, 0)
        Me.XLabel1.Name = "XLabel1"
        Me.XLabel1.Size = New System.Drawing.Size(556, 24)
        Me.XLabel1.TabIndex = 1
        '
        'ImageList1
        '
        Me.ImageList1.ImageSize = New System.Drawing.Size(28, 28)
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        '
        'ToolBar1
        '
        Me.ToolBar1.Appearance = System.Windows.Forms.ToolBarAppearance.Flat
        Me.ToolBar1.Buttons.AddRange(New System.Windows.Forms.ToolBarButton() {Me.btnBack, Me.btnRefresh, Me.btnForward, Me.btnMenu, Me.btnSettings, Me.btnURL})
        Me.ToolBar1.ButtonSize = New System.Drawing.Size(36, 36)
        Me.ToolBar1.CausesValidation = False
        Me.ToolBar1.Divider = False
        Me.ToolBar1.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolBar1.DropDownArrows = True
        Me.ToolBar1.ImageList = Me.ImageList1
        Me.ToolBar1.Location = New System.Drawing.Point(0, 0)
        Me.ToolBar1.Name = "ToolBar1"
        Me.ToolBar1.ShowToolTips = True
        Me.ToolBar1.Size = New System.Drawing.Size(212, 38)
        Me.ToolBar1.TabIndex = 9
        Me.ToolBar1.Visible = False
        '
        'btnBack
        '
        Me.btnBack.ImageIndex = 0
        Me.btnBack.Tag = "Back"
        Me.btnBack.ToolTipText = "Back"
        '
        'btnRefresh
        '
        Me.btnRefresh.ImageIndex = 2
        Me.btnRefresh.Tag = "Refresh"
        Me.btnRefresh.ToolTipText = "Refresh"
        '
        'btnForward
        '
        Me.btnForward.ImageIndex = 1
        Me.btnForward.Tag = "Forward"
        Me.btnForward.ToolTipText = "Go Forward"
        '
        'btnMenu
        '
        Me.btnMenu.ImageIndex = 4
        Me.btnMenu.Tag = "Menu"
        Me.btnMenu.ToolTipText = "Show options menu"
        '
        'btnSettings
        '
        Me.btnSettings.ImageIndex = 5
        Me.btnSettings.Tag = "Settings"
        Me.btnSettings.ToolTipText = "Change program settings"
        '
        'btnURL
        '
        Me.btnURL.ImageIndex = 3
        Me.btnURL.Tag = "URL"
        Me.btnURL.ToolTipText = "Enter an internet address:"
        '
        'txtURLEntry
        '
        Me.txtURLEntry.AutoCompleteHeader = ""
        Me.txtURLEntry.BackColor = System.Drawing.Color.Black
        Me.txtURLEntry.Font = New System.Drawing.Font("Arial Black", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtURLEntry.ForeColor = System.Drawing.Color.DodgerBlue
        Me.txtURLEntry.Location = New System.Drawing.Point(212, 0)
        Me.txtURLEntry.Name = "txtURLEntry"
        Me.txtURLEntry.Size = New System.Drawing.Size(264, 26)
        Me.txtURLEntry.TabIndex = 5
        Me.txtURLEntry.Visible = False
        '
        'Timer1
        '
        Me.Timer1.Interval = 10000
        '
        'Timer2
        '
        Me.Timer2.Interval = 4000
        '
        'WebBrowser
        '
        Me.WebBrowser.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.WebBrowser.BackColor = System.Drawing.Color.Black
        Me.WebBrowser.ForeColor = System.Drawing.SystemColors.ActiveBorder
        Me.WebBrowser.HTML = "&nbsp;"
        Me.WebBrowser.Location = New System.Drawing.Point(0, 0)
        Me.WebBrowser.Name = "WebBrowser"
        Me.WebBrowser.Size = New System.Drawing.Size(556, 333)
        Me.WebBrowser.TabIndex = 10
        '
        'pnlProgress
        '
        Me.pnlProgress.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlProgress.Location = New System.Drawing.Point(480, 4)
        Me.pnlProgress.Name = "pnlProgress"
        Me.pnlProgress.Size = New System.Drawing.Size(72, 16)
        Me.pnlProgress.TabIndex = 11
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(556, 333)
        Me.ControlBox = False
        Me.Controls.Add(Me.pnlProgress)
        Me.Controls.Add(Me.ToolBar1)
        Me.Controls.Add(Me.txtURLEntry)
        Me.Controls.Add(Me.XLabel1)
        Me.Controls.Add(Me.WebBrowser)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.Text = "simpleBrowser"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ToolBar1 As System.Windows.Forms.ToolBar
    Friend WithEvents btnBack As System.Windows.Forms.ToolBarButton
    Friend WithEvents btnRefresh As System.Windows.Forms.ToolBarButton
    Friend WithEvents btnForward As System.Windows.Forms.ToolBarButton
    Friend WithEvents btnURL As System.Windows.Forms.ToolBarButton
    Friend WithEvents txtURLEntry As Cylerio.NETXP.Controls.AutoTextBox
    Friend WithEvents btnMenu As System.Windows.Forms.ToolBarButton
    Friend WithEvents btnSettings As System.Windows.Forms.ToolBarButton
    Friend WithEvents pnlProgress As System.Windows.Forms.Panel
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents WebBrowser As RenbeTra.WebBrowser
    Friend WithEvents XLabel1 As System.Windows.Forms.Panel
    Friend WithEvents timerKeyPress As System.Windows.Forms.Timer
    Friend WithEvents Timer2 As System.Windows.Forms.Timer

End Class
