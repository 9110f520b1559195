''' <summary>
''' Shows a splash window with a diagonal white-to-blue gradient and a centred loading caption. On
''' load it places itself over the middle of m_Rectangle, so that field must be set before the form
''' loads.
''' </summary>
Public Class SplashForm
  Public m_Rectangle As Rectangle

  Public Sub New()
    MyBase.New()
    InitializeComponent()
  End Sub

#Region "Paint code"
  Private Sub SplashForm_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
    Using aStrFrmt As New StringFormat, aBrush As New Drawing2D.LinearGradientBrush( _
                                     New Rectangle(5, 5, Me.Width - 10, Me.Height - 10), _
                            Color.White, Color.Blue, Drawing2D.LinearGradientMode.ForwardDiagonal)
      aStrFrmt.Alignment = StringAlignment.Center
      aStrFrmt.LineAlignment = StringAlignment.Center
      e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
      e.Graphics.FillRectangle(aBrush, 5, 5, Me.Width - 10, Me.Height - 10)
      e.Graphics.DrawString("Loading simpleBrowser...", Me.Font, Brushes.Black, New RectangleF(0, 0, Me.Width, Me.Height), aStrFrmt)
    End Using

  End Sub

#End Region

  Private Sub SplashForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    ' For example, m_Rectangle Left 100 and Width 800 with a 300-wide form gives Left = 100 + 400
    ' - 150 = 350.
    Me.Left = m_Rectangle.Left + (m_Rectangle.Width / 2) - (Me.Width / 2)
    Me.Top = m_Rectangle.Top + (m_Rectangle.Height / 2) - (Me.Height / 2)
    Me.Invalidate()
  End Sub
End Class
