''' <summary>
''' Shows a modal on-screen keyboard that collects a line of text for a caller and also forwards the
''' keys it produces to another window. GetTextFromUser stores the placement, history list and
''' target handle, builds the key grid with LoadCharacters, then blocks in ShowDialog until the OK
''' key sets DialogResult, and finally hands lblEntry's text back by reference. A cursor (mRow,
''' mColumn) walks a 5-by-14 grid of key captions, with column 14 standing for the history arrows
''' lblUp and lblDown. Remote navigation keys move the cursor in frmEntry_KeyDown, and a mouse click
''' moves it in AllLabel_MouseDown; the remote Enter key or the click then performs the key through
''' HandleKeyPress, while other physical keys are echoed and forwarded directly. Typed characters
''' are appended to lblEntry and the matching key codes are posted to the target window by
''' SendKeysToApp, and the Shift and CAPS flags choose which caption set LoadCharacters loads.
''' </summary>
Public Class frmEntry
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Starts the cursor on row 4, column 3, the OK key, which is the same cell frmEntry_Load
    ''' resets to and the one it lights by colouring lblOK.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        mRow = 4
        mColumn = 3

    End Sub

    ''' <summary>
    ''' frmEntry_KeyDown compares e.KeyValue against these in the order down, up, left, right, enter. A
    ''' key stored in two fields acts only as the first of them.
    ''' </summary>
    Public m_iEnterKey As Keys
    Public m_iLeftKey As Keys
    Public m_iRightKey As Keys
    Public m_iUpKey As Keys
    Public m_iDownKey As Keys

    ''' <summary>
    ''' Cursor row in mTextEntryArray, from 0 to 4; row 4 holds only Shift, Erase, Space and OK in
    ''' columns 0 to 3.
    ''' </summary>
    Private mRow As Integer = 0
    ''' <summary>
    ''' Cursor column: 0 to 13 on the grid, or 14 while the history arrows are selected. Rows have
    ''' different widths, so the last reachable key is column 13 in rows 0 and 1, column 12 in rows
    ''' 2 and 3, and column 3 in row 4; the navigation code clamps to these.
    ''' </summary>
    Private mColumn As Integer = 0
    ''' <summary>
    ''' Placement handed to GetTextFromUser and applied in frmEntry_Load; the height is not passed
    ''' in but fixed there.
    ''' </summary>
    Private m_iTop As Integer
    Private m_iLeft As Integer
    Private m_iWidth As Integer
    Private m_oControl As Control
    ''' <summary>
    ''' Key captions, 5 rows by 14 columns (upper bounds 4 and 13), rebuilt by LoadCharacters.
    ''' Labels are matched to cells by comparing their Text with these strings, so a caption doubles
    ''' as the lookup key for highlighting and for mouse clicks.
    ''' </summary>
    Private mTextEntryArray(,) As String
    ''' <summary>
    ''' Key codes posted for each grid cell, only 4 rows by 14 columns. Row 4 has no entry here, so
    ''' HandleKeyPress handles every row 4 key with its own case and never indexes this array for
    ''' it.
    ''' </summary>
    Private mKeyCodes(,) As Keys
    ''' <summary>
    ''' History mode: 0 while on the grid, 1 while the down arrow lblDown is selected, 2 while the
    ''' up arrow lblUp is selected. The values 1 and 2 go together with mColumn = 14.
    ''' </summary>
    Private m_iNavigatingPrevious As Integer
    ''' <summary>
    ''' Position in m_oPreviousCollection; reset to 0 by frmEntry_Load and kept in range by
    ''' GoToPreviousEntriesAtIndex.
    ''' </summary>
    Private m_iPreviousValueIndex As Integer
    ''' <summary>
    ''' Window that receives the posted key messages. A zero handle makes SendKeysToApp return at
    ''' once, so the form then only collects text.
    ''' </summary>
    Private m_lWindHandle As System.IntPtr
    ''' <summary>
    ''' After Enter on any other key, frmEntry_KeyDown clears the Shift flag and reloads the labels.
    ''' CAPS stays on until CAPS is picked again. Neither flag is reset by GetTextFromUser or
    ''' frmEntry_Load.
    ''' </summary>
    Private m_bShift As Boolean
    ''' <summary>
    ''' With this flag or m_bShift set, LoadCharacters loads the upper caption set and
    ''' HandleKeyPress adds the Keys.Shift flag to the codes it posts.
    ''' </summary>
    Private m_bCAPSLock As Boolean
    Private m_oRectangle As Rectangle
    ''' <summary>
    ''' The caller's ComboBox item collection, held as a reference to that collection.
    ''' GoToPreviousEntriesAtIndex reads Count on it, so it has to be set before a history step is
    ''' performed.
    ''' </summary>
    Private m_oPreviousCollection As ComboBox.ObjectCollection
    ''' <summary>
    ''' Set on each GetTextFromUser call; it changes only how lblEntry is painted, not the stored
    ''' text or the posted keys.
    ''' </summary>
    Private m_bIsPasswordEntry As Boolean


#Region " Declares "


    ''' <summary>
    ''' Win32 calls used by SendKeysToApp to bring the target window forward, give it focus, post a
    ''' key to it and then raise this form again.
    ''' </summary>
    Private Declare Function SetFocusX Lib "user32" Alias "SetFocus" (ByVal hwnd As System.IntPtr) As Integer
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal hwnd As System.IntPtr) As Integer
    Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Declare Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hwnd As System.IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    'constant values 
    Const WM_KEYDOWN As Int32 = &H100
    Const WM_KEYUP As Int32 = &H101

    Dim m_iWinHandle As Long
#End Region

#Region "UI COLOR"
    ''' <summary>
    ''' Highlight colour for the cursor key, an active Shift or CAPS, and the chosen history arrow;
    ''' m_DeselectedColor is the resting colour. Selection is shown only through BackColor.
    ''' </summary>
    Dim m_SelectedColor As Color = System.Drawing.Color.DodgerBlue
    Dim m_DeselectedColor As Color = System.Drawing.Color.Black
#End Region
    ''' <summary>
    ''' Remote-control handler. It records the caption being left, then either moves the cursor (the
    ''' arrow cases), performs the key (Enter), or echoes and forwards a physical key (Case Else).
    ''' Only a cursor move reaches the repaint after End Select. That repaint lights the labels of
    ''' the new cell, darkens those of the old caption, restates the arrow colours and re-lights
    ''' Shift and CAPS. An exception anywhere ends the handler silently through the empty Catch.
    ''' </summary>
    Private Sub frmEntry_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim oLabel As Label
        Dim szText As String
        Try

            ' szText keeps the caption under the cursor before it moves, so the repaint can return
            ' that caption's labels to the resting colour. In history mode it holds
            ' "NavigateEntries" instead, and the arrows are recoloured separately below.
            If m_iNavigatingPrevious > 0 Then
                szText = "NavigateEntries"
            Else
                If mRow = 2 And mColumn = 0 Then szText = "CAPS"
                If mRow = 4 And mColumn = 0 Then szText = "Shift"
                szText = mTextEntryArray(mRow, mColumn)
            End If

            ' Enter and Case Else both leave with Exit Sub, so only the four movement cases fall
            ' through to the repaint.
            Select Case e.KeyValue
                Case m_iDownKey
                    ' Down on the grid wraps row 4 to row 0 and pulls the column into the shorter
                    ' rows. For example, row 1 at column 13 moves to row 2 at column 12, and row 3
                    ' at column 12 moves to row 4 at column 3.
                    If mColumn < 14 Then
                        mRow = mRow + 1
                        If mRow = 5 Then
                            mRow = 0
                        ElseIf (mRow = 2 Or mRow = 3) And mColumn > 12 Then
                            mColumn = 12
                        ElseIf mRow = 4 And mColumn > 3 Then
                            mColumn = 3
                        End If
                    Else
                        ' In history, Down goes from the up arrow (2) to the down arrow (1), and
                        ' from the down arrow it leaves history onto OK at row 4, column 3. Column
                        ' 14 with mode 0 exits without a repaint.
                        If mColumn = 14 AndAlso m_iNavigatingPrevious = 2 Then
                            m_iNavigatingPrevious = 1
                        ElseIf mColumn = 14 AndAlso m_iNavigatingPrevious = 1 Then
                            m_iNavigatingPrevious = 0
                            mRow = 4 : mColumn = 3
                        Else
                            Exit Sub
                        End If
                    End If

                Case m_iUpKey
                    ' Up wraps row 0 to row 4, where only columns 0 to 3 exist, so a wider column
                    ' is cut back to 3. Moving up into a wider row needs no clamp.
                    If mColumn < 14 Then
                        mRow = mRow - 1
                        If mRow < 0 Then
                            mRow = 4
                            If mColumn > 3 Then
                                mColumn = 3
                            End If
                        End If
                    Else
                        ' Up in history steps 0 to 1 to 2, that is onto the down arrow first and
                        ' then the up arrow; at 2 it exits without a repaint.
                        If mColumn = 14 AndAlso m_iNavigatingPrevious = 0 Then
                            m_iNavigatingPrevious = 1
                        ElseIf mColumn = 14 AndAlso m_iNavigatingPrevious = 1 Then
                            m_iNavigatingPrevious = 2
                        Else
                            Exit Sub
                        End If

                    End If

                Case m_iLeftKey
                    ' Left from history returns to the last key of the row that was kept while in
                    ' history: column 13 for rows 0 and 1, 12 for rows 2 and 3, and 3 for row 4.
                    If m_iNavigatingPrevious > 0 Then
                        m_iNavigatingPrevious = 0
                        If mRow = 0 Or mRow = 1 Then
                            mColumn = 13
                        End If
                        If mRow = 2 Or mRow = 3 Then
                            mColumn = 12
                        End If
                        If mRow = 4 Then
                            mColumn = 3
                        End If
                    Else
                        ' Left from column 0 enters history on the down arrow; any other column
                        ' just moves one step left.
                        If mColumn = 0 Then m_iNavigatingPrevious = 1 : mColumn = 14 Else mColumn = mColumn - 1
                    End If

                Case m_iRightKey
                    ' Right from history wraps to column 0 of the same row. Right from a row's
                    ' last key enters history on the down arrow; for example, row 2 at column 12
                    ' (Enter) goes to column 14 with mode 1.
                    If mColumn = 14 Then
                        m_iNavigatingPrevious = 0
                        mColumn = 0
                    Else
                        If mRow = 0 Or mRow = 1 Then
                            If mColumn = 13 Then
                                mColumn = 14 : m_iNavigatingPrevious = 1
                            Else
                                mColumn = mColumn + 1
                            End If
                        ElseIf mRow = 2 Or mRow = 3 Then
                            If mColumn = 12 Then
                                mColumn = 14 : m_iNavigatingPrevious = 1
                            Else
                                mColumn = mColumn + 1
                            End If
                        ElseIf mRow = 4 Then
                            If mColumn = 3 Then
                                mColumn = 14 : m_iNavigatingPrevious = 1
                            Else
                                mColumn = mColumn + 1
                            End If
                        End If
                    End If
                ' Enter performs the key under the cursor. szText still names that key, so when
                ' the key pressed was Shift itself the toggle HandleKeyPress just made is kept for
                ' the next key.
                Case m_iEnterKey
                    HandleKeyPress()
                    If m_bShift = True And szText <> "Shift" Then m_bShift = False : LoadCharacters()
                    Exit Sub
                Case Else

                    ' Physical typing: the key is forwarded, and a letter or digit is echoed into
                    ' lblEntry. The test looks at the first letter of the key's enum name, not at
                    ' a typed character.
                    ' Alt, the Shift modifier, ShiftKey and Tab are neither echoed nor sent.
                    If Char.IsLetterOrDigit(e.KeyData.ToString(), 0) = True Then
                        ' KeyData includes modifiers, so Space and Delete match only with no
                        ' modifier held. Delete clears the whole entry, not one character.
                        If e.KeyData = Keys.Space Then
                            lblEntry.Text = lblEntry.Text & " "
                            SendKeysToApp(Keys.Space)
                        ElseIf e.KeyData = Keys.Delete Then
                            lblEntry.Text = ""
                            SendKeysToApp(Keys.Delete)
                        ElseIf e.KeyCode = Keys.OemPipe Then
                            If e.Shift Then
                                lblEntry.Text = lblEntry.Text & "|"
                            Else
                                lblEntry.Text = lblEntry.Text & "\"
                            End If
                            SendKeysToApp(e.KeyCode)
                        ElseIf e.KeyCode = Keys.OemCloseBrackets Then
                            If e.Shift Then
                                lblEntry.Text = lblEntry.Text & "}"
                            Else
                                lblEntry.Text = lblEntry.Text & "]"
                            End If
                            SendKeysToApp(e.KeyCode)
                        ElseIf e.KeyCode = Keys.OemOpenBrackets Then
                            If e.Shift Then
                                lblEntry.Text = lblEntry.Text & "{"
                            Else
                                lblEntry.Text = lblEntry.Text & "["
                            End If
                            SendKeysToApp(e.KeyCode)
                        ElseIf e.KeyCode = Keys.Oemplus Then
                            If e.Shift Then
                                lblEntry.Text = lblEntry.Text & "+"
                            Else
                                lblEntry.Text = lblEntry.Text & "="
                            End If
                            SendKeysToApp(e.KeyCode)
                        ElseIf e.KeyCode = Keys.OemQuotes Then
                            If e.Shift Then
                                lblEntry.Text = lblEntry.Text & """"
                            Else
                                lblEntry.Text = lblEntry.Text & "'"
                            End If
                            SendKeysToApp(e.KeyCode)
                        ElseIf e.KeyCode = Keys.OemSemicolon Then
                            If e.Shift Then
                                lblEntry.Text = lblEntry.Text & ":"
                            Else
                                lblEntry.Text = lblEntry.Text & ";"
                            End If
                            SendKeysToApp(e.KeyCode)
                        ElseIf e.KeyCode = Keys.Oemcomma Then
                            If e.Shift Then
                                lblEntry.Text = lblEntry.Text & "<"
                            Else
                                lblEntry.Text = lblEntry.Text & ","
                            End If
                            SendKeysToApp(e.KeyCode)
                        ElseIf e.KeyCode = Keys.OemMinus Then
                            If e.Shift Then
                                lblEntry.Text = lblEntry.Text & "_"
                            Else
                                lblEntry.Text = lblEntry.Text & "-"
                            End If
                            SendKeysToApp(e.KeyCode)
                        ElseIf e.KeyCode = Keys.OemPeriod Then
                            If e.Shift Then
                                lblEntry.Text = lblEntry.Text & ">"
                            Else
                                lblEntry.Text = lblEntry.Text & "."
                            End If
                            SendKeysToApp(e.KeyCode)
                        ElseIf e.KeyCode = Keys.Oemtilde Then
                            If e.Shift Then
                                lblEntry.Text = lblEntry.Text & "~"
                            Else
                                lblEntry.Text = lblEntry.Text & "`"
                            End If
                            SendKeysToApp(e.KeyCode)
                        ElseIf e.KeyCode = Keys.OemQuestion Then
                            If e.Shift Then
                                lblEntry.Text = lblEntry.Text & "?"
                            Else
                                lblEntry.Text = lblEntry.Text & "/"
                            End If
                            SendKeysToApp(Keys.OemQuestion)
                        ElseIf e.KeyCode = Keys.Back Then
                            ' Back trims one echoed character, and on an empty entry it only posts
                            ' the key.
                            If lblEntry.Text.Length > 0 Then lblEntry.Text = lblEntry.Text.Substring(0, lblEntry.Text.Length - 1)
                            SendKeysToApp(Keys.Back)
                        ElseIf e.KeyCode = Keys.Menu Or e.KeyCode = Keys.Shift Or e.KeyCode = Keys.ShiftKey Or e.KeyCode = Keys.Tab Then
                        ElseIf e.KeyCode = Keys.D0 Or e.KeyCode = Keys.D1 Or e.KeyCode = Keys.D2 Or e.KeyCode = Keys.D3 Or e.KeyCode = Keys.D4 Or e.KeyCode = Keys.D5 Or e.KeyCode = Keys.D6 Or e.KeyCode = Keys.D7 Or e.KeyCode = Keys.D8 Or e.KeyCode = Keys.D9 Then
                            ' Top-row digits echo the digit, or with the physical Shift the symbol
                            ' above it; for example, Shift with D2 echoes "@". The posted value is
                            ' the plain digit key.
                            Select Case e.KeyCode
                                Case Keys.D0
                                    If e.Shift = True Then
                                        lblEntry.Text = lblEntry.Text & ")"
                                    Else
                                        lblEntry.Text = lblEntry.Text & "0"
                                    End If
                                Case Keys.D1
                                    If e.Shift = True Then
                                        lblEntry.Text = lblEntry.Text & "!"
                                    Else
                                        lblEntry.Text = lblEntry.Text & "1"
                                    End If
                                Case Keys.D2
                                    If e.Shift = True Then
                                        lblEntry.Text = lblEntry.Text & "@"
                                    Else
                                        lblEntry.Text = lblEntry.Text & "2"
                                    End If
                                Case Keys.D3
                                    If e.Shift = True Then
                                        lblEntry.Text = lblEntry.Text & "#"
                                    Else
                                        lblEntry.Text = lblEntry.Text & "3"
                                    End If
                                Case Keys.D4
                                    If e.Shift = True Then
                                        lblEntry.Text = lblEntry.Text & "$"
                                    Else
                                        lblEntry.Text = lblEntry.Text & "4"
                                    End If
                                Case Keys.D5
                                    If e.Shift = True Then
                                        lblEntry.Text = lblEntry.Text & "%"
                                    Else
                                        lblEntry.Text = lblEntry.Text & "5"
                                    End If
                                Case Keys.D6
                                    If e.Shift = True Then
                                        lblEntry.Text = lblEntry.Text & "^"
                                    Else
                                        lblEntry.Text = lblEntry.Text & "6"
                                    End If
                                Case Keys.D7
                                    If e.Shift = True Then
                                        lblEntry.Text = lblEntry.Text & "&"
                                    Else
                                        lblEntry.Text = lblEntry.Text & "7"
                                    End If
                                Case Keys.D8
                                    If e.Shift = True Then
                                        lblEntry.Text = lblEntry.Text & "*"
                                    Else
                                        lblEntry.Text = lblEntry.Text & "8"
                                    End If
                                Case Keys.D9
                                    If e.Shift = True Then
                                        lblEntry.Text = lblEntry.Text & "("
                                    Else
                                        lblEntry.Text = lblEntry.Text & "9"
                                    End If
                            End Select
                            SendKeysToApp(e.KeyCode)
                        Else
                            ' NumPad0 to NumPad9 are consecutive in Keys, so subtracting NumPad0
                            ' gives the digit: NumPad7 minus NumPad0 is 7.
                            If e.KeyCode >= Keys.NumPad0 And e.KeyCode <= Keys.NumPad9 Then
                                lblEntry.Text = lblEntry.Text & CStr(e.KeyCode - Keys.NumPad0)
                            ElseIf e.KeyCode < Keys.A Or e.KeyCode > Keys.Z Then
                                ' Function keys, Home, Escape and other keys that type no
                                ' character are forwarded without an echo.
                            ElseIf e.Shift = True Then
                                ' A letter's key code equals its uppercase character code, so
                                ' ChrW(Keys.A) is "A". The case comes only from the physical
                                ' Shift, not from m_bShift or m_bCAPSLock.
                                lblEntry.Text = lblEntry.Text & UCase(ChrW(e.KeyCode).ToString())
                            Else
                                lblEntry.Text = lblEntry.Text & LCase(ChrW(e.KeyCode).ToString())
                            End If
                            ' KeyCode has no modifier bits, so a shifted and an unshifted press
                            ' post the same value.
                            SendKeysToApp(e.KeyCode)
                        End If
                    End If
                    Exit Sub
            End Select

            ' In history only the arrow pair changes colour. On the grid, highlighting goes by
            ' caption text rather than by control, so any label whose Text equals the new cell's
            ' caption lights up, except lblEntry and lblDown.
            If mColumn = 14 Then

                If m_iNavigatingPrevious = 1 Then
                    lblDown.BackColor = m_SelectedColor
                    lblUp.BackColor = m_DeselectedColor
                End If
                If m_iNavigatingPrevious = 2 Then
                    lblUp.BackColor = m_SelectedColor
                    lblDown.BackColor = m_DeselectedColor
                End If


            Else
                For Each oLabel In Me.Controls
                    If oLabel.Text = mTextEntryArray(mRow, mColumn) And oLabel.Name <> "lblEntry" And oLabel.Name <> "lblDown" Then

                        oLabel.BackColor = m_SelectedColor

                    End If
                Next
            End If

            ' This darkening runs after the highlight, so a label whose text matches both the old
            ' and the new caption ends up in the resting colour.
            For Each oLabel In Me.Controls
                If oLabel.Text = szText And oLabel.Name <> "lblEntry" Then
                    oLabel.BackColor = m_DeselectedColor
                End If
            Next


            ' The arrow colours are restated from the mode each time: both rest on the grid, and
            ' otherwise only the chosen arrow is lit.
            If m_iNavigatingPrevious = 0 Then
                lblUp.BackColor = m_DeselectedColor
                lblDown.BackColor = m_DeselectedColor
            ElseIf m_iNavigatingPrevious = 1 Then
                lblUp.BackColor = Color.Black
                lblDown.BackColor = m_SelectedColor
            Else
                lblUp.BackColor = m_SelectedColor
                lblDown.BackColor = m_DeselectedColor
            End If

            ' The darkening pass above may have reset lblShift or lblCAPS when the cursor left it.
            ' These steps light each again while its flag is on, and darken it only when the
            ' cursor just left it with the flag off.
            If m_bShift Then
                lblShift.BackColor = m_SelectedColor
            Else
                If szText = "Shift" Then
                    lblShift.BackColor = m_DeselectedColor
                End If
            End If

            If m_bCAPSLock Then
                lblCAPS.BackColor = m_SelectedColor
            Else
                If szText = "CAPS" Then
                    lblCAPS.BackColor = m_DeselectedColor
                End If
            End If

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Performs the key under the cursor for both the remote Enter path and the mouse path. In the
    ''' history column it steps the history index; on the grid most cells append their caption to
    ''' lblEntry and post the code from mKeyCodes, adding the Shift flag while Shift or CAPS is on.
    ''' The explicit cases below cover cells whose caption is a word rather than a character.
    ''' </summary>
    Private Sub HandleKeyPress()

        If mColumn = 14 Then
            If m_iNavigatingPrevious > 0 Then

                If m_iNavigatingPrevious = 1 Then
                    ' The down arrow (1) raises the index and the up arrow (2) lowers it.
                    ' GoToPreviousEntriesAtIndex then clamps the index and shows the entry.
                    m_iPreviousValueIndex = m_iPreviousValueIndex + 1
                    GoToPreviousEntriesAtIndex()
                Else
                    m_iPreviousValueIndex = m_iPreviousValueIndex - 1
                    GoToPreviousEntriesAtIndex()
                End If
            End If
            ' The history column posts nothing. With mode 0 at column 14 an Enter does nothing at
            ' all.
            Exit Sub
        End If
        Select Case mRow
            Case 0
                Select Case mColumn

                    ' Backspace trims the last echoed character, and it posts Back even when
                    ' lblEntry is already empty.
                    Case 13 ' Back
                        If lblEntry.Text.Length > 0 Then
                            lblEntry.Text = lblEntry.Text.Substring(0, lblEntry.Text.Length - 1)
                        End If
                        SendKeysToApp(Keys.Back)

                    Case Else
                        ' Example: row 0 at column 2 appends "2" and posts Keys.D2. With Shift or
                        ' CAPS on, the caption is "@" and Keys.D2 Or Keys.Shift is posted.
                        lblEntry.Text = lblEntry.Text & mTextEntryArray(mRow, mColumn)
                        If m_bCAPSLock = True Or m_bShift = True Then
                            SendKeysToApp(mKeyCodes(mRow, mColumn) Or Keys.Shift)
                        Else
                            SendKeysToApp(mKeyCodes(mRow, mColumn))
                        End If

                End Select
            Case 1
                Select Case mColumn
                    ' Tab is posted without any echo into lblEntry.
                    Case 0 ' Tab
                        SendKeysToApp(Keys.Tab)
                    Case Else
                        lblEntry.Text = lblEntry.Text & mTextEntryArray(mRow, mColumn)
                        If m_bCAPSLock = True Or m_bShift = True Then
                            SendKeysToApp(mKeyCodes(mRow, mColumn) Or Keys.Shift)
                        Else
                            SendKeysToApp(mKeyCodes(mRow, mColumn))
                        End If

                End Select

            Case 2
                Select Case mColumn
                    Case 0 'CAPS
                        ' CAPS stays on until picked again. Nothing is echoed or posted; only the
                        ' captions are reloaded.
                        m_bCAPSLock = Not (m_bCAPSLock)
                        LoadCharacters()

                    ' Enter appends a CR-LF pair, so a later Back removes only the LF. It posts
                    ' Keys.Enter.
                    Case 12 ' Enter
                        lblEntry.Text = lblEntry.Text & vbCrLf
                        SendKeysToApp(Keys.Enter)

                    Case Else
                        lblEntry.Text = lblEntry.Text & mTextEntryArray(mRow, mColumn)
                        If m_bCAPSLock = True Or m_bShift = True Then
                            SendKeysToApp(mKeyCodes(mRow, mColumn) Or Keys.Shift)
                        Else
                            SendKeysToApp(mKeyCodes(mRow, mColumn))
                        End If
                End Select

            Case 3
                Select Case mColumn
                    ' mKeyCodes holds zero for columns 10 to 12 of row 3, so their four keys are
                    ' spelled out here and posted without the Shift flag. The caption is appended
                    ' in whichever case is loaded.
                    Case Is > 9
                        If mColumn = 10 Then
                            SendKeysToApp(Keys.W)
                            SendKeysToApp(Keys.W)
                            SendKeysToApp(Keys.W)
                            SendKeysToApp(Keys.OemPeriod)
                        ElseIf mColumn = 11 Then
                            SendKeysToApp(Keys.OemPeriod)
                            SendKeysToApp(Keys.C)
                            SendKeysToApp(Keys.O)
                            SendKeysToApp(Keys.M)
                        ElseIf mColumn = 12 Then
                            SendKeysToApp(Keys.OemPeriod)
                            SendKeysToApp(Keys.N)
                            SendKeysToApp(Keys.E)
                            SendKeysToApp(Keys.T)
                        End If
                        lblEntry.Text = lblEntry.Text & mTextEntryArray(mRow, mColumn)
                    Case Else
                        lblEntry.Text = lblEntry.Text & mTextEntryArray(mRow, mColumn)
                        If m_bCAPSLock = True Or m_bShift = True Then
                            SendKeysToApp(mKeyCodes(mRow, mColumn) Or Keys.Shift)
                        Else
                            SendKeysToApp(mKeyCodes(mRow, mColumn))
                        End If
                End Select

            Case 4
                Select Case mColumn
                    ' Only the Enter path in frmEntry_KeyDown drops Shift after the next key.
                    ' Through mouse clicks, Shift stays on until it is clicked again.
                    Case 0 'Shift
                        m_bShift = Not (m_bShift)
                        LoadCharacters()
                    Case 1 ' Erase
                        ' Erase empties lblEntry and posts a single Delete key.
                        lblEntry.Text = Nothing
                        SendKeysToApp(Keys.Delete)
                    Case 2 ' Space
                        lblEntry.Text = lblEntry.Text & " "
                        SendKeysToApp(Keys.Space)
                    ' Setting DialogResult ends the modal ShowDialog, so GetTextFromUser resumes
                    ' and copies lblEntry back to its caller.
                    Case 3 ' OK
                        Me.DialogResult = DialogResult.OK
                        Exit Sub
                End Select
        End Select

    End Sub

    ''' <summary>
    ''' Rebuilds both tables from the Shift and CAPS flags and rewrites the character labels.
    ''' GetTextFromUser calls it before the form shows, and it runs again after each Shift or CAPS
    ''' toggle and after the Shift reset in frmEntry_KeyDown. Captions that never change (Backspace,
    ''' Tab, CAPS, Enter and row 4) are not written to any label.
    ''' </summary>
    Private Sub LoadCharacters()

        ' Keys(3, 13) gives upper bounds 3 and 13, that is four rows of fourteen codes.
        mKeyCodes = New Keys(3, 13) {}
        mKeyCodes(0, 0) = Keys.Oem3
        mKeyCodes(0, 1) = Keys.D1
        mKeyCodes(0, 2) = Keys.D2
        mKeyCodes(0, 3) = Keys.D3
        mKeyCodes(0, 4) = Keys.D4
        mKeyCodes(0, 5) = Keys.D5
        mKeyCodes(0, 6) = Keys.D6
        mKeyCodes(0, 7) = Keys.D7
        mKeyCodes(0, 8) = Keys.D8
        mKeyCodes(0, 9) = Keys.D9
        mKeyCodes(0, 10) = Keys.D0
        mKeyCodes(0, 11) = Keys.OemMinus
        mKeyCodes(0, 12) = Keys.Oemplus
        mKeyCodes(0, 13) = Keys.Back

        mKeyCodes(1, 0) = Keys.Tab
        mKeyCodes(1, 1) = Keys.Q
        mKeyCodes(1, 2) = Keys.W
        mKeyCodes(1, 3) = Keys.E
        mKeyCodes(1, 4) = Keys.R
        mKeyCodes(1, 5) = Keys.T
        mKeyCodes(1, 6) = Keys.Y
        mKeyCodes(1, 7) = Keys.U
        mKeyCodes(1, 8) = Keys.I
        mKeyCodes(1, 9) = Keys.O
        mKeyCodes(1, 10) = Keys.P
        mKeyCodes(1, 11) = Keys.OemOpenBrackets
        mKeyCodes(1, 12) = Keys.OemCloseBrackets
        mKeyCodes(1, 13) = Keys.OemBackslash

        mKeyCodes(2, 0) = Keys.CapsLock
        mKeyCodes(2, 1) = Keys.A
        mKeyCodes(2, 2) = Keys.S
        mKeyCodes(2, 3) = Keys.D
        mKeyCodes(2, 4) = Keys.F
        mKeyCodes(2, 5) = Keys.G
        mKeyCodes(2, 6) = Keys.H
        mKeyCodes(2, 7) = Keys.J
        mKeyCodes(2, 8) = Keys.K
        mKeyCodes(2, 9) = Keys.L
        mKeyCodes(2, 10) = Keys.Oem1
        mKeyCodes(2, 11) = Keys.Oem7
        mKeyCodes(2, 12) = Keys.Enter
        ' Cells with no single key hold zero, since Nothing for an enum is 0. Their captions are
        ' either empty or spelled out in HandleKeyPress.
        mKeyCodes(2, 13) = 0

        mKeyCodes(3, 0) = Keys.Z
        mKeyCodes(3, 1) = Keys.X
        mKeyCodes(3, 2) = Keys.C
        mKeyCodes(3, 3) = Keys.V
        mKeyCodes(3, 4) = Keys.B
        mKeyCodes(3, 5) = Keys.N
        mKeyCodes(3, 6) = Keys.M
        mKeyCodes(3, 7) = Keys.Oemcomma
        mKeyCodes(3, 8) = Keys.OemPeriod
        mKeyCodes(3, 9) = Keys.OemQuestion
        mKeyCodes(3, 10) = Nothing
        mKeyCodes(3, 11) = Nothing
        mKeyCodes(3, 12) = Nothing
        mKeyCodes(3, 13) = Nothing

        ' Shift and CAPS select the same upper set, so CAPS also shifts digits and punctuation;
        ' for example, row 0 at column 1 shows "!" rather than "1".
        If m_bShift Or m_bCAPSLock Then

            ' Five rows, so row 4 can carry Shift, Erase, Space and OK. Empty strings mark cells
            ' that have no key.
            mTextEntryArray = New String(4, 13) {}


            mTextEntryArray(0, 0) = "~"
            mTextEntryArray(0, 1) = "!"
            mTextEntryArray(0, 2) = "@"
            mTextEntryArray(0, 3) = "#"
            mTextEntryArray(0, 4) = "$"
            mTextEntryArray(0, 5) = "%"
            mTextEntryArray(0, 6) = "^"
            mTextEntryArray(0, 7) = "&"
            mTextEntryArray(0, 8) = "*"
            mTextEntryArray(0, 9) = "("
            mTextEntryArray(0, 10) = ")"
            mTextEntryArray(0, 11) = "_"
            mTextEntryArray(0, 12) = "+"
            mTextEntryArray(0, 13) = "Backspace"

            mTextEntryArray(1, 0) = "Tab"
            mTextEntryArray(1, 1) = "Q"
            mTextEntryArray(1, 2) = "W"
            mTextEntryArray(1, 3) = "E"
            mTextEntryArray(1, 4) = "R"
            mTextEntryArray(1, 5) = "T"
            mTextEntryArray(1, 6) = "Y"
            mTextEntryArray(1, 7) = "U"
            mTextEntryArray(1, 8) = "I"
            mTextEntryArray(1, 9) = "O"
            mTextEntryArray(1, 10) = "P"
            mTextEntryArray(1, 11) = "{"
            mTextEntryArray(1, 12) = "}"
            mTextEntryArray(1, 13) = "|"

            mTextEntryArray(2, 0) = "CAPS"
            mTextEntryArray(2, 1) = "A"
            mTextEntryArray(2, 2) = "S"
            mTextEntryArray(2, 3) = "D"
            mTextEntryArray(2, 4) = "F"
            mTextEntryArray(2, 5) = "G"
            mTextEntryArray(2, 6) = "H"
            mTextEntryArray(2, 7) = "J"
            mTextEntryArray(2, 8) = "K"
            mTextEntryArray(2, 9) = "L"
            mTextEntryArray(2, 10) = ":"
            mTextEntryArray(2, 11) = """"
            mTextEntryArray(2, 12) = "Enter"
            mTextEntryArray(2, 13) = ""

            mTextEntryArray(3, 0) = "Z"
            mTextEntryArray(3, 1) = "X"
            mTextEntryArray(3, 2) = "C"
            mTextEntryArray(3, 3) = "V"
            mTextEntryArray(3, 4) = "B"
            mTextEntryArray(3, 5) = "N"
            mTextEntryArray(3, 6) = "M"
            mTextEntryArray(3, 7) = "<"
            mTextEntryArray(3, 8) = ">"
            mTextEntryArray(3, 9) = "?"
            mTextEntryArray(3, 10) = "WWW."
            mTextEntryArray(3, 11) = ".COM"
            mTextEntryArray(3, 12) = ".NET"
            mTextEntryArray(3, 13) = ""

            mTextEntryArray(4, 0) = "Shift"
            mTextEntryArray(4, 1) = "Erase"
            mTextEntryArray(4, 2) = "Space"
            mTextEntryArray(4, 3) = "OK"
            mTextEntryArray(4, 4) = ""
            mTextEntryArray(4, 5) = ""
            mTextEntryArray(4, 6) = ""
            mTextEntryArray(4, 7) = ""
            mTextEntryArray(4, 8) = ""
            mTextEntryArray(4, 9) = ""
            mTextEntryArray(4, 10) = ""
            mTextEntryArray(4, 11) = ""
            mTextEntryArray(4, 12) = ""
            mTextEntryArray(4, 13) = ""

        Else


            mTextEntryArray = New String(4, 13) {}


            mTextEntryArray(0, 0) = "`"
            mTextEntryArray(0, 1) = "1"
            mTextEntryArray(0, 2) = "2"
            mTextEntryArray(0, 3) = "3"
            mTextEntryArray(0, 4) = "4"
            mTextEntryArray(0, 5) = "5"
            mTextEntryArray(0, 6) = "6"
            mTextEntryArray(0, 7) = "7"
            mTextEntryArray(0, 8) = "8"
            mTextEntryArray(0, 9) = "9"
            mTextEntryArray(0, 10) = "0"
            mTextEntryArray(0, 11) = "-"
            mTextEntryArray(0, 12) = "="
            mTextEntryArray(0, 13) = "Backspace"

            mTextEntryArray(1, 0) = "Tab"
            mTextEntryArray(1, 1) = "q"
            mTextEntryArray(1, 2) = "w"
            mTextEntryArray(1, 3) = "e"
            mTextEntryArray(1, 4) = "r"
            mTextEntryArray(1, 5) = "t"
            mTextEntryArray(1, 6) = "y"
            mTextEntryArray(1, 7) = "u"
            mTextEntryArray(1, 8) = "i"
            mTextEntryArray(1, 9) = "o"
            mTextEntryArray(1, 10) = "p"
            mTextEntryArray(1, 11) = "["
            mTextEntryArray(1, 12) = "]"
            mTextEntryArray(1, 13) = "\"

            mTextEntryArray(2, 0) = "CAPS"
            mTextEntryArray(2, 1) = "a"
            mTextEntryArray(2, 2) = "s"
            mTextEntryArray(2, 3) = "d"
            mTextEntryArray(2, 4) = "f"
            mTextEntryArray(2, 5) = "g"
            mTextEntryArray(2, 6) = "h"
            mTextEntryArray(2, 7) = "j"
            mTextEntryArray(2, 8) = "k"
            mTextEntryArray(2, 9) = "l"
            mTextEntryArray(2, 10) = ";"
            mTextEntryArray(2, 11) = "'"
            mTextEntryArray(2, 12) = "Enter"
            mTextEntryArray(2, 13) = ""

            mTextEntryArray(3, 0) = "z"
            mTextEntryArray(3, 1) = "x"
            mTextEntryArray(3, 2) = "c"
            mTextEntryArray(3, 3) = "v"
            mTextEntryArray(3, 4) = "b"
            mTextEntryArray(3, 5) = "n"
            mTextEntryArray(3, 6) = "m"
            mTextEntryArray(3, 7) = ","
            mTextEntryArray(3, 8) = "."
            mTextEntryArray(3, 9) = "/"
            mTextEntryArray(3, 10) = "www."
            mTextEntryArray(3, 11) = ".com"
            mTextEntryArray(3, 12) = ".net"
            mTextEntryArray(3, 13) = ""

            mTextEntryArray(4, 0) = "Shift"
            mTextEntryArray(4, 1) = "Erase"
            mTextEntryArray(4, 2) = "Space"
            mTextEntryArray(4, 3) = "OK"
            mTextEntryArray(4, 4) = ""
            mTextEntryArray(4, 5) = ""
            mTextEntryArray(4, 6) = ""
            mTextEntryArray(4, 7) = ""
            mTextEntryArray(4, 8) = ""
            mTextEntryArray(4, 9) = ""
            mTextEntryArray(4, 10) = ""
            mTextEntryArray(4, 11) = ""
            mTextEntryArray(4, 12) = ""
            mTextEntryArray(4, 13) = ""
        End If

        ' Shift's highlight follows its flag on every reload, including the first one from
        ' GetTextFromUser. lblCAPS is coloured only by the key handlers.
        If m_bShift Then
            lblShift.BackColor = m_SelectedColor
        Else
            lblShift.BackColor = m_DeselectedColor
        End If

        ' The pairing of grid cells and labels exists only in this list. The handlers find labels
        ' again by caption, so two cells with the same caption would both light up together.
        Label1.Text = mTextEntryArray(0, 0)
        Label31.Text = mTextEntryArray(0, 1)
        Label32.Text = mTextEntryArray(0, 2)
        Label33.Text = mTextEntryArray(0, 3)
        Label34.Text = mTextEntryArray(0, 4)
        Label35.Text = mTextEntryArray(0, 5)
        Label36.Text = mTextEntryArray(0, 6)
        Label37.Text = mTextEntryArray(0, 7)
        Label38.Text = mTextEntryArray(0, 8)
        Label39.Text = mTextEntryArray(0, 9)
        Label30.Text = mTextEntryArray(0, 10)
        lblDash.Text = mTextEntryArray(0, 11)
        Label2.Text = mTextEntryArray(0, 12)

        Label20.Text = mTextEntryArray(1, 1)
        Label26.Text = mTextEntryArray(1, 2)
        Label8.Text = mTextEntryArray(1, 3)
        Label21.Text = mTextEntryArray(1, 4)
        Label23.Text = mTextEntryArray(1, 5)
        Label28.Text = mTextEntryArray(1, 6)
        Label24.Text = mTextEntryArray(1, 7)
        Label12.Text = mTextEntryArray(1, 8)
        Label18.Text = mTextEntryArray(1, 9)
        Label19.Text = mTextEntryArray(1, 10)
        Label40.Text = mTextEntryArray(1, 11)
        Label41.Text = mTextEntryArray(1, 12)
        Label42.Text = mTextEntryArray(1, 13)

        Label4.Text = mTextEntryArray(2, 1)
        Label22.Text = mTextEntryArray(2, 2)
        Label7.Text = mTextEntryArray(2, 3)
        Label9.Text = mTextEntryArray(2, 4)
        Label10.Text = mTextEntryArray(2, 5)
        Label11.Text = mTextEntryArray(2, 6)
        Label13.Text = mTextEntryArray(2, 7)
        Label14.Text = mTextEntryArray(2, 8)
        Label15.Text = mTextEntryArray(2, 9)
        lblColon.Text = mTextEntryArray(2, 10)
        lblTick.Text = mTextEntryArray(2, 11)

        Label29.Text = mTextEntryArray(3, 0)
        Label27.Text = mTextEntryArray(3, 1)
        Label6.Text = mTextEntryArray(3, 2)
        Label25.Text = mTextEntryArray(3, 3)
        Label5.Text = mTextEntryArray(3, 4)
        Label17.Text = mTextEntryArray(3, 5)
        Label16.Text = mTextEntryArray(3, 6)
        lblComma.Text = mTextEntryArray(3, 7)
        lblPeriod.Text = mTextEntryArray(3, 8)
        lblSlash.Text = mTextEntryArray(3, 9)
        lblWebPrefix.Text = mTextEntryArray(3, 10)
        lblComSuffix.Text = mTextEntryArray(3, 11)
        lblNetSuffix.Text = mTextEntryArray(3, 12)
    End Sub

    ''' <summary>
    ''' Clamps m_iPreviousValueIndex to 0..Count-1 and shows that item, so repeated presses at
    ''' either end stay on the first or last entry. With 3 items, index 3 becomes 2 and index -1
    ''' becomes 0. An empty history leaves the entry as it is.
    ''' </summary>
    Private Sub GoToPreviousEntriesAtIndex()
        If m_oPreviousCollection.Count = 0 Then Exit Sub
        If m_iPreviousValueIndex < 0 Then
            lblEntry.Text = m_oPreviousCollection(0)
            m_iPreviousValueIndex = 0
        Else
            If m_iPreviousValueIndex >= m_oPreviousCollection.Count - 1 Then
                m_iPreviousValueIndex = m_oPreviousCollection.Count - 1
                lblEntry.Text = m_oPreviousCollection(m_oPreviousCollection.Count - 1)
            Else
                lblEntry.Text = m_oPreviousCollection(m_iPreviousValueIndex)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Entry point for callers. szInitString seeds lblEntry and receives its final text, oPoint and
    ''' iWidth place the form, oPreviousItems is the history walked by the arrows, and lHandle is
    ''' the window that receives the posted keys. ShowDialog blocks until the dialog closes, either
    ''' through OK setting DialogResult or by any other close, and the text is copied back in both
    ''' cases.
    ''' </summary>
    Public Sub GetTextFromUser(ByRef szInitString As String, ByVal szTitle As String, ByVal oPoint As Point, ByVal iWidth As Integer, ByVal oPreviousItems As ComboBox.ObjectCollection, ByVal lHandle As System.IntPtr, Optional ByVal bIsPasswordEntry As Boolean = False)

        lblEntry.Text = szInitString
        lblTitle.Text = szTitle
        m_iTop = oPoint.Y
        m_iLeft = oPoint.X
        m_iWidth = iWidth
        m_oPreviousCollection = oPreviousItems
        m_lWindHandle = lHandle
        m_bIsPasswordEntry = bIsPasswordEntry
        ' LoadCharacters has to run before ShowDialog so the labels have captions and
        ' mTextEntryArray exists when the first key arrives; the constructor does not build it.
        LoadCharacters()
        ShowDialog()
        szInitString = lblEntry.Text
    End Sub

    ''' <summary>
    ''' A password entry keeps its text in lblEntry but shows one * per character.
    ''' </summary>
    Private Sub lblEntry_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles lblEntry.Paint
        If m_bIsPasswordEntry Then
            ' Clearing to the back colour paints over the label before the stars are drawn, while
            ' lblEntry.Text keeps the real value that GetTextFromUser returns. For example, "abc"
            ' is drawn as three stars.
            e.Graphics.Clear(lblEntry.BackColor)
            TextRenderer.DrawText(e.Graphics, New String("*"c, Len(lblEntry.Text)), lblEntry.Font, lblEntry.ClientRectangle, lblEntry.ForeColor, TextFormatFlags.VerticalCenter)
        End If
    End Sub

    ''' <summary>
    ''' Runs as ShowDialog shows the form. It applies the placement stored by GetTextFromUser, puts
    ''' the cursor back on OK in grid mode with history index 0, and darkens every label except the
    ''' title and entry before lighting lblOK.
    ''' </summary>
    Private Sub frmEntry_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim oLabel As Label

        Me.Top = m_iTop
        Me.Left = m_iLeft
        Me.Width = m_iWidth
        ' The height is fixed at 272 whatever width the caller passes.
        Me.Height = 272
        m_oRectangle = New Rectangle(m_iLeft, m_iTop, m_iWidth, 272)
        mRow = 4
        mColumn = 3
        m_iNavigatingPrevious = 0
        m_iPreviousValueIndex = 0

        For Each oLabel In Me.Controls
            If oLabel.Name <> "lblTitle" And oLabel.Name <> "lblEntry" Then
                oLabel.BackColor = m_DeselectedColor
            End If
        Next
        lblOK.BackColor = m_SelectedColor
        oLabel = Nothing
    End Sub

    ''' <summary>
    ''' Mouse path: the clicked label becomes the cursor cell, the highlight is redrawn as in
    ''' frmEntry_KeyDown, and HandleKeyPress performs the key.
    ''' </summary>
    Private Sub AllLabel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblShift.MouseDown, lblCAPS.MouseDown, lblOK.MouseDown, lblUp.MouseDown, lblDown.MouseDown, lblSlash.MouseDown, lblWebPrefix.MouseDown, lblColon.MouseDown, lblTick.MouseDown, lblComSuffix.MouseDown, lblNetSuffix.MouseDown, lblDash.MouseDown, lblPeriod.MouseDown, lblComma.MouseDown, lblSpace.MouseDown, lblClear.MouseDown, lblDelete.MouseDown, Label1.MouseDown, Label2.MouseDown, Label3.MouseDown, Label4.MouseDown, Label5.MouseDown, Label6.MouseDown, Label7.MouseDown, Label8.MouseDown, Label9.MouseDown, Label10.MouseDown, Label11.MouseDown, Label12.MouseDown, Label13.MouseDown, Label14.MouseDown, Label15.MouseDown, Label16.MouseDown, Label17.MouseDown, Label18.MouseDown, Label19.MouseDown, Label20.MouseDown, Label21.MouseDown, Label22.MouseDown, Label23.MouseDown, Label24.MouseDown, Label25.MouseDown, Label26.MouseDown, Label27.MouseDown, Label28.MouseDown, Label29.MouseDown, Label30.MouseDown, Label31.MouseDown, Label32.MouseDown, Label33.MouseDown, Label34.MouseDown, Label35.MouseDown, Label36.MouseDown, Label37.MouseDown, Label38.MouseDown, Label39.MouseDown, Label40.MouseDown, Label41.MouseDown, Label42.MouseDown, Label44.MouseDown
        Dim iRowPointer As Integer
        Dim iColumnPointer As Integer
        Dim bDone As Boolean
        Dim szText As String
        Dim lblLoop As New Label
        Dim szValue As String

        ' A click on an arrow picks the history mode directly: lblDown gives 1, lblUp gives 2, and
        ' any other label leaves history.
        If sender Is lblDown Then
            m_iNavigatingPrevious = 1
        ElseIf sender Is lblUp Then
            m_iNavigatingPrevious = 2
        Else
            m_iNavigatingPrevious = 0
        End If

        ' szText is the key being left, so it is read from the cursor column, not from the history
        ' mode just set above.
        If mColumn = 14 Then
            szText = "NavigateEntries"
        Else
            If mRow = 2 And mColumn = 0 Then szText = "CAPS"
            If mRow = 4 And mColumn = 0 Then szText = "Shift"
            szText = mTextEntryArray(mRow, mColumn)
        End If

        ' Only senders whose runtime type is exactly Label go on; lblLoop is created here just to
        ' supply that type for the comparison.
        If sender.GetType Is lblLoop.GetType = False Then
            Exit Sub
        End If

        ' sender is an Object, so BackColor and Text are reached by late binding. The clicked
        ' label lights up at once, and its caption is then used to find its cell.
        sender.BackColor = m_SelectedColor
        szValue = CType(sender.Text, String)


        ' Maps the clicked label back to a grid cell by its text, taking the first match in row
        ' order. Only the arrows are in no cell.
        For iRowPointer = 0 To UBound(mTextEntryArray, 1)

            For iColumnPointer = 0 To UBound(mTextEntryArray, 2)

                If szValue = mTextEntryArray(iRowPointer, iColumnPointer) Then
                    bDone = True
                    Exit For
                End If
            Next
            If bDone = True Then Exit For

        Next

        ' lblOK is placed at row 4, column 3 directly rather than by its text. An arrow selects the
        ' history column and keeps the row, so the remote keys can leave it again.
        If sender Is lblOK Then
            mColumn = 3
            mRow = 4
        ElseIf bDone Then
            mRow = iRowPointer
            mColumn = iColumnPointer
        Else
            mColumn = 14
        End If

        ' The repaint repeats frmEntry_KeyDown's steps with the new cursor: light the new caption
        ' or arrow, darken the old caption szText, restate the arrows, and re-light Shift and CAPS
        ' while they are on.
        If mColumn = 14 Then

            If m_iNavigatingPrevious = 1 Then
                lblDown.BackColor = m_SelectedColor
                lblUp.BackColor = m_DeselectedColor
            End If
            If m_iNavigatingPrevious = 2 Then
                lblUp.BackColor = m_SelectedColor
                lblDown.BackColor = m_DeselectedColor
            End If


        Else
            For Each lblLoop In Me.Controls
                If lblLoop.Text = mTextEntryArray(mRow, mColumn) And lblLoop.Name <> "lblEntry" And lblLoop.Name <> "lblDown" Then

                    lblLoop.BackColor = m_SelectedColor

                End If
            Next

        End If


        For Each lblLoop In Me.Controls
            If lblLoop.Text = szText And lblLoop.Name <> "lblEntry" Then
                lblLoop.BackColor = m_DeselectedColor
            End If
        Next

        If m_iNavigatingPrevious = 0 Then
            lblUp.BackColor = m_DeselectedColor
            lblDown.BackColor = m_DeselectedColor
        ElseIf m_iNavigatingPrevious = 1 Then
            lblUp.BackColor = m_DeselectedColor
            lblDown.BackColor = m_SelectedColor
        Else
            lblUp.BackColor = m_SelectedColor
            lblDown.BackColor = m_DeselectedColor
        End If

        If m_bShift Then
            lblShift.BackColor = m_SelectedColor
        Else
            If szText = "Shift" Then
                lblShift.BackColor = m_DeselectedColor
            End If
        End If

        If m_bCAPSLock Then
            lblCAPS.BackColor = m_SelectedColor
        Else
            If szText = "CAPS" Then
                lblCAPS.BackColor = m_DeselectedColor
            End If
        End If

        ' The key runs after the repaint. A click on OK closes the dialog with lblOK already lit,
        ' a click on an arrow steps the history, and a click at column 14 with mode 0 does
        ' nothing.
        HandleKeyPress()
    End Sub
    ''' <summary>
    ''' Posts one WM_KEYDOWN with the Keys value as wParam and 0 as lParam to the target window,
    ''' after bringing that window forward and focusing it, and then brings this form back to the
    ''' foreground. PostMessage only queues the message, so the target handles it after this method
    ''' returns. Any exception is absorbed by the empty Catch.
    ''' </summary>
    Private Sub SendKeysToApp(ByVal oKey As Keys)
        Try
            If m_lWindHandle.ToInt32 = 0 Then Exit Sub
            SetForegroundWindow(m_lWindHandle)
            SetFocusX(m_lWindHandle)
            ' oKey may carry the Keys.Shift flag added by HandleKeyPress; it is passed on
            ' unchanged inside wParam.
            PostMessage(m_lWindHandle, WM_KEYDOWN, oKey, 0)
            SetForegroundWindow(Me.Handle)
        Catch
        End Try
    End Sub

    Private Sub frmEntry_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

    End Sub
End Class
