''' <summary>
''' Check box for the remote control: a box m_iCheckWidth wide, then Text. The keys in m_i*Key
''' move the focus like haMediaButton; the enter key or a click toggles Checked.
''' </summary>
Public Class haMediaCheckbox
    Inherits System.Windows.Forms.UserControl

    Public m_iEnterKey, m_iRightKey, m_iLeftKey, m_iUpKey, m_iDownKey As Keys
    Public m_iCheckWidth As Integer = 30

    Dim m_bChecked As Boolean
    Dim m_bSelected As Boolean

    Public Sub New()
        MyBase.New()
        SetStyle(ControlStyles.DoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint, True)
        ' Arrow navigation skips controls without a tab stop.
        TabStop = True
    End Sub

    Public Property Checked() As Boolean
        Get
            Return m_bChecked
        End Get
        Set(ByVal Value As Boolean)
            ' Does not repaint. Call UpdateCheckbox after changing Checked or Text.
            m_bChecked = Value
        End Set
    End Property

    Public Sub UpdateCheckbox()
        Invalidate()
    End Sub

    Private Sub haMediaCheckbox_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Dim iBox As Integer = m_iCheckWidth - 10
        Dim oBox As New Rectangle(4, (Height - iBox) \ 2, iBox, iBox)
        Dim oStringFormat As New StringFormat
        oStringFormat.LineAlignment = StringAlignment.Center

        ' Selected: a blue background like haMediaComboBox's field
        If m_bSelected Then e.Graphics.FillRectangle(New SolidBrush(Color.FromArgb(33, 63, 125)), ClientRectangle)
        e.Graphics.DrawRectangle(New Pen(Color.White, 2), oBox)
        If m_bChecked Then
            oBox.Inflate(-4, -4)
            e.Graphics.FillRectangle(New SolidBrush(Color.DodgerBlue), oBox)
        End If
        e.Graphics.DrawString(Text, Font, New SolidBrush(Color.White), New RectangleF(m_iCheckWidth, 0, Width - m_iCheckWidth, Height), oStringFormat)
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        m_bSelected = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        m_bSelected = True
        Invalidate()
    End Sub

    Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Dim keyCode As Integer = keyData And 255

        If keyCode = m_iLeftKey Or keyCode = m_iUpKey Then
            ParentForm.SelectNextControl(Me, False, True, False, True)
        ElseIf keyCode = m_iRightKey Or keyCode = m_iDownKey Then
            ParentForm.SelectNextControl(Me, True, True, False, True)
        ElseIf keyCode = m_iEnterKey Then
            m_bChecked = Not m_bChecked
            Invalidate()
        Else
            ' Any other key (Tab, Escape, the form's accept key) goes on to the form.
            Return MyBase.ProcessDialogKey(keyData)
        End If
        Return True
    End Function

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        Focus()
        m_bChecked = Not m_bChecked
        Invalidate()
    End Sub

End Class
