#Region "Imports"
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms
#End Region

Public Class MenuForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' These keys are copied to the listbox only when ShowMenuToUser runs, so set them before
    ''' calling it.
    ''' </summary>
    Public m_iEnterKey As System.Windows.Forms.Keys
    Public m_iUpKey As System.Windows.Forms.Keys
    Public m_iDownKey As System.Windows.Forms.Keys

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.BackColor = Color.Black

    End Sub

    Public Function ShowMenuToUser(ByVal szStrings() As String, ByVal myLocation As Point) As Integer

        Dim iLoop As Integer
        Dim iReturn As Integer

        'Pass our keystroke info to our listbox
        lstList.m_iDownKey = m_iDownKey
        lstList.m_iEnterKey = m_iEnterKey
        lstList.m_iUpKey = m_iUpKey
        lstList.m_iSelectedItemWidth = 0
        lstList.ItemHeight = m_iItemHeight
        lstList.NumItemsShown = m_NumItemsShown

        'Clear our listbox!
        lstList.ItemsClear()
        For iLoop = 0 To szStrings.Length - 1
            ' Each item is a two-column string array with an empty second column.
            lstList.Items.Add(New String() {szStrings(iLoop), ""})
        Next
        'Setup our initial selected listbox item and update the listbox
        lstList.SelectedIndex = 0
        lstList.UpdateListbox()
        'Now resize our form to accomodate for our list size
        Me.Height = lstList.Height + 2
        ' The list sits at (2, 2), so subtracting 4 leaves a 2-pixel margin on each side.
        lstList.Width = Me.Width - 4
        'Check the popup location on the X axis for the width of the window
        If myLocation.X + Me.Width > Screen.PrimaryScreen.Bounds.Width Then
            ' Shift the menu left so its right edge meets the primary screen's edge; e.g. screen
            ' width 1920, form width 292 and X 1800 give Left 1628.
            Me.Left = Screen.PrimaryScreen.Bounds.Width - Me.Width
        Else
            Me.Left = myLocation.X
        End If
        'Check the popup location onthe Y axis for the height of the menu
        If myLocation.Y + Me.Height > Screen.PrimaryScreen.Bounds.Height Then
            Me.Top = Screen.PrimaryScreen.Bounds.Height - Me.Height
        Else
            Me.Top = myLocation.Y
        End If
        'Wait for the user to select an item from our list
        Me.ShowDialog()

        iReturn = lstList.SelectedIndex
        Return iReturn

    End Function

	Public Property ItemHeight() As Integer
		Get
			Return m_iItemHeight
		End Get
		Set(ByVal Value As Integer)
			m_iItemHeight = Value
		End Set
	End Property

	Public Property NumItemsShown() As Integer
		Get
			Return m_NumItemsShown
		End Get
		Set(ByVal Value As Integer)
			m_NumItemsShown = Value
		End Set
	End Property

    Private m_NumItemsShown As Integer

    Private m_iItemHeight As Integer

    Private Sub lstList_ItemClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstList.ItemClicked
        ' Hiding ends the modal ShowDialog loop without disposing the form, so
        ' lstList.SelectedIndex can still be read afterwards.
        Me.Hide()
    End Sub
End Class
