' Draws a one-row spinner: a caption on the left, the current entry of a 1-based Collection in a
' shaded box, then a "+" button that moves to the next entry and a "-" button that moves back. The
' current position, the highlighted button and the focus flag are shared by the paint path, the
' key handler and the mouse handler. The handlers change that state and invalidate so
' UpdateDisplay redraws, and each step raises ItemClicked with the new 1-based position. After
' changing Text, Width or ItemHeight, callers run UpdateComboBox so the column widths are
' recomputed.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.Drawing.drawing2d.GraphicsPath
Imports System.Runtime.InteropServices
Public Class haMediaComboBox
    Public Event Doubleclicked(ByVal sender As Object, ByVal iSelected As Integer)
    ''' <summary>
    ''' ItemClicked sends the 1-based position, one more than SelectedIndex.
    ''' </summary>
    Public Event ItemClicked(ByVal sender As Object, ByVal e As Integer)

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        ' A non-empty caption is forced so the label column has a measurable width.
        If Me.Text = "" Then
            Me.Text = "Label"
        End If
        m_iButtonWidth = 30
        m_iGap = 2
        ' Columns left to right are label, gap, item box, gap, "+" button, gap, "-" button, and
        ' the item box gets what is left. With Width 300, label 60, buttons 30 and gap 2, the item
        ' box is 300 - 60 - 6 - 60 = 174.
        m_iLabelWidth = Me.CreateGraphics.MeasureString(Me.Text, Me.Font).Width + 3
        m_iItemWidth = Me.Width - m_iButtonWidth * 2 - 3 * m_iGap - m_iLabelWidth
        m_iItemStart = 1
        m_iCurrentItem = 1


        m_oGraphics = Me.CreateGraphics()
        m_oGraphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
        m_iButtonHighlighted = 1
        m_iItemHeight = 35

        ' The control's height is pinned to the item height; UpdateComboBox reapplies it after
        ' ItemHeight changes.
        Me.Height = m_iItemHeight
        Me.TabStop = True

        m_bSelected = False
        Invalidate()
    End Sub

    ''' <summary>
    ''' Entries are read by 1-based index, as Collection requires, which is why positions start at
    ''' 1.
    ''' </summary>
    Private m_oItemStrings As New Collection
    Private m_iItemHeight As Integer
    Public m_iLabelWidth As Integer
    Public m_iButtonWidth As Integer
    Public m_iGap As Integer
    ''' <summary>
    ''' 1-based position of the shown entry, kept between 1 and Items.Count by the key and mouse
    ''' handlers.
    ''' </summary>
    Private m_iCurrentItem As Integer
    Private m_iPreviousIndex As Integer
    Private m_iItemStart As Integer
    ''' <summary>
    ''' 1 highlights the "+" button and 2 highlights the "-" button; Left and Right move it and
    ''' Enter presses it.
    ''' </summary>
    Private m_iButtonHighlighted As Integer
    Private m_iItemWidth As Integer
    Private m_oGraphics As Graphics
    Public m_iEnterKey As Keys
    Public m_iRightKey As Keys
    Public m_iLeftKey As Keys
    Public m_iUpKey As Keys
    Public m_iDownKey As Keys
    Private m_szApplicationRootPath As String
    ''' <summary>
    ''' Set by focus or a mouse press; when False, both buttons are drawn dimmed.
    ''' </summary>
    Private m_bSelected As Boolean
    Private m_bNumberItemType As Boolean

    ''' <summary>
    ''' Font the caption is drawn with, and measured with in UpdateComboBox.
    ''' </summary>
    Private oLabelFont As New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))

    Private Sub haMediaComboBox_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) _
        Handles MyBase.Paint
        e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
        Call UpdateDisplay(e.Graphics, m_bSelected)
    End Sub

    Public Property ItemHeight() As Integer
        Get
            ItemHeight = m_iItemHeight
        End Get
        Set(ByVal Value As Integer)
            m_iItemHeight = Value
        End Set
    End Property

    Public Property ItemTypeIsNumber() As Boolean
        Get
            ItemTypeIsNumber = m_bNumberItemType
        End Get
        Set(ByVal Value As Boolean)
            m_bNumberItemType = Value
        End Set
    End Property
    ''' <summary>
    ''' Converts between the 0-based index callers use and the 1-based position: SelectedIndex = 0
    ''' stores position 1. There is no range check or repaint here.
    ''' </summary>
    <Browsable(False)> _
     Public Property SelectedIndex() As Integer
        Get
            Return m_iCurrentItem - 1
        End Get
        Set(ByVal Value As Integer)
            m_iCurrentItem = Value + 1
        End Set
    End Property
    ''' <summary>
    ''' Plain storage; nothing in this class writes it.
    ''' </summary>
    <Browsable(False)> _
    Public Property PreviousIndex() As Integer
        Get
            Return m_iPreviousIndex
        End Get
        Set(ByVal Value As Integer)
            m_iPreviousIndex = Value
        End Set
    End Property

    ''' <summary>
    ''' Set to 1 in the constructor and by ItemsClear, and changed nowhere else in this class.
    ''' </summary>
    Public ReadOnly Property StartIndex() As Integer
        Get
            Return m_iItemStart
        End Get
        End Property
        ''' <summary>
        ''' Replacing the collection leaves the current position unchanged. Nothing is drawn while
        ''' that position exceeds the new Count, so callers reset SelectedIndex for a shorter list.
        ''' </summary>
        Public Property Items() As Collection
            Get
                Items = m_oItemStrings
            End Get
            Set(ByVal Value As Collection)
                m_oItemStrings = Value
            End Set
        End Property


        ''' <summary>
        ''' Paints nothing at all, not even the caption, unless the position lies within a non-empty
        ''' list.
        ''' </summary>
        Private Sub UpdateDisplay(ByRef oGraphics As Graphics, Optional ByVal bShowSelected As Boolean = True)
            Dim oStringFormat As New StringFormat
            Dim oStringFormattop As New StringFormat
            Dim oButtonFont

            oButtonFont = New System.Drawing.Font("Arial", 24, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))

            oStringFormattop.Alignment = StringAlignment.Center
            oStringFormattop.LineAlignment = StringAlignment.Center
            oStringFormattop.FormatFlags = StringFormatFlags.LineLimit
            oStringFormat.Alignment = StringAlignment.Center
            oStringFormat.LineAlignment = StringAlignment.Center
            oStringFormat.Trimming = StringTrimming.EllipsisCharacter
            If (m_iCurrentItem <= m_oItemStrings.Count And m_oItemStrings.Count > 0) Then

                oGraphics.DrawString(Me.Text, oLabelFont, New SolidBrush(Color.Turquoise), New RectangleF(0, 0, m_iLabelWidth, m_iItemHeight), oStringFormattop)

                ' Shaded box behind the entry; the entry text is trimmed with an ellipsis when it
                ' does not fit the item width.
                oGraphics.FillRectangle(New SolidBrush(Color.FromArgb(150, 33, 63, 125)), New RectangleF(m_iLabelWidth + m_iGap, 2, m_iItemWidth, m_iItemHeight - 4))
                oGraphics.DrawString(Me.m_oItemStrings(m_iCurrentItem), Me.Font, New SolidBrush(Color.White), New RectangleF(m_iLabelWidth + m_iGap, 0, m_iItemWidth, m_iItemHeight - 2), oStringFormat)
                ' With the focus flag set, the ImageList's first image marks the highlighted
                ' button and the other button gets a darker translucent fill; without it, both
                ' buttons get the fill.
                If bShowSelected Then
                    If m_iButtonHighlighted = 2 Then
                        ' Highlight 2 puts the image on the "-" column at item + label + 3 gaps +
                        ' button, e.g. 174 + 60 + 6 + 30 = 270 with the widths above, and dims the
                        ' "+" column at 238.
                        oGraphics.DrawImage(ImageList1.Images.Item(0), m_iItemWidth + m_iLabelWidth + 3 * m_iGap + m_iButtonWidth, 0, m_iButtonWidth, m_iItemHeight)
                        oGraphics.FillRectangle(New SolidBrush(Color.FromArgb(200, 33, 63, 125)), New RectangleF(m_iLabelWidth + 2 * m_iGap + m_iItemWidth, 0, m_iButtonWidth, m_iItemHeight))
                    Else
                        oGraphics.DrawImage(ImageList1.Images.Item(0), m_iItemWidth + m_iLabelWidth + 2 * m_iGap, 0, m_iButtonWidth, m_iItemHeight)
                        oGraphics.FillRectangle(New SolidBrush(Color.FromArgb(200, 33, 63, 125)), New RectangleF(m_iLabelWidth + 3 * m_iGap + m_iItemWidth + m_iButtonWidth, 0, m_iButtonWidth, m_iItemHeight))
                    End If
                Else
                    oGraphics.FillRectangle(New SolidBrush(Color.FromArgb(200, 33, 63, 125)), New RectangleF(m_iLabelWidth + 2 * m_iGap + m_iItemWidth, 0, m_iButtonWidth, m_iItemHeight))
                    oGraphics.FillRectangle(New SolidBrush(Color.FromArgb(200, 33, 63, 125)), New RectangleF(m_iLabelWidth + 3 * m_iGap + m_iItemWidth + m_iButtonWidth, 0, m_iButtonWidth, m_iItemHeight))
                End If

                ' At the last entry only "-" is drawn. This check comes first, so a one-entry list
                ' also shows only "-". Otherwise the first entry shows only "+", and every other
                ' entry shows both.
                If m_iCurrentItem = m_oItemStrings.Count Then
                    oGraphics.DrawString("-", oButtonFont, New SolidBrush(Color.White), New RectangleF(m_iItemWidth + m_iLabelWidth + m_iButtonWidth + 3 * m_iGap, 0, m_iButtonWidth, m_iItemHeight), oStringFormattop)
                Else

                    If m_iCurrentItem = 1 Then
                        oGraphics.DrawString("+", oButtonFont, New SolidBrush(Color.White), New RectangleF(m_iItemWidth + m_iLabelWidth + 2 * m_iGap, 0, m_iButtonWidth, m_iItemHeight), oStringFormattop)
                    Else
                        oGraphics.DrawString("-", oButtonFont, New SolidBrush(Color.White), New RectangleF(m_iItemWidth + m_iLabelWidth + m_iButtonWidth + 3 * m_iGap, 0, m_iButtonWidth, m_iItemHeight), oStringFormattop)
                        oGraphics.DrawString("+", oButtonFont, New SolidBrush(Color.White), New RectangleF(m_iItemWidth + m_iLabelWidth + 2 * m_iGap, 0, m_iButtonWidth, m_iItemHeight), oStringFormattop)
                    End If
                End If
            End If
            ' The 24-point button font is built on every paint and disposed here.
            oButtonFont.Dispose()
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

        ''' <summary>
        ''' Count is read once when the loop starts, and each pass removes the current first entry,
        ''' so a list of 3 takes three removals of index 1 and ends empty. Positions reset to 1, and
        ''' no repaint is requested.
        ''' </summary>
        Public Sub ItemsClear()
            Dim i As Integer
            For i = 0 To m_oItemStrings.Count - 1
                m_oItemStrings.Remove(1)
            Next

            m_iItemStart = 1
            m_iCurrentItem = 1

        End Sub

        ''' <summary>
        ''' Recomputes the layout from the current Text, Width and ItemHeight, then repaints. It
        ''' disposes m_oGraphics first, which relies on the constructor having created it.
        ''' </summary>
        Public Sub UpdateComboBox()
            m_oGraphics.Dispose()

            Me.Height = m_iItemHeight

            m_oGraphics = Me.CreateGraphics
            m_oGraphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias


            Using oMeasure As Graphics = Me.CreateGraphics
                ' Measured with the label font so the column matches the caption as drawn; the +3
                ' adds padding.
                m_iLabelWidth = oMeasure.MeasureString(Me.Text, oLabelFont).Width + 3
            End Using
            m_iItemWidth = Me.Width - m_iButtonWidth * 2 - 3 * m_iGap - m_iLabelWidth

            Me.Invalidate()
        End Sub

        Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
            m_bSelected = False
            Invalidate()
        End Sub

        Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
            m_bSelected = True

            ' No "+" glyph is drawn at the last entry, so focus arriving there highlights "-"
            ' instead.
            If m_iButtonHighlighted = 1 And m_iCurrentItem = m_oItemStrings.Count Then
                m_iButtonHighlighted = 2
            End If
            Invalidate()
        End Sub

        Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
            Dim iKey As Integer
            ' Only the low byte of keyData is compared, so held modifiers such as Shift do not
            ' change which key matches.
            iKey = keyData And 255

            If iKey = m_iLeftKey Then
                ' Left leaves the control when "+" is already highlighted or the position is the
                ' last entry; otherwise it moves the highlight from "-" to "+".
                If m_iButtonHighlighted = 1 Or m_iCurrentItem = m_oItemStrings.Count Then
                    Me.ParentForm.SelectNextControl(Me, False, True, False, True)
                Else
                    m_iButtonHighlighted = 1
                    Invalidate()
                End If
            Else
                If iKey = m_iRightKey Then
                    ' Right mirrors Left: it leaves when "-" is highlighted or the position is the
                    ' first entry, and otherwise highlights "-".
                    If m_iButtonHighlighted = 2 Or m_iCurrentItem = 1 Then
                        Me.ParentForm.SelectNextControl(Me, True, True, False, True)
                    Else
                        m_iButtonHighlighted = 2
                        Invalidate()
                    End If
                Else
                    If iKey = m_iUpKey Then
                        Me.ParentForm.SelectNextControl(Me, False, True, False, True)
                    Else
                        If iKey = m_iDownKey Then
                            Me.ParentForm.SelectNextControl(Me, True, True, False, True)
                        Else
                            If iKey = m_iEnterKey Then

                                ' Enter presses the highlighted button: "-" steps back and "+"
                                ' steps forward.
                                If m_iButtonHighlighted = 2 Then
                                    If m_iCurrentItem = 1 Then
                                        ' There is no entry to step to, so False reports the key
                                        ' unhandled and no event is raised.
                                        Return False
                                    Else
                                        m_iCurrentItem = m_iCurrentItem - 1
                                        ' At the first entry no "-" is drawn, so the highlight
                                        ' jumps to "+".
                                        If m_iCurrentItem = 1 Then
                                            m_iButtonHighlighted = 1
                                        End If
                                    End If
                                Else
                                    If m_iCurrentItem >= m_oItemStrings.Count Then
                                        Return False
                                    Else
                                        ' With 3 entries at position 2 and "+" highlighted, Enter
                                        ' gives 3, which equals Count, so the highlight moves to
                                        ' "-" because "+" is no longer drawn.
                                        m_iCurrentItem = m_iCurrentItem + 1
                                        If m_iCurrentItem = m_oItemStrings.Count Then
                                            m_iButtonHighlighted = 2
                                        End If
                                    End If
                                End If
                                Invalidate()
                                ' Raised only when the position actually changed.
                                RaiseEvent ItemClicked(Me, m_iCurrentItem)
                            Else
                                ' Any other key (Tab, Escape, the form's accept key) goes on to
                                ' the form.
                                Return MyBase.ProcessDialogKey(keyData)
                            End If
                        End If
                    End If
                End If
            End If
            ' True marks the arrow and Enter keys as consumed so the form does not also act on
            ' them.
            Return True

        End Function

        Private Sub haMediaComboBox_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
          Handles MyBase.EnabledChanged

            ' Only repaints; unlike the button, enabling does not change the focus flag.
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
            m_bSelected = True

            ' Hit test by x. With the widths above, x > 174 + 60 + 30 + 2 = 266 is the "-" side
            ' and x from 237 to 266 is the "+" side. Clicks on the label or item box only set the
            ' focus flag.
            If e.X > m_iItemWidth + m_iLabelWidth + m_iButtonWidth + m_iGap Then
                If m_iCurrentItem > 1 Then
                    m_iCurrentItem = m_iCurrentItem - 1
                Else
                    ' Already at the first entry, so it leaves without repainting or raising
                    ' ItemClicked.
                    Exit Sub
                End If
                ' After stepping back, "+" is highlighted at the first entry and "-" otherwise.
                If m_iCurrentItem = 1 Then
                    m_iButtonHighlighted = 1
                Else
                    m_iButtonHighlighted = 2
                End If
                Me.Invalidate()
                RaiseEvent ItemClicked(Me, m_iCurrentItem)
            Else

                If e.X > m_iItemWidth + m_iLabelWidth + m_iGap Then
                    If m_iCurrentItem < m_oItemStrings.Count Then
                        m_iCurrentItem = m_iCurrentItem + 1
                    Else
                        Exit Sub
                    End If
                    ' After stepping forward, "-" is highlighted at the last entry and "+"
                    ' otherwise.
                    If m_iCurrentItem = m_oItemStrings.Count Then
                        m_iButtonHighlighted = 2
                    Else
                        m_iButtonHighlighted = 1
                    End If
                    Me.Invalidate()
                    RaiseEvent ItemClicked(Me, m_iCurrentItem)
                End If
            End If
        End Sub

        Private Sub ComboBoxForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        End Sub

        ''' <summary>
        ''' Releasing the mouse clears the focus flag even if the control keeps focus, so both
        ''' buttons are drawn dimmed until the next focus change or press.
        ''' </summary>
        Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
            m_bSelected = False
            Invalidate()
        End Sub
    End Class
