Partial Class frmSettings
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

	Friend WithEvents btnOK As System.Windows.Forms.Button
	Friend WithEvents btnCancel As System.Windows.Forms.Button
	Friend WithEvents numTextSize As System.Windows.Forms.NumericUpDown
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents numMouseMovement As System.Windows.Forms.NumericUpDown
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents numWindowScrollSpeed As System.Windows.Forms.NumericUpDown
	Friend WithEvents Label3 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.btnOK = New System.Windows.Forms.Button()
		Me.btnCancel = New System.Windows.Forms.Button()
		Me.numTextSize = New System.Windows.Forms.NumericUpDown()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.numMouseMovement = New System.Windows.Forms.NumericUpDown()
		Me.Label2 = New System.Windows.Forms.Label()
		Me.numWindowScrollSpeed = New System.Windows.Forms.NumericUpDown()
		Me.Label3 = New System.Windows.Forms.Label()
		CType(Me.numTextSize, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.numMouseMovement, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.numWindowScrollSpeed, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'btnOK
		'
		Me.btnOK.Anchor = (CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles))
		Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
		Me.btnOK.Location = New System.Drawing.Point(100, 232)
		Me.btnOK.Name = "btnOK"
		Me.btnOK.Size = New System.Drawing.Size(68, 36)
		Me.btnOK.TabIndex = 0
		Me.btnOK.Text = "OK"
		'
		'btnCancel
		'
		Me.btnCancel.Anchor = (CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles))
		Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.btnCancel.Location = New System.Drawing.Point(184, 232)
		Me.btnCancel.Name = "btnCancel"
		Me.btnCancel.Size = New System.Drawing.Size(64, 36)
		Me.btnCancel.TabIndex = 1
		Me.btnCancel.Text = "Cancel"
		'
		'numTextSize
		'
		Me.numTextSize.Location = New System.Drawing.Point(172, 20)
		Me.numTextSize.Maximum = New Decimal(New Integer() {7, 0, 0, 0})
		Me.numTextSize.Name = "numTextSize"
		Me.numTextSize.Size = New System.Drawing.Size(72, 20)
		Me.numTextSize.TabIndex = 2
		Me.numTextSize.Value = New Decimal(New Integer() {3, 0, 0, 0})
		'
		'Label1
		'
		Me.Label1.Location = New System.Drawing.Point(8, 12)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(148, 44)
		Me.Label1.TabIndex = 3
		Me.Label1.Text = "Size of page text to be resized to on page load (use 0 to ignore):"
		'
		'numMouseMovement
		'
		Me.numMouseMovement.Location = New System.Drawing.Point(172, 84)
		Me.numMouseMovement.Maximum = New Decimal(New Integer() {20, 0, 0, 0})
		Me.numMouseMovement.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
		Me.numMouseMovement.Name = "numMouseMovement"
		Me.numMouseMovement.Size = New System.Drawing.Size(72, 20)
		Me.numMouseMovement.TabIndex = 4
		Me.numMouseMovement.Value = New Decimal(New Integer() {7, 0, 0, 0})
		'
		'Label2
		'
		Me.Label2.Location = New System.Drawing.Point(8, 72)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(148, 44)
		Me.Label2.TabIndex = 5
		Me.Label2.Text = "Amount of pixels the cursors move the mouse when it is Navigator mode (1-20):"
		'
		'numWindowScrollSpeed
		'
		Me.numWindowScrollSpeed.Location = New System.Drawing.Point(172, 144)
		Me.numWindowScrollSpeed.Minimum = New Decimal(New Integer() {10, 0, 0, 0})
		Me.numWindowScrollSpeed.Name = "numWindowScrollSpeed"
		Me.numWindowScrollSpeed.Size = New System.Drawing.Size(72, 20)
		Me.numWindowScrollSpeed.TabIndex = 6
		Me.numWindowScrollSpeed.Value = New Decimal(New Integer() {30, 0, 0, 0})
		'
		'Label3
		'
		Me.Label3.Location = New System.Drawing.Point(8, 136)
		Me.Label3.Name = "Label3"
		Me.Label3.Size = New System.Drawing.Size(148, 44)
		Me.Label3.TabIndex = 7
		Me.Label3.Text = "The scroll speed of the window, up/down/left/right (10-100)"
		'
		'frmSettings
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.ClientSize = New System.Drawing.Size(256, 273)
		Me.Controls.Add(Me.Label3)
		Me.Controls.Add(Me.numWindowScrollSpeed)
		Me.Controls.Add(Me.Label2)
		Me.Controls.Add(Me.numMouseMovement)
		Me.Controls.Add(Me.Label1)
		Me.Controls.Add(Me.numTextSize)
		Me.Controls.Add(Me.btnCancel)
		Me.Controls.Add(Me.btnOK)
		Me.Name = "frmSettings"
		Me.Text = "Change program settings:"
		CType(Me.numTextSize, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.numMouseMovement, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.numWindowScrollSpeed, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)

	End Sub

End Class
