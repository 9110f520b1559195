Option Strict On
Option Explicit On
Friend Class DialogForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sets this form as the shared default instance while DefInstance is building it, or when it
    ''' is the type that declares the program's entry point; in any other case the default instance
    ''' is left unchanged.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        If m_vb6FormDefInstance Is Nothing Then
            If m_InitializingDefInstance Then
                m_vb6FormDefInstance = Me
            Else
                Try
                    ' If the assembly has no entry point, EntryPoint is Nothing and the member
                    ' access throws, which the empty Catch swallows.
                    If System.Reflection.Assembly.GetExecutingAssembly.EntryPoint.DeclaringType Is Me.GetType Then
                        m_vb6FormDefInstance = Me
                    End If
                Catch
                End Try
            End If
        End If
        InitializeComponent()
    End Sub

    Private Shared m_vb6FormDefInstance As DialogForm
    Private Shared m_InitializingDefInstance As Boolean
    ''' <summary>
    ''' Creates the form lazily, and again after the previous instance is disposed; the flag set
    ''' around the constructor makes the new form register itself.
    ''' </summary>
    Public Shared Property DefInstance() As DialogForm
        Get
            If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
                m_InitializingDefInstance = True
                m_vb6FormDefInstance = New DialogForm()
                m_InitializingDefInstance = False
            End If
            DefInstance = m_vb6FormDefInstance
        End Get
        Set(ByVal Value As DialogForm)
            m_vb6FormDefInstance = Value
        End Set
    End Property
    ''' <summary>
    ''' Copies the form's key bindings to both buttons and takes their captions from
    ''' szTextStrings(0) and (1), so a passed array needs at least two elements.
    ''' </summary>
    Public Function ShowDialogToUser(ByVal szUserText As String, Optional ByVal bOkBox As Boolean = False, Optional ByVal szTextStrings() As String = Nothing) As DialogResult
        Me.cmdYes.m_iLeftKey = Me.m_iLeftKey
        Me.cmdYes.m_iRightKey = Me.m_iRightKey
        Me.cmdYes.m_iEnterKey = Me.m_iEnterKey
        If Not IsNothing(szTextStrings) Then
            Me.cmdYes.Text = szTextStrings(0)
        Else
            Me.cmdYes.Text = "Yes"
        End If
        Me.cmdYes.UpdateButton()
        Me.cmdNo.m_iLeftKey = Me.m_iLeftKey
        Me.cmdNo.m_iRightKey = Me.m_iRightKey
        Me.cmdNo.m_iEnterKey = Me.m_iEnterKey
        If Not IsNothing(szTextStrings) Then
            Me.cmdNo.Text = szTextStrings(1)
        Else
            Me.cmdNo.Text = "No"
        End If
        Me.cmdNo.UpdateButton()
        ' An OK box hides both buttons and starts the result at OK; otherwise Yes is preselected.
        If bOkBox Then
            Me.cmdYes.Visible = False
            Me.cmdNo.Visible = False
            m_oDialogResult = System.Windows.Forms.DialogResult.OK
        Else
            Me.cmdYes.Visible = True
            Me.cmdNo.Visible = True
            m_oDialogResult = System.Windows.Forms.DialogResult.Yes
        End If
        Me.lblUserText.Visible = True
        Me.lblUserText.Text = szUserText
        Me.cmdYes.Focus()
        ' Spans the rectangle horizontally and centres the form vertically in it: a Top of 100,
        ' Height of 400 and form Height of 120 give 100 + 200 - 60 = 240.
        Me.Left = Me.m_oRectangle.Left
        Me.Width = Me.m_oRectangle.Width
        Me.Top = CInt((Me.m_oRectangle.Height / 2 + Me.m_oRectangle.Top) - Me.Height / 2)
        Try
            Me.cmdYes.UpdateButton()
            Me.cmdNo.UpdateButton()
            ShowDialog()
        Catch
            Debug.WriteLine(Err.Description)
        End Try
        ' Returns the tracked field, not ShowDialog's value, so keys and clicks decide the result.
        Return Me.m_oDialogResult

    End Function
    Public m_iLeftKey, m_iRightKey, m_iEnterKey As Keys
    Public m_oRectangle As Rectangle
    Private m_oDialogResult As DialogResult
    Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Dim iKey As Integer
        ' Keeps only the low byte of the key code, so modifier flags are dropped and Shift+Enter
        ' still matches the Enter binding.
        iKey = keyData And &HFF
        ' Enter commits the pending choice; setting DialogResult ends the modal ShowDialog.
        If iKey = Me.m_iEnterKey Then
            Me.DialogResult = Me.m_oDialogResult
            Me.Hide()
        ElseIf iKey = Me.m_iLeftKey Then
            Me.m_oDialogResult = DialogResult.Yes
            Me.cmdYes.Focus()
        ElseIf iKey = Me.m_iRightKey Then
            Me.m_oDialogResult = DialogResult.No

            Me.cmdNo.Focus()
        End If

    End Function
    Private Sub DialogForm_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        ' Hit-tests the click point in the form's client coordinates against the two buttons.
        If Me.GetChildAtPoint(New System.Drawing.Point(e.X, e.Y)) Is Me.cmdYes Then
            m_oDialogResult = System.Windows.Forms.DialogResult.Yes
            Me.DialogResult = m_oDialogResult
            Me.Hide()
        ElseIf Me.GetChildAtPoint(New System.Drawing.Point(e.X, e.Y)) Is Me.cmdNo Then
            m_oDialogResult = System.Windows.Forms.DialogResult.No
            Me.DialogResult = m_oDialogResult
            Me.Hide()
        End If
    End Sub

    Private Sub DialogForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Repeats the placement from ShowDialogToUser for the form's first load.
        Me.Left = Me.m_oRectangle.Left
        Me.Width = Me.m_oRectangle.Width
        Me.Top = CInt((Me.m_oRectangle.Height / 2 + Me.m_oRectangle.Top) - Me.Height / 2)
        Me.Invalidate()
        Me.Focus()
    End Sub

    Private Sub DialogForm_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Dim oControl As Control
        ' Invalidates each child control whenever the form paints, so the children redraw with it.
        For Each oControl In Controls
            oControl.Invalidate()
        Next
    End Sub

    ''' <summary>
    ''' One handler serves both buttons; the sender decides whether the result is Yes or No.
    ''' </summary>
    Private Sub cmdYes_ItemClicked(ByVal sender As Object, ByVal e As String) Handles cmdYes.ItemClicked, cmdNo.ItemClicked
        If sender Is Me.cmdYes Then
            m_oDialogResult = System.Windows.Forms.DialogResult.Yes
            Me.DialogResult = m_oDialogResult
            Me.Hide()
        ElseIf sender Is Me.cmdNo Then
            m_oDialogResult = System.Windows.Forms.DialogResult.No
            Me.DialogResult = m_oDialogResult
            Me.Hide()
        End If
    End Sub
End Class
