''' <summary>
''' Builds a keyboard-driven, multi-page settings dialog at run time and hands back the user's
''' choices as strings. A caller sets the bounds with SetSize, adds fields with AddControl, starts
''' new pages with AddPage, then calls ShowDialogToUser. Each added control is stacked down a column
''' at x 170 on the current page and stored in m_oPageCollection under that page. Its kind is
''' appended to m_ControlCollection in the same order it enters Me.Controls. The Load handler and
''' the page buttons show one page at a time. After the dialog closes, ShowDialogToUser walks
''' Me.Controls past the three designer controls and uses that parallel list to read one value per
''' checkbox, combobox or textbox field.
''' </summary>
Public Class frmSettings
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Key codes copied onto the OK/Cancel buttons, page buttons and checkboxes so they answer the
    ''' same navigation keys; comboboxes and textboxes get fixed Keys values instead.
    ''' </summary>
    Public m_iEnterKey As Keys
    Public m_iRightKey As Keys
    Public m_iLeftKey As Keys
    Public m_iUpKey As Keys
    Public m_iDownKey As Keys

    ''' <summary>
    ''' Caption of the page-1 button, which is made only when a second page is added.
    ''' </summary>
    Public m_szFirstScreenName As String = "Settings"
    ''' <summary>
    ''' Y of the next content row; AddPage resets it to 60 so every page starts at the same height.
    ''' </summary>
    Private m_iYLocation As Integer = 60
    ''' <summary>
    ''' Y of the next page button in the left column, each one 50 lower than the last.
    ''' </summary>
    Private m_iYButtonLocation As Integer = 150
    ''' <summary>
    ''' Tab index for content controls, kept apart from page buttons, which count up from
    ''' m_iLeftTabIndex at 3.
    ''' </summary>
    Private m_iTabIndex As Integer = 10
    ''' <summary>
    ''' One ControlType per control added to Me.Controls, in the same order, so 1-based item n
    ''' describes Me.Controls(n + 2); ShowDialogToUser relies on that alignment.
    ''' </summary>
    Private m_ControlCollection As New Collection
    ''' <summary>
    ''' Bounds from SetSize, used for the form's position and size and to clip control widths.
    ''' </summary>
    Private m_oRectangle As Rectangle
    ''' <summary>
    ''' Page buttons sit at x 12 and are 136 wide, so content starts to their right.
    ''' </summary>
    Private Const LEFT_EDGE = 170
    ''' <summary>
    ''' Right edge and row Y of the last control, used to place a bSameLine control beside it.
    ''' </summary>
    Private m_iRightEdge As Integer
    Private m_iPreviousY As Integer
    Private m_iLeftTabIndex As Integer = 3
    ''' <summary>
    ''' Number of pages including page 1; above 1 it is also the number of page buttons.
    ''' </summary>
    Private m_iPageCount As Integer = 1
    ''' <summary>
    ''' Page that AddControl fills. A Collection read with an Integer is read by 1-based position,
    ''' so page n must sit at position n.
    ''' </summary>
    Private m_iPageIndex As Integer = 1
    ''' <summary>
    ''' One inner Collection of controls per page, keyed by the page number as a string.
    ''' </summary>
    Private m_oPageCollection As New Collection
    Public Enum ControlType
        Combobox
        Checkbox
        Textbox
        FileDirectory
        ColorBox
        FontDialog
        Button
        NumberComboBox
        Label
        ''' <summary>
        ''' These aliases share a value, so NUDIncrementer is built as a NumberComboBox and
        ''' GroupList as a Combobox.
        ''' </summary>
        NUDIncrementer = NumberComboBox
        GroupList = Combobox
    End Enum

    ''' <summary>
    ''' The buttons get the navigation keys before UpdateButton so they draw with them. The form
    ''' then takes the SetSize bounds, and only page 1's controls are left visible.
    ''' </summary>
    Private Sub frmSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        btnCancel.m_iEnterKey = m_iEnterKey
        btnCancel.m_iLeftKey = m_iLeftKey
        btnCancel.m_iRightKey = m_iRightKey
        btnCancel.m_iDownKey = m_iDownKey
        btnCancel.m_iUpKey = m_iUpKey
        btnCancel.Text = "Cancel"
        btnCancel.UpdateButton()

        btnOK.m_iEnterKey = m_iEnterKey
        btnOK.m_iLeftKey = m_iLeftKey
        btnOK.m_iRightKey = m_iRightKey
        btnOK.m_iDownKey = m_iDownKey
        btnOK.m_iUpKey = m_iUpKey
        btnOK.Text = "OK"
        btnOK.UpdateButton()

        Me.Top = m_oRectangle.Top
        Me.Left = m_oRectangle.Left
        Me.Height = m_oRectangle.Height
        Me.Width = m_oRectangle.Width

        'SHOWS CORRECT SECTION
        For i = 1 To m_oPageCollection.Count 'Matches i to the iPage value
            ' Page 1 is the one shown on open, whichever page was filled last.
            If i = 1 Then
                For Each oControl As Control In m_oPageCollection.Item(i)
                    oControl.Show()
                Next
            Else
                For Each oControl As Control In m_oPageCollection.Item(i)
                    oControl.Hide()
                Next
            End If
        Next
        Me.Focus()
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Starts a new page: later AddControl calls go to it, beginning again at the top. The page-1
    ''' button is created only while exactly one page collection exists. That holds when AddControl
    ''' has already filled page 1 and no other page has been added. Each button's Tag holds its page
    ''' number for PageHandler.
    ''' </summary>
    Public Sub AddPage(ByVal szTitle As String)
        If m_oPageCollection.Count = 1 Then
            Dim oFirstButton As New haMediaButton
            oFirstButton.m_iEnterKey = m_iEnterKey
            oFirstButton.m_iLeftKey = m_iLeftKey
            oFirstButton.m_iRightKey = m_iRightKey
            oFirstButton.m_iDownKey = m_iDownKey
            oFirstButton.m_iUpKey = m_iUpKey

            oFirstButton.Text = m_szFirstScreenName
            oFirstButton.Location = New System.Drawing.Point(12, m_iYButtonLocation)
            m_iYButtonLocation += 50
            oFirstButton.Size = New System.Drawing.Size(136, 36)
            oFirstButton.Tag = 1
            oFirstButton.UpdateButton()
            oFirstButton.TabIndex = m_iLeftTabIndex
            m_iLeftTabIndex += 1
            AddHandler oFirstButton.ItemClicked, AddressOf PageHandler
            ' Recorded before entering Me.Controls, so both lists still grow together.
            m_ControlCollection.Add(ControlType.Button)
            Me.Controls.Add(oFirstButton)
        End If
        Dim oNewButton As New haMediaButton
        oNewButton.m_iEnterKey = m_iEnterKey
        oNewButton.m_iLeftKey = m_iLeftKey
        oNewButton.m_iRightKey = m_iRightKey
        oNewButton.m_iDownKey = m_iDownKey
        oNewButton.m_iUpKey = m_iUpKey
        oNewButton.Text = szTitle
        oNewButton.Location = New System.Drawing.Point(12, m_iYButtonLocation)
        m_iYButtonLocation += 50
        oNewButton.Size = New System.Drawing.Size(136, 36)
        ' Page numbers go 2, 3 and so on. The new collection's position equals its number only if
        ' page 1's collection is already at position 1.
        m_iPageIndex += 1
        oNewButton.Tag = m_iPageIndex
        oNewButton.UpdateButton()
        oNewButton.TabIndex = m_iLeftTabIndex
        m_iLeftTabIndex += 1
        m_iPageCount = m_iPageCount + 1
        m_oPageCollection.Add(New Collection, CStr(m_iPageIndex))
        AddHandler oNewButton.ItemClicked, AddressOf PageHandler
        Me.Controls.Add(oNewButton)
        m_ControlCollection.Add(ControlType.Button)
        m_iYLocation = 60
    End Sub

    ''' <summary>
    ''' Shows the controls of the page whose number is in the clicked button's Tag and hides every
    ''' other page's. For example, with three pages, Tag 2 shows position 2 and hides positions 1
    ''' and 3.
    ''' </summary>
    Private Sub PageHandler(ByVal Sender As Object, ByVal evt As String)
        For i = 1 To m_oPageCollection.Count 'Matches i to the iPage value
            If DirectCast(Sender, haMediaButton).Tag = i Then
                For Each oControl As Control In m_oPageCollection.Item(i)
                    oControl.Show()
                Next
            Else

                For Each oControl As Control In m_oPageCollection.Item(i)
                    oControl.Hide()
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds one field to the current page, with szStrings(0) as its caption and the remaining
    ''' entries read per type as noted below. Each visible control gets a page entry and a
    ''' ControlType entry; ColorBox, FileDirectory and FontDialog add nothing.
    ''' </summary>
    Public Sub AddControl(ByVal iType As frmSettings.ControlType, ByVal szStrings() As String, Optional ByVal bSameLine As Boolean = False)
        ' With no page yet, page 1's collection is created here at position 1.
        If m_oPageCollection.Count < 1 Then
            m_oPageCollection.Add(New Collection, CStr(m_iPageIndex))
        End If
        ' Checkbox: szStrings(1) is the initial state, read as a Boolean such as "True".
        If iType = ControlType.Checkbox Then
            Dim oHamedia As New haMediaCheckbox
            m_iTabIndex += 1
            oHamedia.Text = szStrings(0)
            oHamedia.Font = Me.Font
            Dim oGraphics As Graphics = oHamedia.CreateGraphics
            ' Width is the caption text plus the check glyph; the control is then made 10 wider.
            Dim iWidth As Integer = CInt(oGraphics.MeasureString(oHamedia.Text, oHamedia.Font).Width + oHamedia.m_iCheckWidth)

            Dim iXLoc As Integer
            Dim iYLoc As Integer
            ' bSameLine places the control 10 right of the previous one on its row and pulls
            ' m_iYLocation back to that row. The step below then lands one row under it rather
            ' than two.
            If bSameLine = True Then
                iXLoc = m_iRightEdge + 10
                iYLoc = m_iPreviousY
                m_iYLocation = m_iPreviousY
            Else
                iXLoc = LEFT_EDGE
                iYLoc = m_iYLocation
                m_iPreviousY = m_iYLocation
            End If

            Dim iHeight As Integer = 30
            oHamedia.Location = New System.Drawing.Point(iXLoc, iYLoc)
            oHamedia.Width = iWidth + 10
            oHamedia.Height = iHeight
            oHamedia.Name = "HaMediaCheckbox" & CStr(m_iTabIndex)
            oHamedia.TabIndex = m_iTabIndex
            oHamedia.m_iDownKey = m_iDownKey
            oHamedia.m_iEnterKey = m_iEnterKey
            oHamedia.m_iLeftKey = m_iLeftKey
            oHamedia.m_iRightKey = m_iRightKey
            oHamedia.m_iUpKey = m_iUpKey
            oHamedia.Checked = CType(szStrings(1), Boolean)
            oHamedia.UpdateCheckbox()
            Me.Controls.Add(oHamedia)
            m_oPageCollection.Item(m_iPageIndex).Add(oHamedia)
            m_ControlCollection.Add(iType)

            ' Rows are 20 apart, so a 30-high checkbox moves the next row down 50.
            m_iYLocation += (iHeight + 20)

            ' This leaves out the extra 10 given to Width, so a same-line control starts exactly
            ' at this checkbox's right bound.
            m_iRightEdge = iWidth + iXLoc
        ElseIf iType = ControlType.ColorBox Then

        ElseIf iType = ControlType.Combobox Or iType = ControlType.NumberComboBox Then
            ' Combobox: szStrings(1) is the selected index and szStrings(2) onward are the items.
            ' NumberComboBox: szStrings(2) and (3) are an inclusive range, so
            ' {"Volume","3","0","10"} gives items "0" to "10" with index 3 ("3") selected.
            Dim oHamedia As New haMediaComboBox
            m_iTabIndex += 1
            oHamedia.Font = Me.Font
            oHamedia.ItemHeight = 35
            oHamedia.ItemTypeIsNumber = False
            oHamedia.Text = szStrings(0)
            Dim oGraphics As Graphics = Me.CreateGraphics
            oHamedia.m_iLabelWidth = oGraphics.MeasureString(oHamedia.Text, oHamedia.Font).ToSize.Width + 5

            Dim iMax As Integer = 0
            ' Finds the widest item text; for a NumberComboBox this measures only the two bound
            ' strings.
            For i = 2 To szStrings.Length - 1
                If oGraphics.MeasureString(szStrings(i), oHamedia.Font).ToSize.Width > iMax Then
                    iMax = oGraphics.MeasureString(szStrings(i), oHamedia.Font).ToSize.Width
                End If
            Next

            ' The width fits the label, two buttons, three gaps and the widest item, then is
            ' clipped so the control ends at the bounds' right edge.
            Dim iWidth As Integer = oHamedia.m_iLabelWidth + (2 * oHamedia.m_iButtonWidth) + (3 * oHamedia.m_iGap) + iMax

            Dim iXLoc As Integer
            Dim iYLoc As Integer
            If bSameLine = True Then
                iXLoc = m_iRightEdge + 10
                iYLoc = m_iPreviousY
                m_iYLocation = m_iPreviousY
            Else
                iXLoc = LEFT_EDGE
                iYLoc = m_iYLocation
                m_iPreviousY = m_iYLocation
            End If

            If iWidth + iXLoc > m_oRectangle.Width Then
                iWidth = m_oRectangle.Width - iXLoc
            End If
            Dim iHeight As Integer = 32
            oHamedia.Location = New System.Drawing.Point(iXLoc, iYLoc)
            oHamedia.Name = "hamediaComboBox" & CStr(m_iTabIndex)
            ' Index 0 is set before any item exists; the real index from szStrings(1) is applied
            ' after filling.
            oHamedia.PreviousIndex = 0
            oHamedia.SelectedIndex = 0
            oHamedia.Size = New System.Drawing.Size(iWidth, iHeight)
            oHamedia.TabIndex = m_iTabIndex
            ' Fixed keys here, not the form's key fields.
            oHamedia.m_iEnterKey = Keys.Enter
            oHamedia.m_iLeftKey = Keys.Left
            oHamedia.m_iRightKey = Keys.Right
            oHamedia.m_iDownKey = Keys.Down
            oHamedia.m_iUpKey = Keys.Up
            If iType = ControlType.Combobox Then
                For i = 2 To szStrings.Length - 1
                    oHamedia.Items.Add(szStrings(i))
                Next
            Else
                Dim iMinimum As Integer = CInt(szStrings(2))
                Dim iMaximum As Integer = CInt(szStrings(3))
                For i = iMinimum To iMaximum
                    oHamedia.Items.Add(CStr(i))
                Next

            End If
            oHamedia.SelectedIndex = CInt(szStrings(1))
            oHamedia.UpdateComboBox()
            oHamedia.Invalidate()
            Me.Controls.Add(oHamedia)
            m_oPageCollection.Item(m_iPageIndex).Add(oHamedia)
            m_ControlCollection.Add(iType)

            m_iYLocation += (iHeight + 20)
            m_iRightEdge = iWidth + iXLoc
        ElseIf iType = ControlType.Label Then
            ' Label: szStrings(1) is the height in 30-pixel lines. szStrings(2) picks the width:
            ' "0" for the rest of the bounds less 5, "1" for half of it. Any other value leaves
            ' the width 0.
            Dim oNewLabel As New Label
            m_iTabIndex += 1
            oNewLabel.Text = szStrings(0)
            oNewLabel.Font = Me.Font
            oNewLabel.TextAlign = ContentAlignment.MiddleLeft
            oNewLabel.TabStop = False
            oNewLabel.ForeColor = Color.DodgerBlue
            oNewLabel.BackColor = Color.Transparent
            Dim oGraphics As Graphics = oNewLabel.CreateGraphics
            Dim iXLoc As Integer
            Dim iYLoc As Integer

            Dim iHeight As Integer
            iHeight = CInt(szStrings(1)) * 30

            ' Unlike the other kinds, bSameLine here does not pull m_iYLocation back, so the next
            ' row still drops by this label's full height.
            If bSameLine = True Then
                iXLoc = m_iRightEdge + 10
                iYLoc = m_iPreviousY
            Else
                iXLoc = LEFT_EDGE
                iYLoc = m_iYLocation

            End If
            ' m_iPreviousY takes the current row whether or not the label shares a line.
            m_iPreviousY = m_iYLocation
            Dim iWidth As Integer
            If szStrings(2) = "0" Then
                ' With bounds 800 wide and x 170, "0" gives 625 and "1" gives CInt(630 / 2) = 315.
                ' Two lines make it 60 high and move the next row 80 down.
                iWidth = m_oRectangle.Width - iXLoc - 5
            ElseIf szStrings(2) = "1" Then
                iWidth = CInt((m_oRectangle.Width - iXLoc) / 2)
            End If

            If iWidth + iXLoc > m_oRectangle.Width Then
                iWidth = m_oRectangle.Width - iXLoc
            End If
            oNewLabel.Location = New System.Drawing.Point(iXLoc, iYLoc)
            oNewLabel.Width = iWidth
            oNewLabel.Height = iHeight
            oNewLabel.Name = "NewLabel" & CStr(m_iTabIndex)
            oNewLabel.TabIndex = m_iTabIndex
            Me.Controls.Add(oNewLabel)
            m_oPageCollection.Item(m_iPageIndex).Add(oNewLabel)
            m_ControlCollection.Add(iType)

            m_iYLocation += (iHeight + 20)

            m_iRightEdge = iWidth + iXLoc

        ElseIf iType = ControlType.FileDirectory Then

        ElseIf iType = ControlType.FontDialog Then
            'do nothing
        ElseIf iType = ControlType.Textbox Then
            ' Textbox: szStrings(1) is the initial text, and bSameLine is ignored. A 200-wide
            ' caption label goes 10 below the row, and the 300-wide box sits 42 lower, so the pair
            ' uses 104 of height in all.
            Dim oHamedia As New haMediaTextbox
            Dim oLabel As New Label
            'Make Label

            m_iTabIndex += 1
            oLabel.Location = New System.Drawing.Point(LEFT_EDGE, m_iYLocation + 10)
            oLabel.Name = "Label" & CStr(m_iTabIndex)
            oLabel.Size = New System.Drawing.Size(200, 32)
            oLabel.TabIndex = m_iTabIndex
            oLabel.Text = szStrings(0)
            oLabel.BackColor = Color.Black
            oLabel.ForeColor = Color.Turquoise
            Me.Controls.Add(oLabel)
            m_oPageCollection.Item(m_iPageIndex).Add(oLabel)
            ' Recorded as a Label so ShowDialogToUser reads the caption and its box as one pair.
            m_ControlCollection.Add(ControlType.Label)
            m_iYLocation += 42
            m_iTabIndex += 1
            oHamedia.Font = Me.Font
            oHamedia.DownKey = Keys.Down
            oHamedia.EnterKey = Keys.Enter
            oHamedia.LeftKey = Keys.Left
            oHamedia.RightKey = Keys.Right
            oHamedia.UpKey = Keys.Up
            oHamedia.Text = szStrings(1)

            Dim iWidth As Integer = 300
            Dim iXLoc As Integer = LEFT_EDGE
            Dim iYLoc As Integer = m_iYLocation
            Dim iHeight As Integer = 32
            oHamedia.Location = New System.Drawing.Point(iXLoc, iYLoc)
            oHamedia.Name = "TextBox" & CStr(m_iTabIndex)
            oHamedia.Size = New System.Drawing.Size(iWidth, iHeight)
            oHamedia.TabIndex = m_iTabIndex
            oHamedia.m_ScreenSize = m_oRectangle
            oHamedia.UpdateTextbox()
            Me.Controls.Add(oHamedia)
            m_oPageCollection.Item(m_iPageIndex).Add(oHamedia)
            m_ControlCollection.Add(iType)

            m_iYLocation += (iHeight + 30)

            m_iRightEdge = iWidth + iXLoc
        End If
    End Sub

    ''' <summary>
    ''' Shows the dialog modally and returns one string per checkbox, combobox and textbox field, in
    ''' the order added across all pages. It returns an empty array on Cancel, or when the three
    ''' designer controls are the only ones.
    ''' </summary>
    Public Function ShowDialogToUser(ByVal szLabelText As String) As String()
        lblTitle.Text = szLabelText
        Me.Invalidate()
        Me.ShowDialog()
        If Me.DialogResult = Windows.Forms.DialogResult.Cancel Or Me.Controls.Count = 3 Then
            Return {}
        End If
        Dim iStart As Integer

        Dim szReturnValues() As String
        Dim i As Integer
        ' The array first gets one slot per added control other than the page buttons, of which
        ' there are m_iPageCount when pages exist. Caption labels still take slots, which are
        ' trimmed at the end.
        If m_iPageCount > 1 Then
            iStart = 3 '1 for the Label and 1 because The first Python item is at 1 in visual basic
            ReDim szReturnValues(Me.Controls.Count - 1 - (m_iPageCount + 3))
            i = iStart
        Else
            iStart = 3
            i = iStart
            ReDim szReturnValues(Me.Controls.Count - 1 - 3)
        End If
        Dim oValue
        ' x starts at 3 to skip the designer controls, so m_ControlCollection(x - 2) is the
        ' matching entry.
        For x = 3 To Me.Controls.Count - 1
            If TypeOf Me.Controls(x) Is Label Then
                ' A Textbox field is a Label followed by its haMediaTextbox, and x is moved past
                ' the box so it is read once. A plain Label field gives no value and does not
                ' advance i. A Label that is the last control has no box after it.
                If x + 1 < Me.Controls.Count AndAlso TypeOf Me.Controls(x + 1) Is haMediaTextbox Then
                    x = x + 1
                    szReturnValues(i - 3) = DirectCast(Me.Controls(x), haMediaTextbox).Text
                    i = i + 1
                End If
            Else
                oValue = m_ControlCollection(x - 2)
                If oValue = ControlType.Combobox OrElse oValue = ControlType.NumberComboBox Then
                    If TypeOf Me.Controls(x) Is haMediaComboBox Then
                        szReturnValues(i - 3) = CStr(DirectCast(Me.Controls(x), haMediaComboBox).Items(DirectCast(Me.Controls(x), haMediaComboBox).SelectedIndex + 1))
                    End If
                    ' i advances even when the control is not the recorded type, leaving that slot
                    ' Nothing.
                    i = i + 1

                ElseIf oValue = ControlType.Checkbox Then
                    If TypeOf Me.Controls(x) Is haMediaCheckbox Then
                        szReturnValues(i - 3) = CStr(DirectCast(Me.Controls(x), haMediaCheckbox).Checked)
                    End If
                    i = i + 1

                ElseIf oValue = ControlType.Textbox Then
                    If TypeOf Me.Controls(x) Is haMediaTextbox Then
                        szReturnValues(i - 3) = DirectCast(Me.Controls(x), haMediaTextbox).Text
                    End If
                    i = i + 1
                ElseIf oValue = ControlType.Button Then

                End If
            End If
        Next x
        ' Caption labels and plain Label fields took slots above but gave no value.
        ReDim Preserve szReturnValues(i - 4)
        ' Example: one page with a checkbox then a textbox holds 6 controls, so 3 slots. The
        ' checkbox fills slot 0, and the label and box fill slot 1. i ends at 5, so the trim keeps
        ' 2 values. With no value fields, i stays 3 and the array becomes empty.
        Return szReturnValues
    End Function

    ''' <summary>
    ''' Only stores the bounds. Call it before AddControl, which clips widths to them, and before
    ''' the form loads.
    ''' </summary>
    Public Sub SetSize(ByVal oRectangle As Rectangle)
        m_oRectangle = oRectangle
    End Sub

    ''' <summary>
    ''' Setting DialogResult on the modal form closes it, and ShowDialog returns.
    ''' </summary>
    Private Sub btnOK_ItemClicked(ByVal sender As System.Object, ByVal e As String) Handles btnOK.ItemClicked
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub btnCancel_ItemClicked(ByVal sender As Object, ByVal e As String) Handles btnCancel.ItemClicked
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub frmSettings_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
    End Sub

    Private Sub btnOK_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Enter
        ' Scrolls back to the top when OK or Cancel takes focus.
        Me.AutoScrollPosition = New System.Drawing.Point(0, 0)
    End Sub

    Private Sub btnCancel_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Enter
        Me.AutoScrollPosition = New System.Drawing.Point(0, 0)
    End Sub
End Class
