' Runs a full-screen DVD player window that drives an MSWebDVD control from configurable keys or a
' Flash toolbar, and draws a title bar and a status panel over the video that slide in and out.
' The Load handler reads command-line switches for screen, toolbar, captions, drive, font size and
' fade delay, and then LoadButtonsAndDimensions takes key bindings and window geometry from an XML
' config file or falls back to built-in defaults. Key presses and toolbar commands both go to the
' same playback helpers, which set the status text and call ShowTitleAndTime. Timer1 refreshes the
' elapsed time and progress percentage, TimerFade starts the hide slide, and Timer2 animates the
' panels. m_bBarHidden sets Timer2's direction, and m_bHiding swallows the mouse move caused by
' Timer2's cursor jump.
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Text

Partial Public Class frmMain

    Private Declare Function SystemParametersInfo Lib "user32" Alias "SystemParametersInfoA" (ByVal uAction As Integer, ByVal uParam As Integer, ByVal lpvParam As Integer, ByVal fuWinIni As Integer) As Integer
    ''' <summary>
    ''' ANSI entry point: the volume label comes back in the first StringBuilder, whose capacity
    ''' must match the size argument passed with it.
    ''' </summary>
    Private Declare Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As StringBuilder, ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As Integer, ByRef lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer As StringBuilder, ByVal nFileSystemNameSize As Integer) As Integer
    Private Declare Auto Function PlaySound Lib "winmm.dll" (ByVal lpszSoundName As String, ByVal hModule As Int32, ByVal dwFlags As Int32) As Int32

    ''' <summary>
    ''' SND_FILENAME makes PlaySound treat its first argument as a path to a .wav file rather than
    ''' as a system sound alias.
    ''' </summary>
    Private Const SND_FILENAME As Integer = &H20000
    Private Const SND_ASYNC As Integer = &H1

    ' DVD Keycodes
    Private m_iPlayKey As Keys
    Private m_iPauseKey As Keys
    Private m_iStopKey As Keys
    Private m_iFFWKey As Keys
    Private m_iREWKey As Keys
    Private m_iPreviousKey As Keys
    Private m_iNextKey As Keys
    Private m_iQuitKey As Keys
    Private m_iUpKey As Keys
    Private m_iDownKey As Keys
    Private m_iLeftKey As Keys
    Private m_iRightKey As Keys
    Private m_iEnterKey As Keys

    ''' <summary>
    ''' Volume label of the disc, used as the prefix of every title string; an empty value makes
    ''' PlayDVD re-read it.
    ''' </summary>
    Private m_szDriveLabel As String
    Private m_szTitle As String
    Private m_szTime As String
    Private m_Popup As MenuForm = New MenuForm
    Private m_szStatusString As String
    ''' <summary>
    ''' Direction flag for Timer2 rather than a plain visibility state: True while the panels are
    ''' sliding into view, and False while they slide out until Timer2 sets it True again at the end
    ''' of the slide.
    ''' </summary>
    Private m_bBarHidden As Boolean
    ''' <summary>
    ''' Set once the panels are fully hidden, so that the next MouseMove (raised by moving the
    ''' cursor to the bottom row) clears it instead of showing the bars again.
    ''' </summary>
    Private m_bHiding As Boolean
    Private m_bShowToolbar As Boolean
    ''' <summary>
    ''' Elapsed share of the current title, 0 to 100, computed by Timer1 and used by
    ''' pnlTitleBar_Paint as the width of the progress fill.
    ''' </summary>
    Private m_iPercent As Int32

    ''' <summary>
    ''' Bounds of the chosen monitor, used as the full-screen size and as the reference for the
    ''' cursor's bottom row.
    ''' </summary>
    Private m_DisplayRectangle As Rectangle
    Private m_szApplicationRootPath As String
    Private m_szClickSound As String
    Private m_szEnterSound As String

    ''' <summary>
    ''' Current trick-play rate, shared by FastForward and Rewind and reset to 1 by PlayDVD and by
    ''' resuming from pause.
    ''' </summary>
    Private m_dPlaySpeed As Double

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Entry point: runs the message loop on a new main form until Application.Exit is called from
    ''' MenuDVD or the form closes.
    ''' </summary>
    Shared Sub Main()
        Application.Run(New frmMain)
    End Sub

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim bVideo As Boolean
        Try
            Dim szCommand As String
            szCommand = Command()

            Dim iScreenNumber As Integer

            Try
                If InStr(LCase(szCommand), "/desktop=") > 0 Then
                    ' InStr is 1-based and Substring is 0-based, so InStr + 8 is the index just
                    ' past the 9-character "/desktop=". For example, with "/desktop=2" at the
                    ' start, InStr gives 1 and Substring(9, 1) gives "2". Only one digit is read,
                    ' so screens 1 to 9 can be chosen.
                    iScreenNumber = CType(szCommand.Substring(InStr(LCase(szCommand), "/desktop=") + 8, 1), Integer)

                    ' Screen numbers are 1-based. A value of 0 gives index -1, which throws and
                    ' lands in the Catch below, so the primary screen is used.
                    If iScreenNumber <= Screen.AllScreens.Length Then
                        m_DisplayRectangle = New Rectangle(Screen.AllScreens(iScreenNumber - 1).Bounds.Left, Screen.AllScreens(iScreenNumber - 1).Bounds.Top, Screen.AllScreens(iScreenNumber - 1).Bounds.Width, Screen.AllScreens(iScreenNumber - 1).Bounds.Height)
                    Else
                        m_DisplayRectangle = New Rectangle(Screen.PrimaryScreen.Bounds.Left, Screen.PrimaryScreen.Bounds.Top, Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height)
                    End If
                Else
                    m_DisplayRectangle = New Rectangle(Screen.PrimaryScreen.Bounds.Left, Screen.PrimaryScreen.Bounds.Top, Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height)
                End If

                Me.Width = m_DisplayRectangle.Width
                Me.Height = m_DisplayRectangle.Height
                Me.Top = m_DisplayRectangle.Top
                Me.Left = m_DisplayRectangle.Left
            Catch ex As Exception
                ' Any parse or index failure in the screen switch falls back to the primary
                ' screen, so the form always gets a size and position.
                m_DisplayRectangle = New Rectangle(Screen.PrimaryScreen.Bounds.Left, Screen.PrimaryScreen.Bounds.Top, Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height)
                Me.Width = m_DisplayRectangle.Width
                Me.Height = m_DisplayRectangle.Height
                Me.Top = m_DisplayRectangle.Top
                Me.Left = m_DisplayRectangle.Left
            End Try

            Try
                If InStr(LCase(szCommand), "/toolbar") > 0 Then
                    m_bShowToolbar = True
                Else
                    m_bShowToolbar = False
                End If

                If m_bShowToolbar Then
                    Try
                        ' The toolbar movie must be next to the executable; if it cannot be
                        ' loaded, the toolbar is hidden rather than failing the whole load.
                        Me.DVDButtons.Movie = System.IO.Directory.GetParent(System.Reflection.Assembly.GetExecutingAssembly.Location).FullName + "\DVDButtons.swf"
                        DVDButtons.Height = 44
                        ' Puts the toolbar just above the bottom, reserving the title bar's
                        ' height; Timer2 later moves it in steps of 6 pixels together with the
                        ' panels.
                        DVDButtons.Top = Me.Height - DVDButtons.Height - Me.pnlTitleBar.Height
                        DVDButtons.Width = 344
                        DVDButtons.Left = (Me.Width / 2) - (DVDButtons.Width / 2)
                        DVDButtons.ScaleMode = 2
                        DVDButtons.Play()
                    Catch ex As Exception
                        DVDButtons.Hide()
                    End Try
                Else
                    DVDButtons.Hide()
                End If

                If InStr(LCase(szCommand), "/cc") > 0 Then
                    DVDPlayer.CCActive = True
                Else
                    DVDPlayer.CCActive = False
                End If

                If InStr(LCase(szCommand), "/drive=") > 0 Then
                    Dim szDrive As String
                    ' "/drive=" is 7 characters, so InStr + 6 is the first character after it, and
                    ' three characters are taken. For example, "/drive=d:\" gives "D:\video_ts"
                    ' after UCase.
                    szDrive = szCommand.Substring(InStr(LCase(szCommand), "/drive=") + 6, 3)
                    DVDPlayer.DVDDirectory = UCase(szDrive) & "video_ts"
                End If

                If InStr(LCase(szCommand), "/fontsize=") > 0 Then
                    ' Reads exactly two digits after "/fontsize=", so "/fontsize=24" gives 24
                    ' points; a single digit followed by another character fails and is reported
                    ' through the Catch below.
                    Me.Font = New Font("Arial Black", CType(szCommand.Substring(InStr(LCase(szCommand), "/fontsize=") + 9, 2), Double), FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
                End If

                If InStr(LCase(szCommand), "/delay=") > 0 Then
                    ' Two digits of seconds after "/delay=", converted to milliseconds:
                    ' "/delay=05" gives an interval of 5000.
                    Me.TimerFade.Interval = CType(szCommand.Substring(InStr(LCase(szCommand), "/delay=") + 6, 2), Integer) * 1000
                End If
            Catch ex As Exception
                m_szTitle = "Error: " & Err.Description
                bVideo = False
                ShowTitleAndTime()
            End Try

            Try
                ' If no "/drive=" switch was given, DVDDirectory holds whatever the control
                ' reports on its own; an empty value is treated as no disc.
                If Not DVDPlayer.DVDDirectory = "" Then
                    DVDPlayer.Play()
                    m_szStatusString = "Play"
                    bVideo = True
                Else
                    m_szStatusString = "No DVD"
                    m_szTitle = "No DVD detected.  Please insert a DVD in the drive"
                    bVideo = False
                End If
            Catch ex As Exception
                bVideo = False
                m_szStatusString = "No DVD"
                m_szTitle = "No DVD detected.  Please insert a DVD in the drive"
                Try
                    ' Play is still attempted, and its errors are ignored, so the control can
                    ' start if a disc turns up despite the earlier failure.
                    DVDPlayer.Play()
                Catch
                End Try
            End Try

            ' The popup is 200 pixels wide, which MenuDVD relies on when it centres the menu by
            ' subtracting 100.
            m_Popup.NumItemsShown = 4
            m_Popup.ItemHeight = 25
            m_Popup.Width = 200
            m_dPlaySpeed = 1.0#
            m_szTime = ""
            ' The player starts disabled and is enabled again by the first qualifying mouse move
            ' in frmMain_MouseMove.
            DVDPlayer.Enabled = False

            ' Must run before the key codes are copied to m_Popup below; otherwise the popup would
            ' receive unset keys.
            LoadButtonsAndDimensions()
            DVDPlayer.EnableResetOnStop = False
            m_bBarHidden = False

            Timer1.Enabled = True
            TimerFade.Enabled = True

            m_Popup.m_iDownKey = m_iDownKey
            m_Popup.m_iEnterKey = m_iEnterKey
            m_Popup.m_iUpKey = m_iUpKey

            If bVideo = True Then
                ' Only the first three characters ("D:\") are passed, because GetVolumeInformation
                ' expects a root path.
                m_szDriveLabel = GetDriveName(DVDPlayer.DVDDirectory.Substring(0, 3))
            End If

            m_szClickSound = m_szApplicationRootPath & "\beep.wav"
            m_szEnterSound = m_szApplicationRootPath & "\click.wav"

            ShowTitleAndTime()
        Catch ex As Exception
            ' Missing config nodes or other load failures end up here and are shown as an "Error:"
            ' title instead of stopping the form.
            m_szTitle = "Error: " & Err.Description
            bVideo = False
            ShowTitleAndTime()
        End Try

    End Sub

    Private Sub frmMain_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Try
            ' If several actions are bound to the same key, only the first matching Case runs, in
            ' the order listed here.
            Select Case e.KeyCode
                Case m_iLeftKey
                    DVDPlayer.SelectLeftButton()
                    ' SND_ASYNC plays the sound without blocking key handling.
                    PlaySound(m_szClickSound, 0, SND_ASYNC Or SND_FILENAME)
                Case m_iRightKey
                    DVDPlayer.SelectRightButton()
                    PlaySound(m_szClickSound, 0, SND_ASYNC Or SND_FILENAME)
                Case m_iUpKey
                    DVDPlayer.SelectUpperButton()
                    PlaySound(m_szClickSound, 0, SND_ASYNC Or SND_FILENAME)
                Case m_iDownKey
                    DVDPlayer.SelectLowerButton()
                    PlaySound(m_szClickSound, 0, SND_ASYNC Or SND_FILENAME)
                Case m_iEnterKey
                    DVDPlayer.ActivateButton()
                    PlaySound(m_szEnterSound, 0, SND_ASYNC Or SND_FILENAME)
                Case m_iPlayKey
                    PlayDVD()
                Case m_iPauseKey
                    [Pause]()
                Case m_iStopKey
                    StopPlay()
                Case m_iFFWKey
                    FastForward()
                Case m_iREWKey
                    Rewind()
                Case m_iPreviousKey
                    PreviousChapter()
                Case m_iNextKey
                    NextChapter()
                Case m_iQuitKey
                    MenuDVD()
            End Select
        Catch ex As Exception
            Debug.WriteLine(Err.Description & Err.Source)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the slide-in only when the status panel is above the top edge (hidden), marks the
    ''' slide direction for Timer2, enables the fade timer so that hiding follows later, and
    ''' repaints both panels.
    ''' </summary>
    Private Sub ShowTitleAndTime()
        If Me.pnlStatus.Top < 0 Then
            Me.Timer2.Enabled = True
            m_bBarHidden = True
        End If

        TimerFade.Enabled = True
        Me.pnlTitleBar.Invalidate()
        Me.pnlStatus.Invalidate()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Try
            Dim iCurrentSeconds As Int32
            Dim iTotalSeconds As Int32

            ' Expects "HH:MM:SS" at the start of the control's time strings. For example,
            ' "00:30:00" gives 1800 seconds.
            iCurrentSeconds = CType(DVDPlayer.CurrentTime.Substring(0, 2), Int32) * 3600 + CType(DVDPlayer.CurrentTime.Substring(3, 2), Int32) * 60 + CType(DVDPlayer.CurrentTime.Substring(6, 2), Int32)
            iTotalSeconds = CType(DVDPlayer.TotalTitleTime.Substring(0, 2), Int32) * 3600 + CType(DVDPlayer.TotalTitleTime.Substring(3, 2), Int32) * 60 + CType(DVDPlayer.TotalTitleTime.Substring(6, 2), Int32)
            If iTotalSeconds = 0 Then
                m_iPercent = 0
            Else
                ' With 1800 of 5400 seconds played, 1800 / 5400 * 100 = 33.3, which converts to
                ' 33. A zero total is kept out of the division and gives 0.
                m_iPercent = CType(iCurrentSeconds / iTotalSeconds * 100, Int32)
            End If


            ' Produces text such as "00:30:00 : (01:30:00)", drawn right-aligned in the title bar.
            m_szTime = DVDPlayer.CurrentTime.Substring(0, 8) & " : (" & DVDPlayer.TotalTitleTime.Substring(0, 8) & ")"

            ' Repaints are skipped while the bars are off screen, so the new time only shows after
            ' the next slide-in.
            If m_bBarHidden = False Then
                Me.pnlTitleBar.Invalidate()
            End If
            If m_bBarHidden = False Then
                Me.pnlStatus.Invalidate()
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fires once per reveal: it stops itself and starts Timer2 in the hiding direction.
    ''' </summary>
    Private Sub TimerFade_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerFade.Tick
        Try
            TimerFade.Enabled = False
            m_bBarHidden = False
            Me.Timer2.Enabled = True
        Catch ex As Exception
        End Try
    End Sub


    Private Sub DVDPlayer_PlayTitleEvent(ByVal sender As Object, ByVal e As AxMSWEBDVDLib._IMSWebDVD_PlayTitleEvent) Handles DVDPlayer.PlayTitleEvent
        Const bOn As Boolean = True

        Try
            ' Only enabled title events update the title; the new text is drawn on the next
            ' repaint.
            If e.bEnabled = bOn Then
                m_szTitle = m_szDriveLabel
            End If
        Catch
        End Try
    End Sub

    Private Sub DVDPlayer_PlayChapterInTitleEvent(ByVal sender As Object, ByVal e As AxMSWEBDVDLib._IMSWebDVD_PlayChapterInTitleEvent) Handles DVDPlayer.PlayChapterInTitleEvent
        Const bOn As Boolean = True

        Try
            ' Unlike the other chapter events, this one also sets the status to "Play" and brings
            ' the bars into view.
            If e.bEnabled = bOn Then
                m_szTitle = m_szDriveLabel & " - Chapter " & DVDPlayer.CurrentChapter
                m_szStatusString = "Play"
                ShowTitleAndTime()
            End If
        Catch
        End Try
    End Sub

    Private Sub DVDPlayer_PlayChapterEvent(ByVal sender As Object, ByVal e As AxMSWEBDVDLib._IMSWebDVD_PlayChapterEvent) Handles DVDPlayer.PlayChapterEvent
        Const bOn As Boolean = True
        Try
            If e.bEnabled = bOn Then
                m_szTitle = m_szDriveLabel & " - Chapter " & DVDPlayer.CurrentChapter
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns the volume label of a root path such as "D:\". The API's return value is not
    ''' checked, so on failure the buffer stays empty and an empty label is returned.
    ''' </summary>
    Private Function GetDriveName(ByVal szDrive As String) As String
        Dim sbVolumeName As New StringBuilder("", 255)
        Dim sbFileSystemName As New StringBuilder("", 255)
        Dim retVal As Long
        Dim lngSerNum As Long
        Dim lngDummy As Long
        retVal = GetVolumeInformation(szDrive, sbVolumeName, 255, lngSerNum, lngDummy, lngDummy, sbFileSystemName, 255)
        GetDriveName = sbVolumeName.ToString
    End Function

    Private Sub DVDPlayer_PlayNextChapterEvent(ByVal sender As Object, ByVal e As AxMSWEBDVDLib._IMSWebDVD_PlayNextChapterEvent) Handles DVDPlayer.PlayNextChapterEvent
        Const bOn As Boolean = True

        Try
            If e.bEnabled = bOn Then
                m_szTitle = m_szDriveLabel & " - Chapter " & DVDPlayer.CurrentChapter
            End If
        Catch
        End Try
    End Sub

    Private Sub DVDPlayer_PlayPrevChapterEvent(ByVal sender As Object, ByVal e As AxMSWEBDVDLib._IMSWebDVD_PlayPrevChapterEvent) Handles DVDPlayer.PlayPrevChapterEvent
        Const bOn As Boolean = True

        Try
            If e.bEnabled = bOn Then
                m_szTitle = m_szDriveLabel & " - Chapter " & DVDPlayer.CurrentChapter
            End If
        Catch
        End Try
    End Sub

    Private Sub LoadButtonsAndDimensions()
        Dim doc As New Xml.XmlDocument
        ' With no resolver, the XML loader does not fetch external resources such as DTDs
        ' referenced by the file.
        doc.XmlResolver = Nothing
        Dim iHeight As Integer
        Dim iWidth As Integer
        m_szApplicationRootPath = System.IO.Directory.GetParent(System.Reflection.Assembly.GetExecutingAssembly.Location).FullName
        ' The fixed install path is tried first; if it is missing, the parent folder of the
        ' executable's folder is used.
        Dim szConfigFile As String = "C:\Program Files\zaldeTo\zaldeTo.cfg"

        If Not System.IO.File.Exists(szConfigFile) Then
            szConfigFile = System.IO.Directory.GetParent(m_szApplicationRootPath).FullName & "\zaldeTo.cfg"
        End If

        If System.IO.File.Exists(szConfigFile) Then
            doc.Load(szConfigFile)

            ' A document with no nodes leaves every key at Keys.None and keeps the size set in the
            ' Load handler. Any missing node or attribute below throws out of this method.
            If doc.ChildNodes.Count > 0 Then
                ' Each Key attribute holds the integer value of a Keys member for the remote
                ' button named by its Code attribute.
                m_iPreviousKey = CType(doc.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='PREVIOUS']").Attributes("Key").Value, Integer)
                m_iFFWKey = CType(doc.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='FFWD']").Attributes("Key").Value, Integer)
                m_iNextKey = CType(doc.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='NEXT']").Attributes("Key").Value, Integer)
                m_iPauseKey = CType(doc.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='PAUSE']").Attributes("Key").Value, Integer)
                m_iPlayKey = CType(doc.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='PLAY']").Attributes("Key").Value, Integer)
                m_iQuitKey = CType(doc.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='BACK']").Attributes("Key").Value, Integer)
                m_iREWKey = CType(doc.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='REW']").Attributes("Key").Value, Integer)
                m_iStopKey = CType(doc.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='STOP']").Attributes("Key").Value, Integer)

                m_iDownKey = CType(doc.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='DOWN']").Attributes("Key").Value, Integer)
                m_iEnterKey = CType(doc.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='ENTER']").Attributes("Key").Value, Integer)
                m_iUpKey = CType(doc.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='UP']").Attributes("Key").Value, Integer)
                m_iLeftKey = CType(doc.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='LEFT']").Attributes("Key").Value, Integer)
                m_iRightKey = CType(doc.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='RIGHT']").Attributes("Key").Value, Integer)

                Me.Left = CType(doc.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("Display").Attributes("X").Value, Integer)
                Me.Top = CType(doc.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("Display").Attributes("Y").Value, Integer)
                iHeight = CType(doc.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("Display").Attributes("Height").Value, Integer)
                iWidth = CType(doc.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("Display").Attributes("Width").Value, Integer)

                ' A Height or Width of 0 in the config means use the full size of the chosen
                ' display.
                If iHeight = 0 Then
                    Me.Height = m_DisplayRectangle.Height
                Else
                    Me.Height = iHeight
                End If
                If iWidth = 0 Then
                    Me.Width = m_DisplayRectangle.Width
                Else
                    Me.Width = iWidth
                End If
            End If
        Else ' default buttons
            ' Default keys used when no config file is found anywhere: letters for chapter and
            ' seek, Space to play, the arrows and Enter for DVD menus, and Escape for the quit
            ' menu.
            m_iPreviousKey = Keys.K
            m_iQuitKey = Keys.Escape
            m_iFFWKey = Keys.J
            m_iNextKey = Keys.L
            m_iPauseKey = Keys.P
            m_iPlayKey = Keys.Space
            m_iREWKey = Keys.H
            m_iStopKey = Keys.NumPad5

            m_iDownKey = Keys.Down
            m_iEnterKey = Keys.Enter
            m_iUpKey = Keys.Up
            m_iLeftKey = Keys.Left
            m_iRightKey = Keys.Right

            Me.Height = m_DisplayRectangle.Height
            Me.Width = m_DisplayRectangle.Width
            Me.Left = m_DisplayRectangle.Left
            Me.Top = m_DisplayRectangle.Top
        End If
    End Sub

    Private Sub DVDButtons_FSCommand(ByVal sender As Object, ByVal e As AxShockwaveFlashObjects._IShockwaveFlashEvents_FSCommandEvent) Handles DVDButtons.FSCommand

        ' Command strings come from the Flash movie. Unmatched strings are ignored, and errors
        ' raised here are not caught, unlike in the key handler.
        Select Case e.command
            Case "Play"
                PlayDVD()
            Case "Pause"
                [Pause]()
            Case "Stop"
                StopPlay()
            Case "FastForward"
                FastForward()
            Case "Rewind"
                Rewind()
            Case "PreviousChapter"
                PreviousChapter()
            Case "NextChapter"
                NextChapter()
            Case "Menu"
                MenuDVD()
        End Select

    End Sub

    Private Sub pnlStatus_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlStatus.Paint
        Dim strFormat As New StringFormat()
        Try
            ' Far alignment right-aligns the status text within the panel.
            strFormat.Alignment = StringAlignment.Far
            e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
            e.Graphics.DrawString(m_szStatusString, Me.Font, Brushes.LimeGreen, New RectangleF(0, 0, pnlStatus.ClientRectangle.Width, pnlStatus.ClientRectangle.Height), strFormat)
        Catch
        Finally
            strFormat.Dispose()
        End Try

    End Sub

    Private Sub Timer2_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        ' Reveal direction: moves the status panel down and the title bar up by 2 pixels per tick
        ' until the status panel's Top reaches 0.
        If m_bBarHidden Then
            If Me.pnlStatus.Top < 0 Then
                Me.pnlStatus.Top = Me.pnlStatus.Top + 2
                Me.pnlTitleBar.Top = Me.pnlTitleBar.Top - 2
                Me.pnlStatus.Invalidate()
                Me.pnlTitleBar.Invalidate()
                If m_bShowToolbar Then
                    ' The toolbar moves 6 pixels per tick, three times the panel step.
                    DVDButtons.Top = DVDButtons.Top - 6
                End If
            Else
                Me.Timer2.Enabled = False
                m_bBarHidden = False
            End If
        Else
            ' Hide direction: slides the panels in reverse until the status panel is entirely
            ' above the top edge, that is, until Top + Height is 0 or less.
            If Me.pnlStatus.Top + Me.pnlStatus.Height > 0 Then
                Me.pnlStatus.Top = Me.pnlStatus.Top - 2
                Me.pnlTitleBar.Top = Me.pnlTitleBar.Top + 2
                If m_bShowToolbar Then
                    DVDButtons.Top = DVDButtons.Top + 6
                End If
            Else
                Me.Timer2.Enabled = False
                m_bBarHidden = True
                ' Once the panels are hidden, the player is disabled, and the cursor is moved to
                ' the last pixel row and flagged so that the resulting MouseMove does not reveal
                ' the bars again straight away.
                DVDPlayer.Enabled = False
                m_bHiding = True
                Cursor.Position = New Point(MousePosition.X, m_DisplayRectangle.Height - 1)
                Debug.WriteLine("Setting cursor position: " & m_bHiding)
            End If
        End If
    End Sub

    Private Sub pnlTitleBar_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlTitleBar.Paint
        Dim strFormat As New StringFormat()
        Dim rcBar As Rectangle = pnlTitleBar.ClientRectangle
        Try
            e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
            ' The fill width is the elapsed share of the bar plus 1 pixel. At 33% of 600 pixels
            ' this is 199, and at 0% it is 1, so the gradient rectangle is never zero-width.
            Using brFill As New LinearGradientBrush(New Rectangle(rcBar.X, rcBar.Y, CType((rcBar.Width * (m_iPercent / 100)) + 1, Int32), rcBar.Height), Color.Black, Color.DarkBlue, LinearGradientMode.Horizontal)
                e.Graphics.FillRectangle(brFill, New Rectangle(rcBar.X, rcBar.Y, CType((rcBar.Width * (m_iPercent / 100)) + 1, Int32), rcBar.Height))
            End Using
            strFormat.Alignment = StringAlignment.Near
            e.Graphics.DrawString(m_szTitle, Me.Font, Brushes.LimeGreen, New RectangleF(0, 0, rcBar.Width, rcBar.Height), strFormat)
            strFormat.Alignment = StringAlignment.Far
            e.Graphics.DrawString(m_szTime, Me.Font, Brushes.LimeGreen, New RectangleF(0, 0, rcBar.Width, rcBar.Height), strFormat)
        Catch
        Finally
            strFormat.Dispose()
        End Try
    End Sub

    Private Sub frmMain_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        ' Moves within two pixels of the bottom edge are ignored, so the cursor parked there on
        ' hiding does not count. The first move after hiding only clears m_bHiding.
        If Not m_bHiding And MousePosition.Y < m_DisplayRectangle.Height - 2 Then
            Debug.WriteLine("Showing cursor: " & MousePosition.Y)
            If Not DVDPlayer.Enabled Then
                DVDPlayer.Enabled = True
                ' The first move after hiding re-enables the player and starts the slide-in; later
                ' moves only start the fade timer.
                ShowTitleAndTime()
            Else
                TimerFade.Start()
            End If
        Else
            m_bHiding = False
        End If
    End Sub

    Private Sub PlayDVD()
        m_dPlaySpeed = 1.0#
        m_szStatusString = "Play"
        ' An empty label means no disc was found at load or the label could not be read, so the
        ' player is resized to the display and the label is read again.
        If m_szDriveLabel = "" Then
            Me.Width = m_DisplayRectangle.Width
            Me.Height = m_DisplayRectangle.Height
            DVDPlayer.Height = Me.Height
            DVDPlayer.Width = Me.Width
            m_szDriveLabel = GetDriveName(Strings.Left(DVDPlayer.DVDDirectory, 3))
        End If
        DVDPlayer.Play()
        ShowTitleAndTime()
    End Sub

    Private Sub [Pause]()
        ' Pause acts as a toggle: when already paused it resumes at normal speed.
        If DVDPlayer.PlayState = MSWEBDVDLib.DVDFilterState.dvdState_Paused Then
            DVDPlayer.Play()
            m_dPlaySpeed = 1.0#
            m_szStatusString = "Play"
        Else
            DVDPlayer.Pause()
            m_szStatusString = "Pause"
        End If
        ShowTitleAndTime()
    End Sub

    Private Sub FastForward()
        ' The speed doubles on each press, 1, 2, 4, 8, and then wraps back to 1. Because Rewind
        ' shares the same field, switching direction continues the sequence instead of restarting
        ' it.
        If m_dPlaySpeed = 8.0# Then
            m_dPlaySpeed = 1.0#
        Else
            m_dPlaySpeed = m_dPlaySpeed * 2
        End If
        DVDPlayer.PlayForwards(m_dPlaySpeed, True)
        m_szStatusString = "FFW: " & m_dPlaySpeed & "x"
        ShowTitleAndTime()
    End Sub

    Private Sub Rewind()
        If m_dPlaySpeed = 8.0# Then
            m_dPlaySpeed = 1.0#
        Else
            m_dPlaySpeed = m_dPlaySpeed * 2
        End If
        ' The same 1, 2, 4, 8 cycle as FastForward, applied to backward playback.
        DVDPlayer.PlayBackwards(m_dPlaySpeed, True)
        m_szStatusString = "REW: " & m_dPlaySpeed & "x"
        ShowTitleAndTime()
    End Sub

    Private Sub NextChapter()
        DVDPlayer.PlayNextChapter()
        ' Sets the title straight away instead of waiting for the chapter event, though
        ' CurrentChapter may still report the old chapter at this point.
        m_szTitle = m_szDriveLabel & " - Chapter " & DVDPlayer.CurrentChapter
        m_szStatusString = "Next"
        ShowTitleAndTime()
    End Sub

    Private Sub PreviousChapter()
        DVDPlayer.PlayPrevChapter()
        m_szTitle = m_szDriveLabel & " - Chapter " & DVDPlayer.CurrentChapter
        m_szStatusString = "Previous"
        ShowTitleAndTime()
    End Sub

    Private Sub StopPlay()
        DVDPlayer.Stop()
        m_szStatusString = "Stop"
        ShowTitleAndTime()
    End Sub

    Private Sub MenuDVD()
        Dim iReturn As Integer

        ' The menu is centred horizontally using the popup's 200-pixel width and placed 102 pixels
        ' above the bottom of the primary screen; its four items are 25 pixels each.
        iReturn = m_Popup.ShowMenuToUser(New String() {"Resume playing DVD", "Go to Root menu", "Go to Title Menu", "Exit DVD player"}, New Point(CType(Me.Width / 2 - 100, Integer), Screen.PrimaryScreen.Bounds.Height - 102))

        ' Return values match the option array's indexes; any other value, such as from a
        ' dismissed menu, does nothing.
        Select Case iReturn
            Case 0
                DVDPlayer.Resume()
                m_szStatusString = "Play"
            Case 1
                DVDPlayer.ShowMenu(MSWEBDVDLib.DVDMenuIDConstants.dvdMenu_Root)
            Case 2
                DVDPlayer.ShowMenu(MSWEBDVDLib.DVDMenuIDConstants.dvdMenu_Title)
            Case 3
                Try
                    ' Stop errors are ignored so that choosing to exit always closes the
                    ' application.
                    DVDPlayer.Stop()
                Catch
                End Try
                Application.[Exit]()
        End Select
    End Sub

End Class
