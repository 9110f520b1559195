''' <summary>
''' Text field for the remote control. The keys in the *Key properties move the focus like
''' haMediaButton; the enter key or a click edits Text on frmEntry, the on-screen keyboard, placed
''' at the bottom of m_ScreenSize.
''' </summary>
Public Class haMediaTextbox
    Inherits System.Windows.Forms.UserControl

    Public Property EnterKey As Keys
    Public Property RightKey As Keys
    Public Property LeftKey As Keys
    Public Property UpKey As Keys
    Public Property DownKey As Keys
    Public m_ScreenSize As Rectangle

    Dim m_bSelected As Boolean

    Public Sub New()
        MyBase.New()
        SetStyle(ControlStyles.DoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint, True)
        TabStop = True
    End Sub

    ''' <summary>
    ''' Text does not repaint; call this after changing it.
    ''' </summary>
    Public Sub UpdateTextbox()
        Invalidate()
    End Sub

    Private Sub haMediaTextbox_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Dim oStringFormat As New StringFormat
        oStringFormat.LineAlignment = StringAlignment.Center
        oStringFormat.Trimming = StringTrimming.EllipsisCharacter

        e.Graphics.FillRectangle(New SolidBrush(Color.FromArgb(33, 63, 125)), ClientRectangle)
        ' Selected: a frame in the colour of frmEntry's selected key
        If m_bSelected Then e.Graphics.DrawRectangle(New Pen(Color.DodgerBlue, 4), 2, 2, Width - 4, Height - 4)
        e.Graphics.DrawString(Text, Font, New SolidBrush(Color.White), New RectangleF(4, 0, Width - 8, Height), oStringFormat)
    End Sub

    ''' <summary>
    ''' Shows the keyboard over the bottom of m_ScreenSize. Its history arrows offer the text the
    ''' field had before.
    ''' </summary>
    Private Sub EditText()
        Dim oEntry As New frmEntry
        Dim oPrevious As New ComboBox
        Dim szText As String = Text

        oEntry.m_iEnterKey = EnterKey
        oEntry.m_iLeftKey = LeftKey
        oEntry.m_iRightKey = RightKey
        oEntry.m_iUpKey = UpKey
        oEntry.m_iDownKey = DownKey
        oPrevious.Items.Add(szText)
        oEntry.GetTextFromUser(szText, "", New Point(m_ScreenSize.Left, m_ScreenSize.Bottom - 272), m_ScreenSize.Width, oPrevious.Items, IntPtr.Zero)
        oEntry.Dispose()
        Text = szText
        Invalidate()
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

        If keyCode = LeftKey Or keyCode = UpKey Then
            ParentForm.SelectNextControl(Me, False, True, False, True)
        ElseIf keyCode = RightKey Or keyCode = DownKey Then
            ParentForm.SelectNextControl(Me, True, True, False, True)
        ElseIf keyCode = EnterKey Then
            EditText()
        Else
            ' Any other key (Tab, Escape, the form's accept key) goes on to the form.
            Return MyBase.ProcessDialogKey(keyData)
        End If
        Return True
    End Function

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        Focus()
        EditText()
    End Sub

End Class
