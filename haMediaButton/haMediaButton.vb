' A custom Windows Forms button that stretches one of two images over its whole area and centres
' its text on top in white. The flag m_bSelected decides which image is drawn. Focus changes,
' mouse presses and releases, the Enter key and enabling or disabling all set or clear that flag,
' then call Invalidate so that the next Paint picks the matching image. Configurable keys move
' focus among the parent form's controls. The Enter key or a mouse press raises ItemClicked with
' the button's text.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Partial Public Class haMediaButton

    Public Event ItemClicked(ByVal sender As Object, ByVal e As String)
    Public Event Doubleclicked(ByVal sender As Object, ByVal iSelected As Integer)

    Dim m_oGraphics As Graphics

    ''' <summary>
    ''' Each key stays Keys.None until the host assigns it, and ProcessDialogKey compares the
    ''' pressed key against these fields.
    ''' </summary>
    Public m_iEnterKey, m_iRightKey, m_iLeftKey, m_iUpKey, m_iDownKey As Keys

    Dim m_szApplicationRootPath As String

    Dim m_TextLabel As String


    Dim m_bSelected As Boolean

    Dim m_bNumberItemType As Boolean

    Dim m_oSelectedImage As Object
    Dim m_oBackgroundImage As Object

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        ' SelectNextControl is called with tabStopOnly True, so this setting lets keyboard
        ' navigation land on the button.
        TabStop = True

        m_bSelected = False

        Invalidate()


    End Sub

    ' kleine Event Wrapper

    Private Sub haMediaButton_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        UpdateDisplay(e.Graphics)
    End Sub

    ''' <summary>
    ''' A SelectedImage or BackImage that has been set wins over the list images. The text is drawn
    ''' last so it sits over the image, centred both ways across the full control.
    ''' </summary>
    Private Sub UpdateDisplay(ByRef oGraphics As Graphics)

        Dim oStringFormat As StringFormat

        oStringFormat = New StringFormat

        oStringFormat.LineAlignment = StringAlignment.Center
        oStringFormat.Alignment = StringAlignment.Center


        ' is the item selected
        If m_bSelected Then
            If IsNothing(m_oSelectedImage) Then
                ' With no SelectedImage, image 0 of the list is the highlight. Either image is
                ' stretched to the control size, which starts at 160x40.
                ' The image list hands out a copy of its image on each read.
                Using oImage As Image = ImageList1.Images(0)
                    oGraphics.DrawImage(oImage, 0, 0, Width, Height)
                End Using
            Else
                oGraphics.DrawImage(m_oSelectedImage, 0, 0, Width, Height)
            End If
        Else
            ' draw back image
            If IsNothing(m_oBackgroundImage) Then
                ' Image 1 of the list is the unselected background when no BackImage is set.
                Using oImage As Image = ImageList1.Images(1)
                    oGraphics.DrawImage(oImage, 0, 0, Width, Height)
                End Using
            Else
                oGraphics.DrawImage(m_oBackgroundImage, 0, 0, Width, Height)
            End If
        End If

        ' the text
        If Text <> "" Then
            oGraphics.DrawString(Text, _
             Me.Font, Brushes.White, _
             New RectangleF(0, 0, Width, Height), oStringFormat)
        End If

    End Sub

    ''' <summary>
    ''' Builds a closed outline clockwise from the top-left: top edge, top-right arc, right edge,
    ''' bottom-right arc, bottom edge, bottom-left arc, left edge, top-left arc. With x=0, y=0,
    ''' width=100, height=40 and radius=10, the top edge runs from 10 to 90. Each call returns a new
    ''' path.
    ''' </summary>
    Public Function DrawRoundRect(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal radius As Integer) As System.Drawing.Drawing2D.GraphicsPath

        Dim gp As GraphicsPath = New GraphicsPath
        ' get a instance of GraphicsPath.
        gp.AddLine(x + radius, y, x + width - radius, y)
        ' top side
        gp.AddArc(x + width - radius, y, radius, radius, 270, 90)
        ' Corner
        gp.AddLine(x + width, y + radius, x + width, y + height - radius)
        ' right side
        gp.AddArc(x + width - radius, y + height - radius, radius, radius, 0, 90)
        ' corner
        gp.AddLine(x + width - radius, y + height, x + radius, y + height)
        ' bottom side
        gp.AddArc(x, y + height - radius, radius, radius, 90, 90)
        ' corner
        gp.AddLine(x, y + height - radius, x, y + radius)
        ' left side
        gp.AddArc(x, y, radius, radius, 180, 90)
        ' corner
        gp.CloseFigure()
        ' end the figure
        Return gp

    End Function

    ''' <summary>
    ''' Their setters don't invalidate, so call this after changing Text, SelectedImage or
    ''' BackImage.
    ''' </summary>
    Public Sub UpdateButton()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Clearing the flag on focus loss returns a button left by keyboard navigation to its
    ''' background image.
    ''' </summary>
    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        MyBase.OnLostFocus(e)
        m_bSelected = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        MyBase.OnGotFocus(e)
        m_bSelected = True
        Invalidate()
    End Sub
    'Function to handle key pressing events
    Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Dim keyCode As Integer

        ' Masking with 255 drops the modifier bits, which Keys keeps above the low byte. For
        ' example, Shift+Left (37 plus 65536) becomes 37 and still matches Keys.Left.
        keyCode = keyData And 255

        If keyCode = m_iLeftKey Then
            ' The arguments are: backward, tab stops only, no nested controls, wrap around. Left
            ' and Up both step back, while Right and Down step forward.
            ParentForm.SelectNextControl(Me, False, True, False, True)

        ElseIf keyCode = m_iRightKey Then
            ParentForm.SelectNextControl(Me, True, True, False, True)

        ElseIf keyCode = m_iUpKey Then
            ParentForm.SelectNextControl(Me, False, True, False, True)

        ElseIf keyCode = m_iDownKey Then
            ' move to next control in tab order
            ParentForm.SelectNextControl(Me, True, True, False, True)

        ElseIf keyCode = m_iEnterKey Then

            m_bSelected = True
            Invalidate()

            RaiseEvent ItemClicked(Me, Text)

        Else
            ' Any other key (Tab, Escape, the form's accept key) goes on to the form.
            Return MyBase.ProcessDialogKey(keyData)
        End If
        ' True marks the key as handled, so the form never receives navigation or Enter keys.
        Return True

    End Function

    ''' <summary>
    ''' Enabling highlights the button as selected even without focus, and disabling clears the
    ''' highlight.
    ''' </summary>
    Private Sub haMediaButton_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.EnabledChanged
        If (Enabled = True) Then
            m_bSelected = True
        Else
            m_bSelected = False
        End If

        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        m_bSelected = True
        Invalidate()

        ' Fires on press, not release, for any mouse button. OnMouseUp then clears the highlight
        ' even if the button keeps focus.
        RaiseEvent ItemClicked(Me, Text)

    End Sub

    ''' <summary>
    ''' The text is kept in its own field instead of the base property, so this setter does not
    ''' reach the base class's text handling.
    ''' </summary>
    <Browsable(True)> _
    Public Overrides Property Text() As String
        Get
            Return m_TextLabel
        End Get
        Set(ByVal Value As String)
            m_TextLabel = Value
        End Set
    End Property

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseUp(e)
        m_bSelected = False
        Invalidate()
    End Sub


    ''' <summary>
    ''' Stored as Object and cast back on read. Setting Nothing restores the image-list fallback in
    ''' UpdateDisplay.
    ''' </summary>
    <Browsable(True)> _
     Public Property SelectedImage() As Image
        Get
            Return CType(m_oSelectedImage, Image)
        End Get
        Set(ByVal oImage As Image)
            m_oSelectedImage = oImage
        End Set
    End Property

    <Browsable(True)> _
     Public Property BackImage() As Image
        Get
            Return CType(m_oBackgroundImage, Image)
        End Get
        Set(ByVal oImage As Image)
            m_oBackgroundImage = oImage
        End Set
    End Property

End Class
