' Draws an owner-painted, scrolling list whose entries are arrays held in a 1-based Collection:
' element 0 is the text, and an optional element 2 turns on a marker image in a left-hand column.
' The Paint handler passes its Graphics to UpdateDisplay, which draws only the page that starts at
' m_iItemStart and is m_iItemsShown rows tall, plus an optional status band at the top. The
' keyboard handlers (ProcessDialogKey, OnKeyDown) and the mouse handler (OnMouseDown) change only
' m_iItemStart, m_iItemCurrentlyHighlighted and m_iPreviousIndex, then call Invalidate so the next
' paint shows the change. Control height is computed from item height, separator, border and
' status height in the constructor, the NumItemsShown setter and UpdateListbox, so those sizes
' should be set before those calls.
Imports System.Drawing
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D


<DesignTimeVisible(False)> _
Public Class CoolListBox

    ''' <summary>
    ''' With the defaults the control ends up zero pixels high, because item height and page size
    ''' both start at 0; the host sets ItemHeight and NumItemsShown and calls UpdateListbox to give
    ''' it a real size.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows.Forms Form Designer.
        InitializeComponent()
        ' This tells Windows that the update to the background
        ' (which you're doing manually in the Paint handler)
        ' should be combined with all other paint requests into
        ' a single paint request, which will improve the overall
        ' responsiveness of your application
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        ' This tells Windows that your control handles the
        ' Paint event and draws itself over the background.
        Me.SetStyle(ControlStyles.UserPaint, True)
        ' This tells your control to paint its own background,
        ' rather than letting Windows erase it for you first.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)

        ' The marker column is 15 pixels wide; page start and highlight are 1-based item numbers,
        ' so 1 means the first item.
        m_iSelectedItemWidth = 15
        m_iItemStart = 1
        m_iItemCurrentlyHighlighted = 1


        If m_bShowBorderOnFocus = False Then
            m_iBorderThickness = 0
        End If

        ReDim m_bItemSelected(0 To m_oItemStrings.Count - 1)


        If m_bShowListStatus = False Then
            m_iStatusHeight = 0
        End If


        ' Both Graphics objects are created here because UpdateListbox disposes them before making
        ' new ones, and that call needs them to exist.
        m_oGraphics = Me.CreateGraphics
        m_oListStatusGraphic = Me.CreateGraphics

        If m_oItemStrings.Count < m_iItemsShown Then
            Me.Height = (m_oItemStrings.Count * m_iItemHeight) + (m_oItemStrings.Count * m_iItemSeparator) + (2 * m_iBorderThickness) + m_iStatusHeight
        Else
            Me.Height = (m_iItemsShown * m_iItemHeight) + (m_iItemsShown * m_iItemSeparator) + (2 * m_iBorderThickness) + m_iStatusHeight
        End If

        Me.Invalidate()

    End Sub

    ''' <summary>
    ''' All drawing goes through the paint event's Graphics, so every Invalidate elsewhere ends up
    ''' here; text is set to anti-aliased before UpdateDisplay runs.
    ''' </summary>
    Private Sub CoolListBox_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

        e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        UpdateDisplay(e.Graphics)

    End Sub


    Protected Overrides Sub RefreshItem(ByVal iIndex As Integer)

    End Sub
    Protected Overrides Sub SetItemsCore(ByVal items As System.Collections.IList)

    End Sub


#Region "Dev-declared variables"
    ''' <summary>
    ''' Raised on a single click in the item area and on the Enter key, even when the highlight does
    ''' not change; handlers read SelectedIndex for the 0-based position.
    ''' </summary>
    Public Delegate Sub ItemClickedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ItemClicked As ItemClickedEventHandler
    ''' <summary>
    ''' Passes the 1-based item number, not the 0-based SelectedIndex.
    ''' </summary>
    Public Delegate Sub DoubleclickedEventHandler(ByVal sender As Object, ByVal iSelected As Integer)
    Public Event Doubleclicked As DoubleclickedEventHandler
    ''' <summary>
    ''' Page size: the number of rows drawn and the step used by page up and page down.
    ''' </summary>
    Private m_iItemsShown As Integer
    Private m_SelectedImage As Image
    Private m_bItemSelected() As Boolean
    ''' <summary>
    ''' 1-based VB Collection; each element is an array whose element 0 is the display text and
    ''' whose element 2, when present, turns on the marker image.
    ''' </summary>
    Private m_oItemStrings As New Collection
    Private m_iItemHeight As Integer
    ''' <summary>
    ''' Width in pixels of the left column for SelectedImage; item images and text start to its
    ''' right.
    ''' </summary>
    Public m_iSelectedItemWidth As Integer
    ''' <summary>
    ''' 1-based number of the highlighted item; SelectedIndex exposes it minus one.
    ''' </summary>
    Private m_iItemCurrentlyHighlighted As Integer
    ''' <summary>
    ''' Holds the 0-based index of the item highlighted before the last key or single click.
    ''' </summary>
    Private m_iPreviousIndex As Integer
    ''' <summary>
    ''' 1-based number of the first item on the visible page.
    ''' </summary>
    Private m_iItemStart As Integer
    ''' <summary>
    ''' Vertical gap in pixels between rows, counted in every height and hit-test calculation.
    ''' </summary>
    Private m_iItemSeparator As Integer = 3
    Private m_oGraphics As Graphics
    Private m_iBorderThickness As Integer = 0
    Private m_bShowBorderOnFocus As Boolean = True
    Private m_bShowListStatus As Boolean = False
    Private m_bShowSelected As Boolean = False
    ' Control details for listbox status (showing currently selected item and list size)
    Private m_oListStatusGraphic As Graphics
    ''' <summary>
    ''' Height of the top status band; ShowListStatus switches it between 25 and 0.
    ''' </summary>
    Private m_iStatusHeight As Integer = 25

#End Region

#Region "Developer-defined properties"
    Public Property NumItemsShown() As Integer
        Get
            Return m_iItemsShown
        End Get
        Set(ByVal Value As Integer)
            ' Resizes to a full page using the current ItemHeight and status height, so those
            ' should be set first. A value below 1 is stored but leaves the height alone. Example:
            ' 5 rows of 40 with separator 3 and status 25 gives 200 + 15 + 25 = 240.
            m_iItemsShown = Value
            If m_iItemsShown >= 1 Then
                Me.Height = (m_iItemsShown * m_iItemHeight) + (m_iItemsShown * m_iItemSeparator) + (2 * m_iBorderThickness) + m_iStatusHeight
            End If
        End Set
    End Property
    Public Property ItemHeight() As Integer
        Get
            Return m_iItemHeight
        End Get
        Set(ByVal Value As Integer)
            ' Does not resize the control; set NumItemsShown or call UpdateListbox afterwards.
            m_iItemHeight = Value
        End Set
    End Property
    Public Property SelectedImage() As Image
        Get
            Return m_SelectedImage
        End Get
        Set(ByVal Value As Image)
            m_SelectedImage = Value
        End Set
    End Property
    Public Property ShowBorderOnFocus() As Boolean
        Get
            Return m_bShowBorderOnFocus
        End Get
        Set(ByVal Value As Boolean)
            ' This flag decides whether focus changes turn the highlight image on and off (see
            ' OnGotFocus and OnLostFocus).
            m_bShowBorderOnFocus = Value
            m_iBorderThickness = 0
        End Set
    End Property
    Public Property ShowListStatus() As Boolean
        Get
            Return m_bShowListStatus
        End Get
        Set(ByVal Value As Boolean)
            ' Changes only the band height; the control height picks it up on the next
            ' NumItemsShown set or UpdateListbox call.
            m_bShowListStatus = Value
            If m_bShowListStatus = True Then
                m_iStatusHeight = 25
            Else
                m_iStatusHeight = 0
            End If
        End Set
    End Property
    <Browsable(False)> Public Overrides Property SelectedIndex() As Integer
        Get
            ' Converts the 1-based highlight to a 0-based index. The setter neither moves
            ' m_iItemStart nor calls Invalidate.
            Return m_iItemCurrentlyHighlighted - 1
        End Get
        Set(ByVal Value As Integer)
            m_iItemCurrentlyHighlighted = Value + 1
        End Set
    End Property
    ''' <summary>
    ''' 0-based, matching SelectedIndex. The arrow, page and Enter keys and single clicks set it
    ''' from the highlight before they change anything.
    ''' </summary>
    <Browsable(False)> Public Property PreviousIndex() As Integer
        Get
            Return m_iPreviousIndex
        End Get
        Set(ByVal Value As Integer)
            m_iPreviousIndex = Value
        End Set
    End Property

    ''' <summary>
    ''' 1-based, unlike SelectedIndex.
    ''' </summary>
    Public ReadOnly Property StartIndex() As Integer
        Get
            Return m_iItemStart
        End Get
    End Property

    Friend Sub MoveItem(ByVal iNumSpaces As Integer)

    End Sub

#End Region

#Region "Item Collection for CoolList"
    Public Property Items() As Collection
        Get
            Return m_oItemStrings
        End Get
        Set(ByVal Value As Collection)
            ' Replaces the collection without resetting m_iItemStart or the highlight; call
            ' UpdateListbox afterwards to resize.
            m_oItemStrings = Value
            ReDim m_bItemSelected(0 To m_oItemStrings.Count)
        End Set
    End Property

#Region "Methods for Item Collection"
    ''' <summary>
    ''' Draws only the visible page, items m_iItemStart through m_iItemStart + m_iItemsShown - 1
    ''' (1-based), and skips numbers past the end of Items. Images are opened by relative path on
    ''' every paint, so they resolve against the current directory, and a missing file throws
    ''' FileNotFoundException; each is disposed once drawn.
    ''' </summary>
    Private Sub UpdateDisplay(ByRef oGraphics As Graphics)

        Dim iCount As Integer
        ' One StringFormat is shared by both text calls: vertically centred in the row and cut
        ' with an ellipsis when too wide.
        Dim oFormat As New StringFormat
        oFormat.LineAlignment = StringAlignment.Center
        oFormat.Trimming = StringTrimming.EllipsisCharacter

        ' Loops over the item numbers on the page; numbers past the last item are skipped, so a
        ' short last page leaves blank rows.
        For iCount = m_iItemStart To m_iItemStart + m_iItemsShown - 1
            If iCount <= m_oItemStrings.Count Then


                ' The highlight image is used only while m_bShowSelected is on, which focus and
                ' Enabled changes control; otherwise the highlighted item looks like any other.
                If iCount = m_iItemCurrentlyHighlighted And m_bShowSelected = True Then
                    'Highlighted image (e.g. silver-colored box)
                    Using oImage As Image = Drawing.Image.FromFile("itemhighlighted.jpg")
                        ' Row top is the row's place on the page times (item height + separator),
                        ' below the status band. Example: start 6, item 8, height 40, separator 3,
                        ' status 25 gives 2*40 + 2*3 + 25 = 111.
                        oGraphics.DrawImage(oImage, m_iSelectedItemWidth + m_iBorderThickness, ((iCount - m_iItemStart) * m_iItemHeight) + ((iCount - m_iItemStart) * m_iItemSeparator) + m_iStatusHeight, Me.Width - m_iSelectedItemWidth, m_iItemHeight)
                    End Using
                    'Selected item's text
                    oGraphics.DrawString(m_oItemStrings(iCount)(0), Me.Font, Brushes.Black, New RectangleF(m_iSelectedItemWidth + 5, (iCount - m_iItemStart) * m_iItemHeight + ((iCount - m_iItemStart) * m_iItemSeparator) + m_iStatusHeight, Me.Width - m_iSelectedItemWidth - 5, m_iItemHeight), oFormat)

                Else 'Normal item

                    'Normal list item image (e.g. blue-colored box)
                    Using oImage As Image = Drawing.Image.FromFile("normalitem.jpg")
                        oGraphics.DrawImage(oImage, m_iSelectedItemWidth + m_iBorderThickness, ((iCount - m_iItemStart) * m_iItemHeight) + ((iCount - m_iItemStart) * m_iItemSeparator) + m_iStatusHeight, Me.Width - m_iSelectedItemWidth, m_iItemHeight)
                    End Using
                    'Normal list item text
                    oGraphics.DrawString(m_oItemStrings(iCount)(0), Me.Font, Brushes.White, New RectangleF(m_iSelectedItemWidth + 5, (iCount - m_iItemStart) * m_iItemHeight + ((iCount - m_iItemStart) * m_iItemSeparator) + m_iStatusHeight, Me.Width - m_iSelectedItemWidth - 5, m_iItemHeight), oFormat)

                End If

                ' A UBound above 1 means the item array has an element 2. Its value is used as a
                ' Boolean; when true, SelectedImage is drawn as a square of the column width,
                ' starting halfway down the row.
                If UBound(m_oItemStrings(iCount)) > 1 Then
                    If m_oItemStrings(iCount)(2) Then
                        oGraphics.DrawImage(m_SelectedImage, 0, ((iCount - m_iItemStart) * m_iItemHeight) + ((iCount - m_iItemStart) * m_iItemSeparator) + (m_iItemHeight \ 2) + m_iStatusHeight, m_iSelectedItemWidth, m_iSelectedItemWidth)
                    End If
                End If

                ' Tied to the first visible item so the status line is drawn once per paint, and
                ' not at all when the page is empty.
                If m_bShowListStatus = True And iCount = m_iItemStart Then
                    oGraphics.DrawString(m_iItemCurrentlyHighlighted & " of " & m_oItemStrings.Count, Me.Font, Brushes.White, m_iSelectedItemWidth, 0)
                    ' Buttons follow the wrap rules: at item 1 only scroll-down is drawn (also
                    ' with a single item), and at the last item only scroll-up. The 27-pixel
                    ' buttons sit at Width-60 and Width-30, the zones OnMouseDown tests.
                    If m_iItemCurrentlyHighlighted = 1 Then ' Show scroll down button
                        Using oImage As Image = Drawing.Image.FromFile(IO.Path.Combine("images", "scroll-down.png"))
                            oGraphics.DrawImage(oImage, Me.Width - 30, 0, 27, m_iStatusHeight)
                        End Using
                    ElseIf m_iItemCurrentlyHighlighted = m_oItemStrings.Count Then ' Show scroll up button
                        Using oImage As Image = Drawing.Image.FromFile(IO.Path.Combine("images", "scroll-up.png"))
                            oGraphics.DrawImage(oImage, Me.Width - 60, 0, 27, m_iStatusHeight)
                        End Using
                    Else ' Show both
                        Using oImage As Image = Drawing.Image.FromFile(IO.Path.Combine("images", "scroll-up.png"))
                            oGraphics.DrawImage(oImage, Me.Width - 60, 0, 27, m_iStatusHeight)
                        End Using
                        Using oImage As Image = Drawing.Image.FromFile(IO.Path.Combine("images", "scroll-down.png"))
                            oGraphics.DrawImage(oImage, Me.Width - 30, 0, 27, m_iStatusHeight)
                        End Using

                    End If
                End If

            End If
        Next

    End Sub
    Public Sub ItemsClear()
        Dim iLoop As Integer
        ' Always removes position 1, since a Collection renumbers after each removal; the loop
        ' bound is fixed at the starting count, so every item goes.
        For iLoop = 0 To m_oItemStrings.Count - 1
            m_oItemStrings.Remove(1)
        Next
        ReDim m_bItemSelected(0)
        ' Resets paging but does not repaint or resize; UpdateListbox does both.
        m_iItemStart = 1
        m_iItemCurrentlyHighlighted = 1
    End Sub
    Public Sub UpdateListbox()

        ' The old Graphics objects are disposed here and replaced only after the height below has
        ' changed.
        m_oGraphics.Dispose()
        m_oListStatusGraphic.Dispose()

        ' Height fits whichever is smaller, item count or page size. Example: 2 items, page 5,
        ' height 40, separator 3, no border, status 25 gives 2*40 + 2*3 + 25 = 111.
        If m_oItemStrings.Count < m_iItemsShown Then
            Me.Height = (m_oItemStrings.Count * m_iItemHeight) + (m_oItemStrings.Count * m_iItemSeparator) + (2 * m_iBorderThickness) + m_iStatusHeight
        Else
            Me.Height = (m_iItemsShown * m_iItemHeight) + (m_iItemsShown * m_iItemSeparator) + (2 * m_iBorderThickness) + m_iStatusHeight
        End If

        m_oGraphics = Me.CreateGraphics
        m_oListStatusGraphic = Me.CreateGraphics


        ' Clips the status Graphics to the top band, from the border across the full width, so
        ' drawing through it stays out of the rows.
        m_oListStatusGraphic.Clip = New Region(New RectangleF(m_iBorderThickness, 0, Me.Width, m_iStatusHeight))

        Me.Invalidate()

    End Sub
 
#End Region

#End Region


    Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)

        ' Losing focus hides the highlight image only when ShowBorderOnFocus is on; otherwise
        ' m_bShowSelected keeps whatever EnabledChanged last set.
        If m_bShowBorderOnFocus = True Then
            m_bShowSelected = False
            Me.Invalidate()
        End If
    End Sub
    Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
        If m_bShowBorderOnFocus = True Then
            m_bShowSelected = True
            Me.Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' No key is an input key, so the arrows reach ProcessDialogKey as in any window that doesn't ask
    ''' for them (ListControl claims them under Mono).
    ''' </summary>
    Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Return False
    End Function
    Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' The low 8 bits keep the key code and drop the modifier flags, so Shift+Up still counts
        ' as Up. The comparisons use the public key fields the host assigns.
        Dim keyValue As Integer = CInt(keyData) And 255

        ' Test if keyValue matches UP-Arrow
        If (CInt(m_iUpKey) = keyValue) Then

            m_iPreviousIndex = m_iItemCurrentlyHighlighted - 1
            ' Up from item 1 wraps to the last item and shows the last full page. Example: 12
            ' items, page 5 gives start 8, showing 8 to 12; with fewer items than the page, start
            ' stays 1.
            If m_iItemCurrentlyHighlighted = 1 Then
                If m_iItemsShown > m_oItemStrings.Count Then
                    m_iItemStart = 1
                Else
                    m_iItemStart = m_oItemStrings.Count - m_iItemsShown + 1
                End If
                m_iItemCurrentlyHighlighted = m_oItemStrings.Count
                Me.Invalidate()
            Else
                ' On the top row of the page, page and highlight both move up one; inside the
                ' page, only the highlight moves.
                If m_iItemCurrentlyHighlighted = m_iItemStart Then 'Before we move 1 up
                    m_iItemCurrentlyHighlighted = m_iItemCurrentlyHighlighted - 1
                    m_iItemStart = m_iItemStart - 1
                ElseIf m_iItemCurrentlyHighlighted > m_iItemStart And m_iItemCurrentlyHighlighted <= m_iItemStart + m_iItemsShown Then
                    m_iItemCurrentlyHighlighted = m_iItemCurrentlyHighlighted - 1
                End If

                Me.Invalidate()

            End If

            ' Test if keyValue matches DOWN-Arrow
        ElseIf CInt(m_iDownKey) = keyValue Then

            m_iPreviousIndex = m_iItemCurrentlyHighlighted - 1

            ' Down from the last item wraps to item 1 and the first page.
            If m_iItemCurrentlyHighlighted >= m_oItemStrings.Count Then
                m_iItemStart = 1
                m_iItemCurrentlyHighlighted = 1
                Me.Invalidate()
            Else

                ' On the bottom row of the page (start + page size - 1), the page scrolls by one.
                ' Example: start 3, page 5, highlight 7 becomes start 4, highlight 8.
                If m_iItemCurrentlyHighlighted >= m_iItemStart + m_iItemsShown - 1 Then
                    m_iItemStart = m_iItemStart + 1
                    m_iItemCurrentlyHighlighted = m_iItemCurrentlyHighlighted + 1
                ElseIf m_iItemCurrentlyHighlighted >= m_iItemStart And m_iItemCurrentlyHighlighted <= m_iItemStart + m_iItemsShown Then
                    m_iItemCurrentlyHighlighted = m_iItemCurrentlyHighlighted + 1
                End If
                Me.Invalidate()
            End If

            ' ENTER button
        ElseIf CInt(m_iEnterKey) = keyValue Then

            ' Enter does not move the highlight; it records the index and reports the current item
            ' through the same event as a single click.
            m_iPreviousIndex = m_iItemCurrentlyHighlighted - 1
            Me.Invalidate()

            RaiseEvent ItemClicked(Me, EventArgs.Empty)

        End If
        ' Returning False without calling the base leaves the key unhandled, so it goes on as a
        ' normal key-down and OnKeyDown sees it; that is how the page keys are reached.
        Return False

    End Function
    Private Sub CoolListBox_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.EnabledChanged
        ' The highlight image follows Enabled, which overrides any earlier focus state.
        If Me.Enabled = True Then
            m_bShowSelected = True
        Else
            m_bShowSelected = False
        End If
        Me.Invalidate()
    End Sub


    ''' <summary>
    ''' Host-assigned navigation keys. ProcessDialogKey matches Enter, Up and Down, OnKeyDown
    ''' matches the page keys, and OnMouseDown reuses the page keys for the scroll buttons.
    ''' </summary>
    Public m_iEnterKey, m_iUpKey, m_iDownKey, m_iPageDownKey, m_iPageUpKey As Keys

    Private m_szApplicationRootPath As String


    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)


        ' e.KeyValue is the key code without modifiers, compared with the page keys set by the
        ' host.
        Select Case e.KeyValue

            Case CInt(m_iPageDownKey) ' PAGEDOWN key

                m_iPreviousIndex = m_iItemCurrentlyHighlighted - 1
                ' At the bottom, nothing changes except PreviousIndex.
                If m_iItemCurrentlyHighlighted >= m_oItemStrings.Count Then '(We are at the bottom of the list)
                    Exit Sub
                ElseIf m_oItemStrings.Count < m_iItemsShown Then
                    m_iItemStart = 1
                    m_iItemCurrentlyHighlighted = m_oItemStrings.Count
                    Me.Invalidate()
                ElseIf m_iItemStart + m_iItemsShown >= m_oItemStrings.Count Then
                    m_iItemStart = m_oItemStrings.Count - m_iItemsShown + 1
                    m_iItemCurrentlyHighlighted = m_oItemStrings.Count
                    Me.Invalidate()
                ElseIf m_iItemStart + (2 * m_iItemsShown) >= m_oItemStrings.Count Then
                    m_iItemStart = m_oItemStrings.Count - m_iItemsShown + 1
                    m_iItemCurrentlyHighlighted = m_oItemStrings.Count
                    Me.Invalidate()
                Else
                    ' Otherwise page and highlight move by one page together, keeping the
                    ' highlight's row. Example: 30 items, page 5, start 6, highlight 8 gives start
                    ' 11, highlight 13.
                    m_iItemCurrentlyHighlighted = m_iItemCurrentlyHighlighted + m_iItemsShown
                    m_iItemStart = m_iItemStart + m_iItemsShown
                    Me.Invalidate()
                End If

            Case CInt(m_iPageUpKey) 'PAGEUP key

                m_iPreviousIndex = m_iItemCurrentlyHighlighted - 1
                ' At item 1, nothing changes except PreviousIndex.
                If m_iItemCurrentlyHighlighted = 1 Then Exit Sub
                ' Both sides are evaluated. A start within the first page, or a list shorter than
                ' a page, sends page and highlight back to item 1.
                If m_oItemStrings.Count < m_iItemsShown Or m_iItemStart <= m_iItemsShown Then
                    m_iItemCurrentlyHighlighted = 1
                    m_iItemStart = 1
                    Me.Invalidate()
                    Exit Sub
                End If
                ' Example: page 5, start 13, highlight 15 gives start 8, highlight 10.
                If m_iItemStart > m_iItemsShown Then
                    m_iItemCurrentlyHighlighted = m_iItemCurrentlyHighlighted - m_iItemsShown
                    m_iItemStart = m_iItemStart - m_iItemsShown
                    Me.Invalidate()
                End If

        End Select

    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)

        Dim iPreviousSelectedIndex As Integer, iSelectedIndex As Integer

        ' Test Y coordinate/clicks to see if they clicked on a listbox item
        If e.Y > m_iStatusHeight And e.Clicks = 1 Then

            iPreviousSelectedIndex = m_iItemCurrentlyHighlighted
            m_iPreviousIndex = m_iItemCurrentlyHighlighted - 1
            ' Turns the click height into a 1-based row on the visible page, and a click in the
            ' gap below a row counts as that row. Example: status 25, item height 40, separator 3,
            ' Y 120 gives 95 \ 43 + 1 = 3. Adding the page start turns the row into a 1-based
            ' item number, so row 3 with start 6 is item 8.
            iSelectedIndex = (e.Y - m_iStatusHeight) \ (m_iItemHeight + m_iItemSeparator) + m_iItemStart

            ' Repaints only when the row changes, but ItemClicked is raised either way.
            If iSelectedIndex <> iPreviousSelectedIndex Then
                m_iItemCurrentlyHighlighted = iSelectedIndex
                Me.Invalidate()
            End If

            RaiseEvent ItemClicked(Me, EventArgs.Empty)


        ElseIf e.Y > m_iStatusHeight And e.Clicks = 2 Then

            ' The second click of a double-click uses the same row maths, does not update
            ' PreviousIndex, and passes the 1-based item number to Doubleclicked.
            iPreviousSelectedIndex = m_iItemCurrentlyHighlighted
            iSelectedIndex = (e.Y - m_iStatusHeight) \ (m_iItemHeight + m_iItemSeparator) + m_iItemStart

            If iSelectedIndex <> iPreviousSelectedIndex Then
                m_iItemCurrentlyHighlighted = iSelectedIndex
                Me.Invalidate()
            End If

            RaiseEvent Doubleclicked(Me, m_iItemCurrentlyHighlighted)

        ElseIf e.X > Me.Width - 60 And e.X < Me.Width - 30 Then ' Clicked up arrow (Pageup)
            ' Button clicks reuse the page-key logic by building a KeyEventArgs from the
            ' configured key. A button is hidden only at the end of the list where its page move
            ' already does nothing, so clicking its empty zone has no effect.
            OnKeyDown(New KeyEventArgs(m_iPageUpKey))
        ElseIf e.X > Me.Width - 30 And e.X < Me.Width Then ' Clicked down arrow (Pagedown)
            OnKeyDown(New KeyEventArgs(m_iPageDownKey))
        End If

    End Sub


End Class
