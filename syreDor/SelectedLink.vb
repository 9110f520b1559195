Public Class SelectedLink
  Private m_iMouseMoveAmount As Integer
  Public m_iUpKey As Keys
  Public m_iDownKey As Keys
  Public m_iLeftKey As Keys
  Public m_iRightKey As Keys
  Public m_iEnterKey As Keys

  Public Sub New()
    MyBase.New()
    InitializeComponent()
  End Sub

  Private Sub SelectedLink_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Me.Cursor = Cursors.Cross
    Width = 48
    ' Centres the ring on the pointer; with a 48-pixel width, Left becomes X minus 24.
    Me.Left = Cursor.Position.X - (Me.Width / 2)
    Me.Top = Cursor.Position.Y - (Me.Height / 2)
    m_iMouseMoveAmount = 6
    Me.Invalidate()
  End Sub

  Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
    ' create an ellipse and display
    Dim rectBorder As RectangleF
    Dim gr As Graphics
    Dim grpPath As New System.Drawing.Drawing2D.GraphicsPath
    Dim rgn As System.Drawing.Region

    ' Create ellipse.
    grpPath.AddEllipse(Me.ClientRectangle)
    ' Set form region to ellipse.
    rgn = New System.Drawing.Region(grpPath)
    ' Clipping the form to the ellipse, with the Fuchsia back colour matching TransparencyKey,
    ' leaves only the drawn rings visible.
    Me.Region = rgn
    rectBorder = New System.Drawing.RectangleF(0, 0, Me.Width, Me.Height)
    ' Draw to a graphics object
    gr = Me.CreateGraphics
    Using penRing As New Pen(Color.LimeGreen, 10)
      gr.DrawEllipse(penRing, rectBorder)
    End Using
    ' The blue ring sits 6 pixels inside the green one; at 48 by 32 it spans 36 by 20.
    Using penRing As New Pen(Color.Blue, 3)
      gr.DrawEllipse(penRing, RectangleF.Inflate(rectBorder, -6, -6))
    End Using
    gr.Dispose()
    grpPath.Dispose()
    ' rgn is not disposed: it is the form's Region now, which clips its later paints.
  End Sub

End Class
