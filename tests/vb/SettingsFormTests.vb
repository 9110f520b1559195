Imports System.Linq
Imports SettingsForm

Public Class SettingsFormTests

    ''' <summary>
    ''' The key reaches the control's protected ProcessDialogKey through reflection, without any
    ''' focus or real input.
    ''' </summary>
    Private Shared Sub Press(ByVal oControl As Control, ByVal key As Keys)
        Run(oControl, "ProcessDialogKey", key)
    End Sub

    ''' <summary>
    ''' This is a single left click at (5, 5) inside the control, sent straight to its protected
    ''' OnMouseDown.
    ''' </summary>
    Private Shared Sub Click(ByVal oControl As Control)
        Run(oControl, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
    End Sub

    ' The remote keys on frmEntry, one letter each: Left, Right, Up, Down, Enter.
    Private Shared Sub Type(ByVal oEntry As Form, ByVal szKeys As String)
        For Each c As Char In szKeys
            ' A character outside "LRUDE" gives index -1 and throws, so every key string must use
            ' only these five letters.
            Dim key As Keys = {Keys.Left, Keys.Right, Keys.Up, Keys.Down, Keys.Enter}("LRUDE".IndexOf(c))
            Run(oEntry, "OnKeyDown", New KeyEventArgs(key))
        Next
    End Sub

    Private Shared Function NewSettings() As frmSettings
        Dim oForm As New frmSettings
        oForm.m_iEnterKey = Keys.Enter
        oForm.m_iLeftKey = Keys.Left
        oForm.m_iRightKey = Keys.Right
        oForm.m_iUpKey = Keys.Up
        oForm.m_iDownKey = Keys.Down
        ' The 640 by 480 size is what the keyboard test measures against: the entry form fills the
        ' width and sits at the bottom.
        oForm.SetSize(New Rectangle(0, 0, 640, 480))
        Return oForm
    End Function

    Private Shared Function NewEntry() As frmEntry
        Dim oEntry As New frmEntry
        oEntry.m_iEnterKey = Keys.Enter
        oEntry.m_iLeftKey = Keys.Left
        oEntry.m_iRightKey = Keys.Right
        oEntry.m_iUpKey = Keys.Up
        oEntry.m_iDownKey = Keys.Down
        Return oEntry
    End Function

    ''' <summary>
    ''' These are two history entries taken from the Items of a throwaway ComboBox, the collection
    ''' type GetTextFromUser takes.
    ''' </summary>
    Private Shared Function History() As ComboBox.ObjectCollection
        Dim oBox As New ComboBox
        oBox.Items.Add("www.one.org")
        oBox.Items.Add("www.two.org")
        Return oBox.Items
    End Function

    <Fact>
    Public Sub SettingsReturnOneValuePerFieldAndTheKeysMoveBetweenFieldsAndPages()
        ' There are five fields: four on the first page and the group list on the "Keys" page. The
        ' expected values show one value per field, except the label, which gives none.
        Dim oForm = NewSettings()
        oForm.AddControl(frmSettings.ControlType.Textbox, {"Home page:", "www.example.org"})
        oForm.AddControl(frmSettings.ControlType.Checkbox, {"Splash Screen?", "True"})
        oForm.AddControl(frmSettings.ControlType.NUDIncrementer, {"Font size:", "3", "0", "7"})
        oForm.AddControl(frmSettings.ControlType.Label, {"Remote keys on the next page", "1", "0"})
        oForm.AddPage("Keys")
        oForm.AddControl(frmSettings.ControlType.GroupList, {"Up", "0", "UP", "DOWN"})
        Dim oFocused As Control = Nothing
        Dim bTextboxShown, bGroupShown As Boolean
        Dim szValues As String() = Nothing
        Answer(Sub() szValues = oForm.ShowDialogToUser("Settings"),
               Sub(o)
                   ' Enter toggles the checkbox from True to False, and Down then moves focus to
                   ' the next field, the incrementer.
                   Dim oBox = oForm.Controls.OfType(Of haMediaCheckbox)().Single()
                   oBox.Focus()
                   Press(oBox, Keys.Enter)
                   Press(oBox, Keys.Down)
                   oFocused = oForm.ActiveControl
                   ' The incrementer is a haMediaComboBox, and Enter on it steps the value from 3
                   ' to 4.
                   Press(oFocused, Keys.Enter)
                   Press(oForm.Controls.OfType(Of SettingsForm.haMediaButton)().Single(Function(b) b.Text = "Keys"), Keys.Enter)
                   bTextboxShown = oForm.Controls.OfType(Of haMediaTextbox)().Single().Visible
                   ' Last() is needed because the incrementer is also a haMediaComboBox, and the
                   ' group list was added after it.
                   Dim oGroup = oForm.Controls.OfType(Of haMediaComboBox)().Last()
                   bGroupShown = oGroup.Visible
                   ' Enter moves the group list from "UP" to "DOWN". The Keys page button has
                   ' already hidden the first page's textbox.
                   Press(oGroup, Keys.Enter)
                   Press(oForm.Controls("btnOK"), Keys.Enter)
               End Sub)
        Assert.Equal(New String() {"www.example.org", "False", "4", "DOWN"}, szValues)
        Assert.IsType(Of haMediaComboBox)(oFocused)
        Assert.False(bTextboxShown)
        Assert.True(bGroupShown)
    End Sub

    <Fact>
    Public Sub CancelReturnsNoValues()
        Dim oForm = NewSettings()
        oForm.AddControl(frmSettings.ControlType.Checkbox, {"Splash Screen?", "True"})
        Dim szValues As String() = Nothing
        ' Cancel gives an empty array, not Nothing, since Assert.Empty throws on Nothing.
        Answer(Sub() szValues = oForm.ShowDialogToUser("Settings"), Sub(o) Press(oForm.Controls("btnCancel"), Keys.Enter))
        Assert.Empty(szValues)
    End Sub

    <Fact>
    Public Sub TabMovesOnFromEachKindOfField()
        Dim oForm = NewSettings()
        oForm.AddControl(frmSettings.ControlType.Checkbox, {"Splash Screen?", "True"})
        oForm.AddControl(frmSettings.ControlType.NUDIncrementer, {"Font size:", "3", "0", "7"})
        oForm.AddControl(frmSettings.ControlType.Textbox, {"Home page:", "www.example.org"})
        Dim oMoved As New List(Of Boolean)
        Answer(Sub() oForm.ShowDialogToUser("Settings"),
               Sub(o)
                   ' Each field is selected in turn, and Tab must move focus away from it.
                   ' Recording ActiveControl before the Tab makes sure the field really held focus
                   ' first.
                   For Each oField As Control In {oForm.Controls("btnOK"), oForm.Controls.OfType(Of haMediaCheckbox)().Single(), oForm.Controls.OfType(Of haMediaComboBox)().Single(), oForm.Controls.OfType(Of haMediaTextbox)().Single()}
                       oField.Select()
                       Dim oFocused As Control = oForm.ActiveControl
                       Press(oField, Keys.Tab)
                       oMoved.Add(oFocused Is oField AndAlso oForm.ActiveControl IsNot oField)
                   Next
               End Sub)
        Assert.Equal(New Boolean() {True, True, True, True}, oMoved)
    End Sub

    <Fact>
    Public Sub ALabelAsTheLastFieldGivesNoValue()
        Dim oForm = NewSettings()
        oForm.AddControl(frmSettings.ControlType.Checkbox, {"Splash Screen?", "True"})
        oForm.AddControl(frmSettings.ControlType.Label, {"The end", "1", "0"})
        Dim szValues As String() = Nothing
        ' The checkbox's unchanged "True" is the only value, because the trailing label adds no
        ' entry.
        Answer(Sub() szValues = oForm.ShowDialogToUser("Settings"), Sub(o) Press(oForm.Controls("btnOK"), Keys.Enter))
        Assert.Equal(New String() {"True"}, szValues)
    End Sub

    <Fact>
    Public Sub TextboxEditsItsTextOnTheKeyboardAtTheBottomOfTheScreen()
        Dim oForm = NewSettings()
        oForm.AddControl(frmSettings.ControlType.Textbox, {"Home page:", "abc"})
        Dim oKeyboard As Rectangle
        Dim szValues As String() = Nothing
        Answer(Sub() szValues = oForm.ShowDialogToUser("Settings"),
               Sub(o)
                   ' Enter on the textbox opens frmEntry as a nested modal form. The outer Answer
                   ' has used its one answer, so its timer skips this form, and the inner Answer
                   ' handles it.
                   Answer(Sub() Press(oForm.Controls.OfType(Of haMediaTextbox)().Single(), Keys.Enter),
                          Sub(oEntry)
                              oKeyboard = oEntry.Bounds
                              ' The expected "abcv" shows that Up then Enter types "v" and that
                              ' Down then Enter ends the keyboard with the text kept.
                              Type(oEntry, "UEDE")
                          End Sub)
                   Press(oForm.Controls("btnOK"), Keys.Enter)
               End Sub)
        Assert.Equal(New String() {"abcv"}, szValues)
        ' The keyboard spans the settings form's 640-pixel width and sits its 272-pixel height
        ' above the bottom edge.
        Assert.Equal(New Rectangle(0, 480 - 272, 640, 272), oKeyboard)
    End Sub

    <Fact>
    Public Sub KeyboardTypesTheKeysUnderTheCursorAndReturnsTheTextOnOK()
        Dim oEntry = NewEntry()
        Dim oBounds As Rectangle
        Dim szSeen As New List(Of String)
        Dim szText As String = "ab"
        ' The lambda captures szText, so the ByRef argument writes the final text back into it.
        ' The form takes its position and width from the arguments.
        Answer(Sub() oEntry.GetTextFromUser(szText, "Address:", New Point(10, 200), 700, History(), IntPtr.Zero),
               Sub(o)
                   oBounds = oEntry.Bounds
                   ' Shift, Z, www., CAPS, A, A, CAPS, Space, Backspace
                   Type(oEntry, "LLLEUERRRRRRRRRREULLLLLLLLLLEREELEDDRREUUUURRRRRRRRRRRE")
                   ' The Space typed just before is removed by the Backspace, so no trailing blank
                   ' remains.
                   szSeen.Add(oEntry.Controls("lblEntry").Text)
                   ' the history arrows, down then up
                   Type(oEntry, "RE")
                   ' The history down arrow shows the last entry first, and the up arrow then
                   ' shows the entry before it.
                   szSeen.Add(oEntry.Controls("lblEntry").Text)
                   Type(oEntry, "UE")
                   szSeen.Add(oEntry.Controls("lblEntry").Text)
                   ' Erase, x, OK
                   Type(oEntry, "DDLLE")
                   ' Erase empties the shown text entirely, so only the "x" typed afterwards is
                   ' returned.
                   szSeen.Add(oEntry.Controls("lblEntry").Text)
                   Type(oEntry, "UEDRRE")
               End Sub)
        ' Left and top come from the given point and the width from the 700 argument, while the
        ' height is 272, as in the textbox test.
        Assert.Equal(New Rectangle(10, 200, 700, 272), oBounds)
        Assert.Equal(New String() {"abZwww.AA", "www.two.org", "www.one.org", ""}, szSeen)
        Assert.Equal("x", szText)
    End Sub

    <Fact>
    Public Sub DownFromTheLastKeyOfRowOneLandsOnEnter()
        Dim oEntry = NewEntry()
        Dim szText As String = "ab"
        ' Three Ups reach row one, and ten Rights reach its last key. Down from there lands on
        ' Enter, which appends vbCrLf. Answer then closes the form with OK, and the text is kept.
        Answer(Sub() oEntry.GetTextFromUser(szText, "", New Point(0, 0), 640, History(), IntPtr.Zero), Sub(o) Type(oEntry, "UUURRRRRRRRRRDE"))
        Assert.Equal("ab" & vbCrLf, szText)
    End Sub

    <Fact>
    Public Sub KeysAndClicksKeepWorkingAfterAClickOnAHistoryArrow()
        Dim oEntry = NewEntry()
        Dim szText As String = ""
        Answer(Sub() oEntry.GetTextFromUser(szText, "", New Point(0, 0), 640, History(), IntPtr.Zero),
               Sub(o)
                   Click(oEntry.Controls("lblDown"))
                   Click(oEntry.Controls("Label29"))
                   Click(oEntry.Controls("lblUp"))
                   Type(oEntry, "RRRE")
               End Sub)
        Assert.Equal("www.one.orgc", szText)
    End Sub

    <Fact>
    Public Sub HistoryArrowsOfAnEmptyHistoryLeaveTheText()
        Dim oEntry = NewEntry()
        Dim szText As String = "ab"
        Answer(Sub() oEntry.GetTextFromUser(szText, "", New Point(0, 0), 640, New ComboBox().Items, IntPtr.Zero),
               Sub(o)
                   Click(oEntry.Controls("lblDown"))
                   Click(oEntry.Controls("lblUp"))
               End Sub)
        ' With no entries, neither arrow changes the text. Answer's automatic OK then returns "ab"
        ' unchanged.
        Assert.Equal("ab", szText)
    End Sub

    <Fact>
    Public Sub PhysicalKeysEchoOnlyTheCharactersTheyType()
        Dim oEntry = NewEntry()
        Dim szText As String = ""
        Answer(Sub() oEntry.GetTextFromUser(szText, "", New Point(0, 0), 640, History(), IntPtr.Zero),
               Sub(o)
                   For Each key In {Keys.A, Keys.NumPad1, Keys.F2, Keys.Home}
                       ' Only A (lower case) and NumPad1 add characters. F2 and Home add nothing.
                       Run(oEntry, "OnKeyDown", New KeyEventArgs(key))
                   Next
               End Sub)
        Assert.Equal("a1", szText)
    End Sub

    <Fact>
    Public Sub PasswordEntryShowsOnlyStarsAndReturnsTheRealText()
        Dim oEntry = NewEntry()
        Dim szShown As New List(Of String)
        Dim szText As String = "secret"
        ' The trailing True turns on password display.
        Answer(Sub() oEntry.GetTextFromUser(szText, "", New Point(0, 0), 640, History(), IntPtr.Zero, True),
               Sub(o)
                   Dim oLabel = oEntry.Controls("lblEntry")
                   For Each szTyped In {"ab", "xy"}
                       ' Setting the label's text replaces the text being edited, which is why the
                       ' result starts with "xy".
                       oLabel.Text = szTyped
                       Dim oBitmap As New Bitmap(oLabel.Width, oLabel.Height)
                       oLabel.DrawToBitmap(oBitmap, New Rectangle(0, 0, oLabel.Width, oLabel.Height))
                       Dim oStream As New IO.MemoryStream
                       oBitmap.Save(oStream, Imaging.ImageFormat.Png)
                       szShown.Add(Convert.ToBase64String(oStream.ToArray()))
                   Next
                   Type(oEntry, "UEDE")
               End Sub)
        ' Equal images for "ab" and "xy" mean the label's drawing does not depend on which
        ' characters it holds.
        Assert.Equal(szShown(0), szShown(1))
        Assert.Equal("xyv", szText)
    End Sub

    <Fact>
    Public Sub ComboBoxStepsWithEnterOnPlusAndMinusAndRaisesItemClicked()
        Dim oBox As New haMediaComboBox
        oBox.m_iEnterKey = Keys.Enter
        oBox.m_iRightKey = Keys.Right
        oBox.m_iLeftKey = Keys.Left
        For Each szItem In {"a", "b", "c"}
            oBox.Items.Add(szItem)
        Next
        Dim iClicked As New List(Of Integer)
        AddHandler oBox.ItemClicked, Sub(s, i) iClicked.Add(i)
        ' "+" to b, Right to "-", back to a, then "+" up to c where the highlight turns to "-"
        For Each key In {Keys.Enter, Keys.Right, Keys.Enter, Keys.Enter, Keys.Enter, Keys.Enter}
            Press(oBox, key)
        Next
        ' Reaching "a" turns the highlight back to "+", since the next Enter raises 2. The last
        ' event, 2, comes with SelectedIndex 1, so the event value is one above SelectedIndex.
        Assert.Equal(New Integer() {2, 1, 2, 3, 2}, iClicked)
        Assert.Equal(1, oBox.SelectedIndex)
    End Sub

End Class
