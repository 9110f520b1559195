''' <summary>
''' Drives CoolListBox through its protected key and mouse handlers, which Run reaches by
''' reflection, and checks SelectedIndex and StartIndex after each step. The arrow keys and Enter go
''' through ProcessDialogKey, while the page keys go through OnKeyDown. Read together, the
''' assertions treat StartIndex as one more than the index of the top shown row. For example, with
''' three rows shown, selecting item 3 gives StartIndex 2, so the rows show items 1 to 3.
''' </summary>
Public Class CoolListBoxTests

    ''' <summary>
    ''' The tests press ordinary Keys values, so the list's key fields are set to those same values
    ''' here. Each item is a two-string object array.
    ''' </summary>
    Private Shared Function NewList(ByVal iCount As Integer, ByVal iShown As Integer) As CoolListbox.CoolListbox.CoolListBox
        Dim oList As New CoolListbox.CoolListbox.CoolListBox()
        oList.m_iUpKey = Keys.Up
        oList.m_iDownKey = Keys.Down
        oList.m_iEnterKey = Keys.Enter
        oList.m_iPageUpKey = Keys.PageUp
        oList.m_iPageDownKey = Keys.PageDown
        oList.ItemHeight = 40
        oList.NumItemsShown = iShown
        For i As Integer = 1 To iCount
            oList.Items.Add(New Object() {"Item " & i, "Value " & i})
        Next
        Return oList
    End Function

    Private Shared Sub Press(ByVal oList As Control, ByVal key As Keys)
        Run(oList, "ProcessDialogKey", key)
    End Sub

    Private Shared Sub KeyDown(ByVal oList As Control, ByVal key As Keys)
        Run(oList, "OnKeyDown", New KeyEventArgs(key))
    End Sub

    ''' <summary>
    ''' This is a single left click at x 50, so only y decides which row is hit.
    ''' </summary>
    Private Shared Sub Click(ByVal oList As Control, ByVal y As Integer)
        Run(oList, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 50, y, 0))
    End Sub

    <Fact>
    Public Sub UpDownKeysMoveAndWrapAndEnterRaisesItemClicked()
        Dim oList = NewList(5, 3)
        Dim iClicked As Integer = -1
        AddHandler oList.ItemClicked, Sub(s, e) iClicked = oList.SelectedIndex

        Press(oList, Keys.Down)
        Press(oList, Keys.Down)
        Press(oList, Keys.Down)
        Assert.Equal(3, oList.SelectedIndex)
        Assert.Equal(2, oList.StartIndex)
        Press(oList, Keys.Up)
        Press(oList, Keys.Up)
        Press(oList, Keys.Up)
        Press(oList, Keys.Up)
        ' Up from item 0 wraps to the last item, 4, and the page moves so that it ends there:
        ' StartIndex 3 shows items 2 to 4.
        Assert.Equal(4, oList.SelectedIndex)
        Assert.Equal(3, oList.StartIndex)
        Press(oList, Keys.Down)
        ' Down from the last item wraps back to item 0, and the page returns to the top.
        Assert.Equal(0, oList.SelectedIndex)
        Assert.Equal(1, oList.StartIndex)

        Press(oList, Keys.Enter)
        Assert.Equal(0, iClicked)
    End Sub

    <Fact>
    Public Sub ClickOnScrolledListPicksTheItemUnderThePointer()
        Dim oList = NewList(10, 4)
        For i As Integer = 1 To 5
            Press(oList, Keys.Down)
        Next
        Press(oList, Keys.Up)
        Press(oList, Keys.Up)
        ' The page starts at item 3 and item 4 is highlighted: row 4 shows item 6.
        Assert.Equal(3, oList.StartIndex)
        Assert.Equal(3, oList.SelectedIndex)
        Dim iClicked As Integer = -1
        AddHandler oList.ItemClicked, Sub(s, e) iClicked = oList.SelectedIndex
        ' y = 139 falls in row 3, counting from 0, with rows 43 pixels apart. With StartIndex 3,
        ' that row holds item 3 - 1 + 3 = 5.
        Click(oList, 3 * 43 + 10)
        Assert.Equal(5, iClicked)
    End Sub

    <Fact>
    Public Sub PageUpFromAPageStartingAtTheRowCountGoesToTheTop()
        Dim oList = NewList(12, 4)
        For i As Integer = 1 To 6
            Press(oList, Keys.Down)
        Next
        Assert.Equal(4, oList.StartIndex)
        KeyDown(oList, Keys.PageUp)
        Assert.Equal(1, oList.StartIndex)
        Assert.Equal(0, oList.SelectedIndex)
    End Sub

    <Fact>
    Public Sub PageDownMovesAPageAndStopsAtTheEnd()
        Dim oList = NewList(12, 4)
        KeyDown(oList, Keys.PageDown)
        Assert.Equal(4, oList.SelectedIndex)
        ' PageDown from item 0 moves four items, to item 4, and puts it on the top row (StartIndex
        ' 5).
        Assert.Equal(5, oList.StartIndex)
        KeyDown(oList, Keys.PageDown)
        ' A second full page would pass item 11, so the selection stops on the last item and the
        ' page ends there: StartIndex 9 shows items 8 to 11.
        Assert.Equal(11, oList.SelectedIndex)
        Assert.Equal(9, oList.StartIndex)
    End Sub

End Class
