''' <summary>
''' The small borderless window that shows the address of the link under the pointer. It keeps
''' its size, stays on top and never takes the focus from the browser.
''' </summary>
Public Class HoverLink
  Inherits System.Windows.Forms.Form

  Private m_szText As String = ""

  Public Sub New()
    MyBase.New()
    Me.BackColor = System.Drawing.Color.Black
    Me.ForeColor = System.Drawing.Color.Lime
    Me.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.TopMost = True
    Me.ClientSize = New System.Drawing.Size(400, 28)
  End Sub

  ''' <summary>
  ''' The text shown; a new text repaints the window.
  ''' </summary>
  Public Property m_szTextString() As String
    Get
      Return m_szText
    End Get
    Set(ByVal Value As String)
      m_szText = Value
      Me.Invalidate()
    End Set
  End Property

  Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
    Get
      Return True
    End Get
  End Property

  Private Sub HoverLink_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
    Dim aStrFrmt As New StringFormat
    aStrFrmt.LineAlignment = StringAlignment.Center
    aStrFrmt.Trimming = StringTrimming.EllipsisCharacter
    aStrFrmt.FormatFlags = StringFormatFlags.NoWrap
    e.Graphics.DrawRectangle(New Pen(Color.DodgerBlue, 2), 1, 1, Me.Width - 2, Me.Height - 2)
    e.Graphics.DrawString(m_szText, Me.Font, New SolidBrush(Me.ForeColor), New RectangleF(4, 0, Me.Width - 8, Me.Height), aStrFrmt)
  End Sub
End Class
