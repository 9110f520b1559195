Partial Class MenuForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Friend WithEvents lstList As CoolListbox.CoolListbox.CoolListBox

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
        Me.lstList = New CoolListbox.CoolListbox.CoolListBox
        Me.SuspendLayout()
        '
        'lstList
        '
        Me.lstList.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstList.ItemHeight = 0
        Me.lstList.Location = New System.Drawing.Point(2, 2)
        Me.lstList.Name = "lstList"
        Me.lstList.NumItemsShown = 0
        Me.lstList.SelectedImage = Nothing
        Me.lstList.SelectedIndex = 0
        Me.lstList.ShowBorderOnFocus = True
        Me.lstList.ShowListStatus = False
        Me.lstList.Size = New System.Drawing.Size(296, 272)
        Me.lstList.TabIndex = 0
        Me.lstList.Text = "CoolListBox1"
        '
        'MenuForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(292, 273)
        Me.ControlBox = False
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lstList})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "MenuForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
