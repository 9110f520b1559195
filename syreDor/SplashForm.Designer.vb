Partial Class SplashForm
  Inherits System.Windows.Forms.Form

  Private components As System.ComponentModel.IContainer

  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      If Not (components Is Nothing) Then
        components.Dispose()
      End If
    End If
    MyBase.Dispose(disposing)
  End Sub

  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.AutoScaleBaseSize = New System.Drawing.Size(13, 30)
    Me.BackColor = System.Drawing.Color.Black
    Me.ClientSize = New System.Drawing.Size(456, 84)
    Me.ControlBox = False
    Me.Font = New System.Drawing.Font("Arial Black", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.ForeColor = System.Drawing.Color.Black
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
    Me.Name = "SplashForm"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "SplashForm"
    Me.TopMost = True

  End Sub

End Class
