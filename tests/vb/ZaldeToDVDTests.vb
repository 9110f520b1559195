Imports AxMSWEBDVDLib
Imports MSWEBDVDLib

''' <summary>
''' frmMain started as the program starts it: its Load reads the command line (set through Mono's
''' runtime), the keys from ../zaldeTo.cfg beside the build, and the disc from DV/VIDEO_TS in the
''' working folder (chapters of 10 and 20 seconds in title 1, one of 5 seconds in title 2).
''' </summary>
Public Class ZaldeToDVDTests
    Implements IDisposable

    ''' <summary>
    ''' Start hands this list to StartForm, and Dispose disposes each form it holds once the test
    ''' ends.
    ''' </summary>
    Private ReadOnly m_Forms As New List(Of Form)

    Public Sub New()
        Directory.CreateDirectory(Path.Combine("DV", "VIDEO_TS"))
        ' Each entry is "file:seconds": two files make title 1 and one makes title 2, matching the
        ' chapters the tests expect.
        For Each szFile As String In New String() {"VTS_01_1.VOB:10", "VTS_01_2.VOB:20", "VTS_02_1.VOB:5"}
            Using oFile As New FileStream(Path.Combine("DV", "VIDEO_TS", szFile.Split(":"c)(0)), FileMode.Create)
                ' The file length is the seconds times 625000, so "VTS_01_1.VOB:10" gives a
                ' 6,250,000-byte file.
                oFile.SetLength(CLng(szFile.Split(":"c)(1)) * 625000)
            End Using
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f As Form In m_Forms
            f.Dispose()
        Next
    End Sub

    Private Function Start(ByVal szCommand As String) As Form
        Return StartForm(Of zaldeTo_DVD.frmMain)("zaldeToDVD.exe " & szCommand, m_Forms)
    End Function

    Private Shared Sub Press(ByVal f As Form, ByVal ParamArray keys As Keys())
        For Each key As Keys In keys
            ' Each key goes straight to frmMain_KeyDown in the given order, where the first
            ' matching case in its Select decides the action.
            Run(f, "frmMain_KeyDown", f, New KeyEventArgs(key))
        Next
    End Sub

    Private Shared Function Player(ByVal f As Form) As AxMSWebDVD
        ' Handles-bound members such as DVDPlayer are stored in underscore-prefixed fields, which
        ' is why the names here start with "_".
        Return CType(Field(f, "_DVDPlayer"), AxMSWebDVD)
    End Function

    ' Ticks Timer2 as its timer would, until it stops itself.
    Private Shared Sub Slide(ByVal f As Form)
        For i As Integer = 1 To 100
            ' Timer2 turns itself off when a slide ends, about 18 ticks for a full slide, so the
            ' 100-tick limit only bounds the loop.
            If Not CType(Field(f, "_Timer2"), Timer).Enabled Then Return
            Run(f, "Timer2_Tick", f, EventArgs.Empty)
        Next
    End Sub

    ' Picks item iItem of the popup menu once open() has shown it: Down iItem times, then Enter, as
    ' the message loop hands the keys to the list.
    Private Shared Sub Choose(ByVal f As Form, ByVal iItem As Integer, ByVal open As Action)
        Answer(open, Sub(oPopup)
                         Dim oList As Control = CType(Field(oPopup, "_lstList"), Control)
                         For i As Integer = 0 To iItem
                             ' &H100 is WM_KEYDOWN, so item 2 sends Down, Down, then Enter.
                             oList.PreProcessMessage(Message.Create(oList.Handle, &H100, New IntPtr(If(i < iItem, Keys.Down, Keys.Enter)), IntPtr.Zero))
                         Next
                     End Sub)
    End Sub

    <Fact>
    Public Sub DiscPlaysAndTheTitleBarShowsChapterAndTimeWithoutADiscNoDVD()
        ' Load takes exactly three characters after "/drive=", so "DV/" sets DVDDirectory to
        ' "DV/video_ts".
        Dim f As Form = Start("/drive=DV/")
        Assert.Equal(DVDFilterState.dvdState_Running, Player(f).PlayState)
        Pump(3000, Function() Player(f).CurrentTime <> "00:00:00" And CStr(Field(f, "m_szTitle")).EndsWith("Chapter 1"))
        ' Title 1 holds the 10- and 20-second chapters, so Timer1_Tick shows a total of 00:00:30.
        Run(f, "Timer1_Tick", f, EventArgs.Empty)
        Assert.EndsWith(" - Chapter 1", CStr(Field(f, "m_szTitle")))
        Assert.Equal("00:00:01 : (00:00:30)", Field(f, "m_szTime"))
        ' Without /toolbar, Load hides the button bar.
        Assert.False(CType(Field(f, "_DVDButtons"), Control).Visible)

        ' With no /drive switch, DVDDirectory stays empty, so Load plays nothing and sets the
        ' no-disc texts.
        f = Start("")
        Assert.Equal("No DVD detected.  Please insert a DVD in the drive", Field(f, "m_szTitle"))
        Assert.Equal("No DVD", Field(f, "m_szStatusString"))
        ' Play then goes on to the drive's label (GetVolumeInformationA), which can't run here.
        Assert.IsType(Of DllNotFoundException)(Record.Exception(Sub() Run(f, "PlayDVD")).InnerException)
    End Sub

    <Fact>
    Public Sub RemoteKeysFromTheConfigDriveThePlayerAndItsMenu()
        Dim f As Form = Start("/drive=DV/")
        Press(f, Keys.Pause)
        Assert.Equal(DVDFilterState.dvdState_Paused, Player(f).PlayState)
        Press(f, Keys.Pause)
        Assert.Equal(DVDFilterState.dvdState_Running, Player(f).PlayState)
        Dim szSpeeds As New List(Of String)
        ' Load starts the speed at 1, and FastForward doubles it until 8 and then wraps, giving 2,
        ' 4, 8, 1. Rewind shares the value, so 1 becomes 2.
        For i As Integer = 1 To 4
            Press(f, Keys.F)
            szSpeeds.Add(CStr(Field(f, "m_szStatusString")))
        Next
        Press(f, Keys.R)
        szSpeeds.Add(CStr(Field(f, "m_szStatusString")))
        Assert.Equal(New String() {"FFW: 2x", "FFW: 4x", "FFW: 8x", "FFW: 1x", "REW: 2x"}, szSpeeds)
        ' NextChapter sets the title itself instead of waiting for a player event.
        Press(f, Keys.N)
        Assert.Equal(2, Player(f).CurrentChapter)
        Assert.EndsWith(" - Chapter 2", CStr(Field(f, "m_szTitle")))
        Press(f, Keys.B)
        Assert.Equal(1, Player(f).CurrentChapter)
        Press(f, Keys.S)
        Assert.Equal(DVDFilterState.dvdState_Stopped, Player(f).PlayState)
        ' With zaldeTo.cfg present, P is the play key, so PlayDVD sets "Play". Without the file, P
        ' would pause.
        Press(f, Keys.P)
        Assert.Equal("Play", Field(f, "m_szStatusString"))

        ' In the disc's root menu each arrow moves to the other chapter's button, and Enter plays it.
        For Each oStep As Object() In New Object()() {New Object() {Keys.Down, 2}, New Object() {Keys.Up, 1}, New Object() {Keys.Right, 2}, New Object() {Keys.Left, 1}}
            ' The menu is reopened for every step, so each arrow moves from the same starting
            ' button.
            Player(f).ShowMenu(DVDMenuIDConstants.dvdMenu_Root)
            Press(f, CType(oStep(0), Keys), Keys.Enter)
            Assert.Equal(oStep(1), Player(f).CurrentChapter)
        Next
    End Sub

    <Fact>
    Public Sub BackKeyPopupMenuResumesOrOpensTheRootAndTitleMenus()
        Dim f As Form = Start("/drive=DV/")
        Press(f, Keys.Pause)
        ' Item 0 is "Resume playing DVD", and MenuDVD calls Resume on it, which ends the pause.
        Choose(f, 0, Sub() Press(f, Keys.Back))
        Assert.Equal(DVDFilterState.dvdState_Running, Player(f).PlayState)
        Assert.True(f.Enabled)

        ' Item 1 opens the root menu; Right then Enter plays chapter 2.
        Choose(f, 1, Sub() Press(f, Keys.Back))
        Press(f, Keys.Right, Keys.Enter)
        Assert.Equal(2, Player(f).CurrentChapter)

        ' Item 2 opens the title menu, and choosing its second entry plays title 2, whose only
        ' chapter lasts 5 seconds.
        Choose(f, 2, Sub() Press(f, Keys.Back))
        Press(f, Keys.Right, Keys.Enter)
        Assert.Equal("00:00:05", Player(f).TotalTitleTime)
    End Sub

    <Fact>
    Public Sub BarsSlideAwayAfterTheFadeDelayAndComeBackOnMouseMove()
        Dim f As Form = Start("/drive=DV/")
        Dim pnlStatus As Control = CType(Field(f, "_pnlStatus"), Control)
        ' TimerFade_Tick clears m_bBarHidden and starts Timer2, so Slide runs the slide-out, which
        ' ends by disabling the player.
        Run(f, "TimerFade_Tick", f, EventArgs.Empty)
        Slide(f)
        Assert.True(pnlStatus.Bottom <= 0)
        Assert.False(Player(f).Enabled)

        ' MouseMove reads MousePosition rather than e, so the real cursor is moved to y 100, above
        ' the bottom two rows.
        Cursor.Position = New Point(100, 100)
        Dim eMove As New MouseEventArgs(MouseButtons.None, 0, 100, 100, 0)
        ' The first move after hiding only clears m_bHiding. The second enables the player, and
        ' ShowTitleAndTime sees a negative Top and starts the slide-in.
        Run(f, "frmMain_MouseMove", f, eMove)
        Run(f, "frmMain_MouseMove", f, eMove)
        Slide(f)
        Assert.Equal(0, pnlStatus.Top)
        Assert.True(Player(f).Enabled)
    End Sub

    <Fact>
    Public Sub ToolbarIsShownAndItsCommandsDriveTheSameActions()
        Dim f As Form = Start("/toolbar /drive=DV/")
        Dim oBar As AxShockwaveFlashObjects.AxShockwaveFlash = CType(Field(f, "_DVDButtons"), AxShockwaveFlashObjects.AxShockwaveFlash)
        Assert.True(oBar.Visible)
        Assert.EndsWith("DVDButtons.swf", oBar.Movie)

        Dim szStatus As New List(Of String)
        For Each szCommand As String In New String() {"Pause", "Play", "FastForward", "Rewind", "NextChapter", "PreviousChapter", "Stop"}
            ' Play ends at GetVolumeInformationA (the drive's label), which can't run here.
            Record.Exception(Sub() Run(f, "DVDButtons_FSCommand", f, New AxShockwaveFlashObjects._IShockwaveFlashEvents_FSCommandEvent(szCommand, "")))
            szStatus.Add(CStr(Field(f, "m_szStatusString")))
        Next
        Assert.Equal(New String() {"Pause", "Play", "FFW: 2x", "REW: 4x", "Next", "Previous", "Stop"}, szStatus)

        Choose(f, 1, Sub() Run(f, "DVDButtons_FSCommand", f, New AxShockwaveFlashObjects._IShockwaveFlashEvents_FSCommandEvent("Menu", "")))
        Assert.Equal(DVDFilterState.dvdState_Running, Player(f).PlayState)
    End Sub

    <Fact>
    Public Sub DesktopCcFontSizeAndDelaySwitchesTakeEffect()
        ' "/desktop=1" picks AllScreens(0), and "/delay=03" becomes 3 × 1000 ms.
        Dim f As Form = Start("/desktop=1 /cc /drive=DV/ /fontsize=20 /delay=03")
        Assert.Equal(Screen.AllScreens(0).Bounds, Field(f, "m_DisplayRectangle"))
        Assert.True(Player(f).CCActive)
        Assert.Equal(20.0F, f.Font.Size)
        Assert.Equal(3000, CType(Field(f, "_TimerFade"), Timer).Interval)
    End Sub

    <Fact>
    Public Sub AFailingSwitchSkipsTheSwitchesAfterItAndNoDiscIsPlayed()
        ' The /drive value fails, and because one Try covers all the options, /fontsize after it
        ' is never parsed, the font stays at 14.25, and DVDDirectory stays empty.
        Dim f As Form = Start("/drive=XY/ /fontsize=20")
        Assert.Equal(14.25F, f.Font.Size)
        Assert.Equal("No DVD detected.  Please insert a DVD in the drive", Field(f, "m_szTitle"))
    End Sub

    <Fact>
    Public Sub WithoutZaldeToCfgTheKeyboardKeysServeAndTheFormFillsTheDisplay()
        ' This is the fallback path LoadButtonsAndDimensions tries next to the application
        ' folder's parent.
        Dim szConfig As String = Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(GetType(zaldeTo_DVD.frmMain).Assembly.Location)), "zaldeTo.cfg")
        Assert.Equal(Keys.P, Field(Start(""), "m_iPlayKey"))
        File.Move(szConfig, szConfig & ".away")
        Try
            Dim f As Form = Start("")
            Assert.Equal(New Keys() {Keys.Space, Keys.P, Keys.NumPad5, Keys.J, Keys.H, Keys.K, Keys.L, Keys.Escape}, New Keys() {CType(Field(f, "m_iPlayKey"), Keys), CType(Field(f, "m_iPauseKey"), Keys), CType(Field(f, "m_iStopKey"), Keys), CType(Field(f, "m_iFFWKey"), Keys), CType(Field(f, "m_iREWKey"), Keys), CType(Field(f, "m_iPreviousKey"), Keys), CType(Field(f, "m_iNextKey"), Keys), CType(Field(f, "m_iQuitKey"), Keys)})
            ' With no file, the form takes m_DisplayRectangle, which is the primary screen when no
            ' /desktop switch is given.
            Assert.Equal(Screen.PrimaryScreen.Bounds.Size, f.Size)
        Finally
            ' The file is put back even when an assertion fails, so later tests still get the
            ' configured keys.
            File.Move(szConfig & ".away", szConfig)
        End Try
    End Sub

    <Fact>
    Public Sub TimeAndProgressFollowThePlayerAndStayWithoutADisc()
        Dim f As Form = Start("/drive=DV/")
        ' Chapter 2 starts 10 seconds into the title, and pausing keeps the time there: 10 / 30 ×
        ' 100 = 33.3, which rounds to 33.
        Press(f, Keys.N, Keys.Pause)
        Run(f, "Timer1_Tick", f, EventArgs.Empty)
        Assert.Equal("00:00:10 : (00:00:30)", Field(f, "m_szTime"))
        Assert.Equal(33, Field(f, "m_iPercent"))

        f = Start("")
        ' With no disc, parsing CurrentTime fails inside Timer1_Tick, so the empty time from Load
        ' and a percent of 0 are kept.
        Run(f, "Timer1_Tick", f, EventArgs.Empty)
        Assert.Equal("", Field(f, "m_szTime"))
        Assert.Equal(0, Field(f, "m_iPercent"))
    End Sub

End Class
