Partial Class SelectedLink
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
    Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
    Me.BackColor = System.Drawing.Color.Fuchsia
    Me.ClientSize = New System.Drawing.Size(80, 32)
    Me.ControlBox = False
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
    Me.KeyPreview = True
    Me.Name = "SelectedLink"
    Me.Opacity = 0.7
    Me.ShowInTaskbar = False
    Me.TopMost = True
    Me.TransparencyKey = System.Drawing.Color.Fuchsia

  End Sub

End Class
