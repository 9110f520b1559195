' Draws a focusable image button that shows one picture while highlighted and another otherwise,
' with its caption centered in white, and reports presses through ItemClicked. Focus, mouse and
' Enabled changes set a single highlight flag and invalidate, and the Paint handler reads that
' flag to pick the image. Navigation uses key codes the host assigns to the public key fields.
' Those keys move focus between sibling tab stops instead of reaching the form.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.Drawing.drawing2d.GraphicsPath
Imports System.Runtime.InteropServices
Public Class haMediaButton
  Public Event Doubleclicked(ByVal sender As Object, ByVal iSelected As Integer)
  Public Event ItemClicked(ByVal sender As Object, ByVal e As String)

  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    'Add any initialization after the InitializeComponent() call

    SetStyle(ControlStyles.DoubleBuffer, True)
    SetStyle(ControlStyles.UserPaint, True)
    SetStyle(ControlStyles.AllPaintingInWmPaint, True)
    ' SelectNextControl is called here with tabStopOnly set, so only controls with TabStop can be
    ' reached by it, this one included.
    Me.TabStop = True

    m_bSelected = False
    Invalidate()

  End Sub

    Private m_oGraphics As Graphics
    ''' <summary>
    ''' Key codes compared against the low byte of each key press in ProcessDialogKey; the host
    ''' assigns them.
    ''' </summary>
    Public m_iEnterKey As Keys
    Public m_iRightKey As Keys
    Public m_iLeftKey As Keys
    Public m_iUpKey As Keys
    Public m_iDownKey As Keys
    Private m_szApplicationRootPath As String
  ' Mono's window creation takes no Nothing for the text, and the designer sets none.
  Private m_TextLabel As String = ""
  ''' <summary>
  ''' True while the selected image should be drawn: set by focus, mouse down, Enter and enabling,
  ''' cleared by losing focus, mouse up and disabling.
  ''' </summary>
  Private m_bSelected As Boolean
  Private m_bNumberItemType As Boolean
  Private m_oSelectedImage
  Private m_oBackgroundImage

  Private Sub haMediaButton_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) _
    Handles MyBase.Paint
    Call UpdateDisplay(e.Graphics)
  End Sub

  ''' <summary>
  ''' Stretches the chosen image over the whole client area, then draws the caption centered over
  ''' it. The fallbacks are ImageList entries 0 (selected) and 1 (normal), so that list needs two
  ''' images whenever SelectedImage or BackImage is unset.
  ''' </summary>
  Private Sub UpdateDisplay(ByRef oGraphics As Graphics)
    Dim oStringFormattop As New StringFormat
    oStringFormattop.LineAlignment = StringAlignment.Center
    oStringFormattop.Alignment = StringAlignment.Center

    If m_bSelected = True Then
      If IsNothing(m_oSelectedImage) Then
        oGraphics.DrawImage(ImageList1.Images.Item(0), 0, 0, Me.Width, Me.Height)
      Else
        oGraphics.DrawImage(m_oSelectedImage, 0, 0, Me.Width, Me.Height)
      End If
    Else
      If IsNothing(m_oBackgroundImage) Then
        oGraphics.DrawImage(ImageList1.Images.Item(1), 0, 0, Me.Width, Me.Height)
      Else
        oGraphics.DrawImage(m_oBackgroundImage, 0, 0, Me.Width, Me.Height)
      End If
    End If
    If Me.Text <> "" Then
      oGraphics.DrawString(Me.Text, Me.Font, Brushes.White, New RectangleF(0, 0, Me.Width, Me.Height), oStringFormattop)
    End If
    oStringFormattop.Dispose()
  End Sub
  Public Function DrawRoundRect(ByVal x As Integer, ByVal y As Integer, _
                                ByVal width As Integer, ByVal height As Integer, _
                                ByVal radius As Integer) As GraphicsPath

    Dim gp As New GraphicsPath()
    gp.AddLine(x + radius, y, x + width - radius, y)
    gp.AddArc(x + width - radius, y, radius, radius, 270, 90)
    gp.AddLine(x + width, y + radius, x + width, y + height - radius)
    gp.AddArc(x + width - radius, y + height - radius, radius, radius, 0, 90)
    gp.AddLine(x + width - radius, y + height, x + radius, y + height)
    gp.AddArc(x, y + height - radius, radius, radius, 90, 90)
    gp.AddLine(x, y + height - radius, x, y + radius)
    gp.AddArc(x, y, radius, radius, 180, 90)
    gp.CloseFigure()
    Return gp

  End Function
  Public Sub UpdateButton()
    Me.Invalidate()
  End Sub
  Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
    m_bSelected = False
    Invalidate()
  End Sub

  Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
    m_bSelected = True
    Invalidate()
  End Sub

  ''' <summary>
  ''' Only the low byte of keyData is matched, so modifiers are ignored: Shift+Right is Keys.Shift
  ''' (65536) Or Keys.Right (39), and 65575 And 255 gives 39, the same as plain Right.
  ''' </summary>
  Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
    Dim iKey As Integer
    iKey = keyData And 255

    If iKey = m_iLeftKey Then
      ' Left and Up both step focus backward through the parent form's tab stops, wrapping at the
      ' ends; Right and Down step forward.
      Me.ParentForm.SelectNextControl(Me, False, True, False, True)
    Else
      If iKey = m_iRightKey Then
        Me.ParentForm.SelectNextControl(Me, True, True, False, True)
      Else
        If iKey = m_iUpKey Then
          Me.ParentForm.SelectNextControl(Me, False, True, False, True)
        Else
          If iKey = m_iDownKey Then
            Me.ParentForm.SelectNextControl(Me, True, True, False, True)
          Else
            If iKey = m_iEnterKey Then
              m_bSelected = True
              Invalidate()
              ' Enter leaves the button highlighted, unlike a mouse click whose release clears the
              ' highlight.
              RaiseEvent ItemClicked(Me, Text)
            Else
              ' Any other key (Tab, Escape, the form's accept key) goes on to the form.
              Return MyBase.ProcessDialogKey(keyData)
            End If
          End If
        End If
      End If
    End If
    ' True tells the form the key was consumed, so it does not also perform the form's own
    ' handling of that key.
    Return True

  End Function

  Private Sub haMediaButton_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
      Handles MyBase.EnabledChanged
    ' Enabling draws the button highlighted even without focus; disabling clears it.
    If Me.Enabled Then
      m_bSelected = True
    Else
      m_bSelected = False
    End If
    Invalidate()
  End Sub

  Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
    m_bSelected = True
    Me.Invalidate()
    ' ItemClicked passes the caption as its argument.
    RaiseEvent ItemClicked(Me, Text)
  End Sub
  ''' <summary>
  ''' Keeps the caption in its own field; the setter does not repaint, so callers call UpdateButton
  ''' after changing it.
  ''' </summary>
  <Browsable(True)> _
  Overrides Property Text() As String
    Get
      Text = m_TextLabel
    End Get
    Set(ByVal Value As String)
      m_TextLabel = Value
    End Set
  End Property
  ''' <summary>
  ''' Releasing the mouse clears the highlight even if the button keeps focus, so after a click the
  ''' selected image shows only while the button is held.
  ''' </summary>
  Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
    m_bSelected = False
    Invalidate()
  End Sub
  ''' <summary>
  ''' An assigned image takes effect at the next repaint; Nothing restores the ImageList fallback.
  ''' </summary>
  <Browsable(True)> _
  Public Property SelectedImage() As Image
    Get
      SelectedImage = m_oSelectedImage
    End Get
    Set(ByVal Value As Image)
      m_oSelectedImage = Value
    End Set
  End Property
  <Browsable(True)> _
  Public Property BackImage() As Image
    Get
      BackImage = m_oBackgroundImage
    End Get
    Set(ByVal Value As Image)
      m_oBackgroundImage = Value
    End Set
  End Property

End Class
