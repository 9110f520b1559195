' Hosts a full-screen web browser that is driven by a small set of remote-control or keyboard keys
' and, optionally, by right-button mouse gestures. The form registers itself as an application
' message filter, so PreFilterMessage sees wheel, key and mouse messages first and sends key-downs
' through ProcessCommandKey to HandleKeypress. HandleKeypress scrolls the page, steps the real
' cursor between links, or opens popup menus for favorites, address entry and settings.
' InitializeDisplaySettings reads settings.xml, which supplies the button names;
' InitializeSettings then turns those names into Keys codes through a remote configuration file
' and sizes the form to the chosen screen. Each completed document resets per-page state and
' reapplies zoom and font size, and changing settings writes them back and repeats that same
' start-up sequence.
Option Explicit On

Imports System.IO
Imports System.Xml
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports syreDor.Org.Mentalis.Files

Public Class frmMain
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

#Region "Windows API"
    Declare Function GetForegroundWindow Lib "user32" Alias "GetForegroundWindow" () As Integer
    ''' <summary>
    ''' Gives the handle of the window that has keyboard focus; the click handler passes it to the
    ''' on-screen keyboard when a page text field is clicked.
    ''' </summary>
    Declare Function GetFocus Lib "user32" Alias "GetFocus" () As IntPtr
    ''' <summary>
    ''' Queues a message without waiting for it to be processed; PreFilterMessage uses it to send a
    ''' fresh right-button release after a recognized gesture.
    ''' </summary>
    Private Declare Auto Function PostMessage Lib "user32" Alias "PostMessage" _
           (ByVal hwnd As IntPtr, ByVal wMsg As Integer, _
           ByVal wParam As Integer, ByVal lParam As Integer) As Int32
    ''' <summary>
    ''' Injects button presses. No move flag is ever passed and dx and dy are always 0, so every
    ''' synthesized press lands wherever the cursor already is.
    ''' </summary>
    Private Declare Sub mouse_event Lib "user32" Alias "mouse_event" _
           (ByVal dwFlags As Integer, ByVal dx As Integer, ByVal dy As Integer, _
           ByVal cbuttons As Integer, ByVal dwExtraInfo As IntPtr)

    ''' <summary>
    ''' Button flags for mouse_event. Each press has a matching release, and ButtonClick sends them
    ''' in down-then-up order, so the system never sees a button left held.
    ''' </summary>
    Private Const MOUSEEVENTF_LEFTDOWN As Integer = &H2
    Private Const MOUSEEVENTF_LEFTUP As Integer = &H4
    Private Const MOUSEEVENTF_MIDDLEDOWN As Integer = &H20
    Private Const MOUSEEVENTF_MIDDLEUP As Integer = &H40
    Private Const MOUSEEVENTF_RIGHTDOWN As Integer = &H8
    Private Const MOUSEEVENTF_RIGHTUP As Integer = &H10
#End Region

    ''' <summary>
    ''' Only the designer controls are built here; settings, key codes and screen placement wait for
    ''' the Load event.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region "Fields"

    ''' <summary>
    ''' Current page document, replaced on every DocumentComplete. It stays Nothing until the first
    ''' page completes, so scrolling and focusing through it before then throws, which the callers
    ''' mostly wrap in Try blocks.
    ''' </summary>
    Dim m_Doc As mshtml.HTMLDocumentClass
    ''' <summary>
    ''' Popup lists reused on every showing rather than rebuilt; InitializeSettings gives them the
    ''' current navigation keys after each settings load.
    ''' </summary>
    Private m_oFavoriteList As New MenuForm
    Private m_oExitList As New MenuForm
    Private m_oLinkList As New MenuForm

    'Keys
    Private m_iExitKey As Keys
    ''' <summary>
    ''' These Keys values, with m_iExitKey above, are the cases of HandleKeypress's Select Case. If
    ''' two settings map to the same code, only the earlier Case runs, and the exit key is tested
    ''' before all others.
    ''' </summary>
    Private m_iRefreshKey As Keys
    Private m_iScrollUp As Keys
    Private m_iScrollDown As Keys
    Private m_iBackKey As Keys
    Private m_iForwardKey As Keys
    Private m_iUpKey As Keys
    Private m_iDownKey As Keys
    Private m_iLeftKey As Keys
    Private m_iRightKey As Keys
    Private m_iEnterKey As Keys
    Private m_iCloseKey As Keys
    Private m_iToggleNavigationKey As Keys

    ''' <summary>
    ''' Button names read from settings.xml. InitializeSettings looks each one up as a RemoteButton
    ''' Code to get its Keys value, and ChangeSettings finds each one in its button list to
    ''' preselect an option.
    ''' </summary>
    Private m_szForward As String
    Private m_szScrollDown As String
    Private m_szScrollUp As String
    Private m_szRefresh As String
    Private m_szMenu As String
    Private m_szBack As String
    Private m_szDown As String
    Private m_szEnter As String
    Private m_szUp As String
    Private m_szLeft As String
    Private m_szRight As String
    Private m_szClose As String
    Private m_szToggleNavigation As String

    Private m_iTopOffset As Integer
    Private m_iLinkIndex As Integer
    Dim m_oGraphic As Graphics
    Private m_szApplicationRootPath As String
    ''' <summary>
    ''' Set by the click handler when the clicked element or its parent carries an href, and cleared
    ''' for each new page. The new-window handler offers the stored link only when both this flag
    ''' and m_szLinkLocation are set.
    ''' </summary>
    Private m_bLinkClicked As Boolean
    ''' <summary>
    ''' True while the arrow keys move the cursor and highlight instead of scrolling the page. It is
    ''' toggled from the menu or the toggle key and turned off by a click on an element that is not
    ''' a link.
    ''' </summary>
    Private m_bNavigatingLinks As Boolean
    ''' <summary>
    ''' Floating marker that follows the cursor. InitializeLinkNavigator replaces it with a new
    ''' instance, so other code must always reach it through this field rather than keep its own
    ''' reference.
    ''' </summary>
    Private m_oSelectedHighlight As New SelectedLink
    ''' <summary>
    ''' Pixels moved per step in link navigation, pixels per arrow-key scroll, and the page zoom as
    ''' a percentage from 100 to 200 in steps of 10.
    ''' </summary>
    Private m_iMouseMoveAmount As Integer
    Private m_iScrollAmount As Integer
    Private m_iEnlargeFactor As Integer
    ''' <summary>
    ''' Screen number starting at 1. Values from 2 up select Screen.AllScreens(m_iDesktop - 1) when
    ''' that many screens exist; anything else uses the configured or primary display.
    ''' </summary>
    Private m_iDesktop As Integer
    ''' <summary>
    ''' Set to the form height in InitializeSettings, so one page-scroll key moves by one screen.
    ''' </summary>
    Private m_iScrollPageAmount As Integer
    ''' <summary>
    ''' 0 leaves page fonts alone; 1 to 7 is applied to the whole body with the FontSize command
    ''' after each load.
    ''' </summary>
    Private m_iFontSize As Integer

    ''' <summary>
    ''' Built anew for each text entry. PreFilterMessage and ProcessCommandKey check its Visible
    ''' state to decide whether it or this form gets the keys.
    ''' </summary>
    Private m_oOnScreenKeyboard As frmEntry

    'Non-LinkNavigating values
    Private m_oInputElement As mshtml.HTMLInputElementClass
    ''' <summary>
    ''' Page text field or text area last clicked. While either is set, ProcessCommandKey leaves
    ''' keys to the page. Both are cleared on each click and on each new document.
    ''' </summary>
    Private m_oTextArea As mshtml.HTMLTextAreaElementClass

    Private m_szLinkLocation As String
    'Start up values
    Private m_szHomePage As String
    Private m_szCurrentPage As String

    ''' <summary>
    ''' Screen area the form occupies, in screen coordinates. It places the menus, keyboard, dialogs
    ''' and hover text, and sets the browser's height.
    ''' </summary>
    Private m_oRectangle As Rectangle

    'Exit programming
    Private bStop As Boolean

    'Show Splash screen? 
    Private m_bShowSplashScreen As Boolean
    Private m_bShowHoverLink As Boolean
    ''' <summary>
    ''' True when the repeat rate is 0: holding an arrow key keeps the timer ticking and
    ''' acceleration grows per tick until key-up. False means acceleration grows per press and the
    ''' timer ends it after a pause.
    ''' </summary>
    Private m_bRepeatedKeypresses As Boolean
    Private mSplashForm As SplashForm
    Private mAcceleration As Integer = 1
    ''' <summary>
    ''' Count of completed documents. The splash check reads it before it is incremented, so the
    ''' first completion sees 0.
    ''' </summary>
    Private mCount As Integer

    ''' <summary>
    ''' Number of LoadLinks steps per arrow press in link navigation. It is reset to 1 on each page,
    ''' at a screen edge, on key-up in hold mode, and when the timer lapses in per-press mode.
    ''' </summary>
    Private m_iAccelerationMax As Integer
    Private m_oHoverLink As New HoverLink

    ''' <summary>
    ''' Seconds: 0, 0.5, 1, 1.5 or 2 through the settings dialog. When positive, it is multiplied by
    ''' 1000 to give the key timer interval.
    ''' </summary>
    Private m_dRepeatRate As Double

    'Desktop settings
    Private m_bAlwaysOnTop As Boolean
    Private m_bHideTitleBar As Boolean

    Private m_bNavigateWithMouse As Boolean
    ''' <summary>
    ''' Percentage shared between ProgressChange, which sets it below 100, and the panel's Paint
    ''' handler, which draws it.
    ''' </summary>
    Private m_iProgress As Integer

    ''' <summary>
    ''' Set while ChangeSettings runs. While its form is visible, PreFilterMessage lets every
    ''' message pass untouched.
    ''' </summary>
    Private oSettings As SettingsForm.frmSettings

    Private m_bRSSFeed As Boolean

    Private m_bUseOnscreenKeyboard As Boolean

    Private m_bUseMouseGestures As Boolean

    ''' <summary>
    ''' Rows of (name, address) read from RSSFeeds.xml and handed to the favorites menu. It stays
    ''' Nothing until a file with at least one feed has been read.
    ''' </summary>
    Private m_szRSSFeeds(,) As String

    ''' <summary>
    ''' One dialog instance is reused; the new-window handler refreshes its keys and screen area
    ''' before each showing.
    ''' </summary>
    Dim m_oDialogForm As New DialogForm

    Private m_szURLTitleText As String
#End Region

#Region "Form Events and Functions"

    ''' <summary>
    ''' Presses the given button at the cursor's current position. It must be paired with ButtonUp,
    ''' because a press with no release leaves the system treating the button as held.
    ''' </summary>
    Private Sub ButtonDown(Optional ByVal Button As System.Windows.Forms.MouseButtons = System.Windows.Forms.MouseButtons.Left)
        Dim lButtonDown As Long
        If Button = Windows.Forms.MouseButtons.Left Then
            ' Any other button leaves the flags at 0, which requests no button action.
            lButtonDown = MOUSEEVENTF_LEFTDOWN
        ElseIf Button = Windows.Forms.MouseButtons.Middle Then
            lButtonDown = MOUSEEVENTF_MIDDLEDOWN
        ElseIf Button = Windows.Forms.MouseButtons.Right Then
            lButtonDown = MOUSEEVENTF_RIGHTDOWN
        End If
        mouse_event(lButtonDown, 0, 0, 0, 0)
    End Sub

    Private Sub ButtonUp(Optional ByVal Button As System.Windows.Forms.MouseButtons = System.Windows.Forms.MouseButtons.Left)
        Dim lButtonUp As Long
        If Button = Windows.Forms.MouseButtons.Left Then
            lButtonUp = MOUSEEVENTF_LEFTUP
        ElseIf Button = Windows.Forms.MouseButtons.Middle Then
            lButtonUp = MOUSEEVENTF_MIDDLEUP
        ElseIf Button = Windows.Forms.MouseButtons.Right Then
            lButtonUp = MOUSEEVENTF_RIGHTUP
        End If
        mouse_event(lButtonUp, 0, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Enter in link-navigation mode calls this with the default left button, so the page element
    ''' under the moved cursor receives a real click.
    ''' </summary>
    Private Sub ButtonClick(Optional ByVal Button As System.Windows.Forms.MouseButtons = System.Windows.Forms.MouseButtons.Left)
        ButtonDown(Button)
        ButtonUp(Button)
    End Sub

    ''' <summary>
    ''' Two complete clicks sent back to back at the same cursor position.
    ''' </summary>
    Private Sub ButtonDblClick(Optional ByVal Button As System.Windows.Forms.MouseButtons = System.Windows.Forms.MouseButtons.Left)
        ButtonClick(Button)
        ButtonClick(Button)
    End Sub

    'Sub to handle when the browser has a document completely loaded
    Private Sub WebBrowser_DocumentComplete(ByVal sender As Object, ByVal e As System.String) Handles WebBrowser.DocumentComplete
        ' Every completed load resets the per-page state below, so the clicked link, captured text
        ' field and acceleration from the previous page are dropped here.
        System.Diagnostics.Debug.WriteLine("Document complete url: " & e)

        'Action:  show a splash page until the first document is loaded
        If Not IsNothing(mSplashForm) And m_bShowSplashScreen = True And (mCount > 0 Or e <> "about:blank") Then
            If mSplashForm.Visible = True Then
                mSplashForm.Close()
            End If
        End If

        Dim oTextRange As mshtml.IHTMLTxtRange
        Dim oBody As mshtml.HTMLBody

        'Make the checks for a link being clicked
        System.Diagnostics.Debug.WriteLine("Document Complete")
        mCount += 1
        ' The document field is replaced for each page. The document is then scrolled to its top
        ' and focused so that keys reach the new page.
        m_Doc = CType(WebBrowser.document, mshtml.HTMLDocumentClass)
        m_Doc.onclick = WebBrowser

        'Code to ensure that the webpage scrolls to the top of the page
        Try
            m_Doc.body.scrollIntoView()
            m_Doc.focus()
        Catch ex As Exception
            'Do nothing;  error of scrolling saves a faulted page
        End Try

        m_bRSSFeed = False

        'Reset settings for newly-loaded page 
        m_oInputElement = Nothing
        m_oTextArea = Nothing
        m_szCurrentPage = m_Doc.url
        ' Acceleration and link state start over on each page, so a fast cursor run does not carry
        ' into the next document.
        m_iAccelerationMax = 1
        m_iTopOffset = 0
        m_iLinkIndex = 1
        m_bLinkClicked = False
        m_szLinkLocation = ""
        XLabel1.Text = m_Doc.title
        XLabel1.Invalidate()
        Me.Cursor = Cursors.Default
        WebBrowser.Cursor = Cursors.Default

        Try
            ' Zoom is set through late binding on the body style. For example, 130 gives "130%",
            ' and 100 or less writes "normal". A page without a usable body throws here and is
            ' simply left unzoomed.
            If m_iEnlargeFactor > 100 Then
                CObj(m_Doc.body.style).zoom = m_iEnlargeFactor & "%"
            Else
                CObj(m_Doc.body.style).zoom = "normal"
            End If
        Catch
        End Try

        ' Sizes 1 to 7 are applied to a text range spanning the whole body. 0, or any value
        ' outside 1 to 7, leaves the page's own font sizes.
        If m_iFontSize > 0 And m_iFontSize < 8 Then

            'http://support.microsoft.com/kb/309521
            oBody = CType(m_Doc.body, mshtml.HTMLBody)
            oTextRange = oBody.createTextRange()
            oTextRange.execCommand("FontSize", False, m_iFontSize)
        End If
        pnlProgress.Hide() 'init progress bar

        m_Doc.focus()

    End Sub

    ''' <summary>
    ''' Start-up: settings first, then the splash, then the command line, then the first
    ''' navigations. The menus are sized last because they are only shown later from key handling.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Registering as a message filter makes PreFilterMessage see every message on this thread
        ' before it is dispatched, which is how keys are taken away from the browser control.
        Application.AddMessageFilter(Me)

        m_szApplicationRootPath = Directory.GetParent(System.Reflection.Assembly.GetExecutingAssembly.Location).FullName

        ' Settings must load before anything below: the splash flag, the screen rectangle and the
        ' key codes all come from it.
        InitializeSettings()

        If m_bShowSplashScreen Then
            mSplashForm = New SplashForm
            mSplashForm.m_Rectangle = m_oRectangle
            mSplashForm.Show()
            ' Timer1 closes the splash after its interval even if no page has completed by then.
            Timer1.Enabled = True
        End If

        ' An argument containing /url anywhere, in any case, replaces the home page with
        ' everything after its first five characters. For a 12-character argument made of /url,
        ' one separator and a 7-character address, the address is used. A later matching argument
        ' overrides an earlier one.
        If Environment.GetCommandLineArgs.Length > 1 Then
            Dim i As Integer
            For i = 1 To Environment.GetCommandLineArgs.Length - 1
                If LCase((Environment.GetCommandLineArgs(i))).IndexOf("/url") >= 0 Then
                    m_szHomePage = (Environment.GetCommandLineArgs(i)).Substring(5)
                End If
            Next
        End If

        ' A blank page is loaded first so that a document exists; DocumentComplete leaves the
        ' splash up for it.
        WebBrowser.Navigate("about:blank", False)

        ' VB treats an unset string as equal to "", so with no /url argument the browser's own
        ' home page is used.
        If m_szHomePage = "" Then
            WebBrowser.GoHome()
        Else
            WebBrowser.Navigate(m_szHomePage, False)
        End If

        XLabel1.Text = "Initializing..."
        XLabel1.Invalidate()
        Me.Cursor = Cursors.WaitCursor
        WebBrowser.Cursor = Cursors.WaitCursor

        ' Row heights and counts set how tall each popup list is; the exit menu is given seven
        ' rows, matching its seven choices.
        m_oFavoriteList.NumItemsShown = 10
        m_oFavoriteList.ItemHeight = 35
        m_oFavoriteList.ShowListStatus = True
        m_oFavoriteList.ListImagePath = m_szApplicationRootPath & "\directoryicon.png"

        m_oExitList.ItemHeight = 38
        m_oExitList.NumItemsShown = 7
        m_oExitList.Width = 200

        WebBrowser.Enabled = True
    End Sub

    ''' <summary>
    ''' Writes a small HTML page into the application folder whose script downloads the feed
    ''' synchronously with the XMLHTTP object, loads it into an XMLDOM document and writes out its
    ''' transformation by RSS-Stylesheet.xsl. The caller then navigates to that page, and each call
    ''' overwrites the file.
    ''' </summary>
    Private Sub WriteRSSFile(ByVal szFeedAddress As String)
        Dim textwriter As StreamWriter

        textwriter = New StreamWriter(m_szApplicationRootPath & "\rsstrial.htm")

        textwriter.WriteLine("<html>")
        textwriter.WriteLine("<body><script type=""text/javascript"">")
        textwriter.WriteLine("var xmlHTTP = new ActiveXObject(""Microsoft.XMLHTTP"")")
        ' Backslashes are doubled before quotes are escaped, so the added escape characters are
        ' not doubled again. A feed address containing it's becomes it\'s inside the single-quoted
        ' script string.
        textwriter.WriteLine("xmlHTTP.Open('GET', '" & szFeedAddress.Replace("\", "\\").Replace("'", "\'") & "', false)")
        textwriter.WriteLine("xmlHTTP.Send()")
        textwriter.WriteLine("var xml = new ActiveXObject(""Microsoft.XMLDOM"")")
        textwriter.WriteLine("xml.async = false")
        textwriter.WriteLine("xml.loadXML(xmlHTTP.ResponseText)")
        textwriter.WriteLine("var xsl = new ActiveXObject(""Microsoft.XMLDOM"")")
        textwriter.WriteLine("xsl.async = false")
        ' The stylesheet path is relative, so it resolves against the page's own folder, which is
        ' the application root where the page is written.
        textwriter.WriteLine("xsl.load(""RSS-Stylesheet.xsl"")")
        textwriter.WriteLine("document.write(xml.transformNode(xsl))</script>")
        textwriter.WriteLine("</body>")
        textwriter.WriteLine("</html>")

        textwriter.Close()

        textwriter = Nothing

    End Sub

    ''' <summary>
    ''' Only clicks inside a band as tall as the title label at the top of the form toggle the
    ''' toolbar. MousePosition is in screen coordinates, which is why Me.Top is added.
    ''' </summary>
    Private Sub frmMain_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        'Kick the toolbars on and off
        If MousePosition.Y < (Me.Top + XLabel1.Height) Then
            If ToolBar1.Visible Then
                ToolBar1.Hide()
            Else
                ToolBar1.Show()
            End If
        End If

    End Sub

#End Region

    ''' <summary>
    ''' With the bar shown, the browser starts below it and gives up its height. For a 768-pixel
    ''' area and a 30-pixel label, the browser sits at 30 and is 738 tall; with the bar hidden, it
    ''' fills all 768.
    ''' </summary>
    Private Sub HideTheTitlebar(ByVal bHideTitlebar As Boolean)
        If bHideTitlebar Then
            'Position the browser to the top of the form
            XLabel1.Hide()

            'Reposition and resize the webbrowser control to full screen height
            WebBrowser.Top = 0
            WebBrowser.Height = m_oRectangle.Height
        Else
            WebBrowser.Top = XLabel1.Height
            XLabel1.Show()
            'Resize the webbrowser control to take out the height of the titlebar
            WebBrowser.Height = m_oRectangle.Height - XLabel1.Height
        End If
    End Sub

    'Procedure that handles input keys for the entire program
    Private Function HandleKeypress(ByVal iKeyPressed As Integer) As Boolean
        ' Returns True when the key was consumed, so PreFilterMessage keeps it from the browser,
        ' and False to let it through. Any exception is swallowed, TopMost is dropped, and the
        ' result stays False.
        Dim iCount As Integer
        Dim iReturnValue As Integer
        Dim oIniFile As IniReader
        Dim szDialogString As String
        Dim szEntry As String
        Dim oInputs(1) As String
        Try
            ' The cases are runtime key values tested in order. When two settings share a key,
            ' only the first matching branch runs.
            Select Case iKeyPressed
                Case m_iExitKey
                    ' Keys.Back is the exit key assigned by default in InitializeSettings. While
                    ' the address box is open, that key is left for the box instead of opening
                    ' the menu.
                    If m_iExitKey = Keys.Back Then
                        If txtURLEntry.Visible Then
                            Exit Function
                        End If
                    End If

                    Dim oPoint As Point

                    ' The form is made topmost only while a popup is showing and dropped back
                    ' afterwards; every menu, keyboard and dialog below is surrounded the same
                    ' way.
                    TopMost = m_bAlwaysOnTop

                    If m_bNavigatingLinks Then
                        szDialogString = "Turn OFF link navigation"
                    Else
                        szDialogString = "Navigate links on page"
                    End If

                    'Changing the popup menu depending on whether or not the titlebar is hidden
                    If m_bHideTitleBar Then
                        oPoint = New Point(m_oRectangle.Left, m_oRectangle.Top)
                        iReturnValue = m_oExitList.ShowMenuToUser(New String() {szDialogString, "Browse Favorites", "Enter a URL: ", "Add current page to Internet Favorites", "Change settings", "Exit simpleBrowser", "Cancel"}, oPoint, False, m_iDesktop, Nothing)
                    Else
                        oPoint = New Point(m_oRectangle.Left, m_oRectangle.Top + XLabel1.Height)
                        iReturnValue = m_oExitList.ShowMenuToUser(New String() {szDialogString, "Browse Favorites", "Enter a URL: ", "Add current page to Internet Favorites", "Change settings", "Exit simpleBrowser", "Cancel"}, oPoint, False, m_iDesktop, Nothing)
                    End If

                    TopMost = False
                    ' Menu positions: 0 toggles link navigation, 1 browses favorites, 2 enters an
                    ' address, 3 adds a favorite, 4 changes settings and 5 exits. Cancel at 6, or
                    ' any other value, only refocuses the page.
                    If iReturnValue = 5 Then
                        Application.Exit()
                        Me.Close()
                    ElseIf iReturnValue = 1 Then

                        'Show Favorites
                        oInputs(0) = Environment.GetFolderPath(Environment.SpecialFolder.Favorites)
                        oInputs(1) = ".url"

                        TopMost = m_bAlwaysOnTop
                        ' The favorites list browses the Favorites folder for .url files and also
                        ' lists the feed rows. The chosen row is read at iReturnValue + 1, and its
                        ' second column holds Cancel, a {RSSFeed}-prefixed address or a shortcut
                        ' file path.
                        iReturnValue = m_oFavoriteList.ShowMenuToUser(oInputs, New Point(m_oRectangle.Left, m_oRectangle.Top + XLabel1.Height), True, m_iDesktop, m_szRSSFeeds)
                        TopMost = False
                        If m_oFavoriteList.lstList.Items(iReturnValue + 1)(1) = "Cancel" Then
                            Exit Select
                        ElseIf CType(m_oFavoriteList.lstList.Items(iReturnValue + 1)(1), String).StartsWith("{RSSFeed}") Then
                            WriteRSSFile(CType(m_oFavoriteList.lstList.Items(iReturnValue + 1)(1), String).Substring(9))
                            WebBrowser.Navigate(m_szApplicationRootPath & "\rsstrial.htm", False)
                        Else
                            ' .url shortcut files are INI files, and the address they hold is the
                            ' URL key of their InternetShortcut section.
                            oIniFile = New IniReader(CType(m_oFavoriteList.lstList.Items(iReturnValue + 1)(1), String))
                            WebBrowser.Navigate(oIniFile.ReadString("InternetShortcut", "URL"), False)
                        End If
                        XLabel1.Text = "Loading - (" & m_oFavoriteList.lstList.Items(iReturnValue + 1)(0) & ") ..."
                        XLabel1.Invalidate()
                        Me.Cursor = Cursors.WaitCursor
                        WebBrowser.Cursor = Cursors.WaitCursor

                        ' Each navigation rebuilds the highlight with the current keys. When link
                        ' navigation is on, the fresh highlight is shown again.
                        InitializeLinkNavigator()
                        If m_bNavigatingLinks Then
                            m_oSelectedHighlight.Show()
                            m_Doc.focus()
                        End If
                    ElseIf iReturnValue = 0 Then
                        'Start navigating links
                        If m_bNavigatingLinks Then
                            m_bNavigatingLinks = False
                            InitializeLinkNavigator()
                        Else
                            m_bNavigatingLinks = True
                            ' Turning navigation on calls LoadLinks at the current cursor
                            ' position, which shows the highlight there without moving the cursor.
                            LoadLinks(New Point(MousePosition.X, MousePosition.Y))
                        End If
                        m_Doc.focus()
                    ElseIf iReturnValue = 2 Then
                        ' A new keyboard is built each time and placed across the bottom 272
                        ' pixels of the screen area. On a 1080-pixel-high area starting at 0, its
                        ' top is at 808.
                        m_oOnScreenKeyboard = New frmEntry
                        m_oOnScreenKeyboard.Left = m_oRectangle.Left
                        m_oOnScreenKeyboard.Width = m_oRectangle.Width
                        m_oOnScreenKeyboard.Height = 272

                        m_oOnScreenKeyboard.TopMost = m_bAlwaysOnTop

                        m_oOnScreenKeyboard.m_iDownKey = m_iDownKey
                        m_oOnScreenKeyboard.m_iEnterKey = m_iEnterKey
                        m_oOnScreenKeyboard.m_iLeftKey = m_iLeftKey
                        m_oOnScreenKeyboard.m_iRightKey = m_iRightKey
                        m_oOnScreenKeyboard.m_iUpKey = m_iUpKey
                        szEntry = ""
                        TopMost = m_bAlwaysOnTop
                        Try
                            If txtURLEntry.Items.Count = 0 And txtURLEntry.Visible = False Then
                                txtURLEntry.Show()
                                txtURLEntry.Hide()
                            End If
                        Catch ex As Exception

                        End Try
                        ' GetTextFromUser fills szEntry; an empty result loads nothing. The box's
                        ' address list is handed over too, and each new address is added to it
                        ' once.
                        m_oOnScreenKeyboard.GetTextFromUser(szEntry, "Enter in the internet address you would like:", New Point(m_oRectangle.Left, m_oRectangle.Top + m_oRectangle.Height - 272), m_oRectangle.Width, txtURLEntry.Items, IntPtr.Zero, False)
                        TopMost = False
                        If szEntry <> "" Then
                            WebBrowser.Navigate(szEntry, False)
                            XLabel1.Text = "Loading - (" & szEntry & ") ..."
                            XLabel1.Invalidate()
                            Me.Cursor = Cursors.WaitCursor
                            WebBrowser.Cursor = Cursors.WaitCursor

                            InitializeLinkNavigator()
                            If m_bNavigatingLinks Then
                                m_oSelectedHighlight.Show()
                                m_Doc.focus()
                            End If

                            ' Contains keeps duplicate addresses out of the list.
                            If Not txtURLEntry.Items.Contains(szEntry) Then
                                txtURLEntry.Items.Add(szEntry)
                            End If
                        End If
                    ElseIf iReturnValue = 3 Then
                        ' Pages the browser reports as XML are stored as feeds in RSSFeeds.xml.
                        ' They appear in the favorites menu only after InitializeSettings reads
                        ' that file again, on the next settings change or start.
                        If m_Doc.mimeType = "XML Document" Then
                            AddRSSFeed(m_Doc.url)
                        Else
                            ' Any other page goes to the browser's external AddFavorite, which
                            ' opens its own prompt for adding a favorite.
                            m_Doc.parentWindow.external.AddFavorite(m_Doc.url, m_Doc.title)
                        End If
                        HandleKeypress = True
                        m_Doc.focus()
                    ElseIf iReturnValue = 4 Then
                        'Change settings
                        ChangeSettings()
                        InitializeLinkNavigator()
                        If m_bNavigatingLinks Then
                            m_oSelectedHighlight.Show()
                            m_Doc.focus()
                        End If
                    Else
                        m_Doc.focus()
                    End If

                    HandleKeypress = True
                ' One Case covers both keys, and each is tested again inside. If the same key were
                ' bound to both, it would go back and then forward.
                Case m_iBackKey, m_iForwardKey
                    If iKeyPressed = m_iBackKey Then
                        WebBrowser.GoBack()
                    End If
                    If iKeyPressed = m_iForwardKey Then
                        WebBrowser.GoForward()
                    End If
                    HandleKeypress = True

                Case m_iUpKey
                    ' In link navigation, each press moves the cursor m_iAccelerationMax steps of
                    ' m_iMouseMoveAmount pixels. Otherwise, the page scrolls by m_iScrollAmount.
                    If m_bNavigatingLinks Then
                        m_iLinkIndex = m_iLinkIndex - 2

                        ' With a positive repeat rate, the timer is restarted on every press, so
                        ' it fires only after a pause as long as its interval and then resets
                        ' acceleration. With rate 0, it is started once and grows acceleration on
                        ' each tick until key-up.
                        If m_bRepeatedKeypresses = False Then
                            timerKeyPress.Stop()
                            timerKeyPress.Start()
                        Else
                            If Not timerKeyPress.Enabled Then
                                timerKeyPress.Start()
                            End If
                        End If

                        ' The loop bound is read once, so an edge reset inside LoadLinks does not
                        ' shorten this loop. With 7-pixel steps, three quick presses move the
                        ' cursor 7, 14 and 21 pixels.
                        For iCount = 1 To m_iAccelerationMax
                            LoadLinks(New Point(MousePosition.X, MousePosition.Y - m_iMouseMoveAmount))
                        Next
                        If m_bRepeatedKeypresses = False Then
                            m_iAccelerationMax = m_iAccelerationMax + 1
                        End If
                    Else
                        ' scrollBy takes x then y, and a negative y scrolls up.
                        m_Doc.parentWindow.scrollBy(0, -1 * m_iScrollAmount)
                    End If
                    HandleKeypress = True
                Case m_iDownKey

                    If m_bNavigatingLinks Then
                        m_iLinkIndex = m_iLinkIndex + 2 'Increment the current link index by two

                        If m_bRepeatedKeypresses = False Then
                            timerKeyPress.Stop()
                            timerKeyPress.Start()
                        Else
                            If Not timerKeyPress.Enabled Then
                                timerKeyPress.Start()
                            End If
                        End If

                        For iCount = 1 To m_iAccelerationMax
                            LoadLinks(New Point(MousePosition.X, MousePosition.Y + m_iMouseMoveAmount))
                        Next
                        If m_bRepeatedKeypresses = False Then
                            m_iAccelerationMax = m_iAccelerationMax + 1
                        End If
                    Else
                        ' A positive y scrolls down by the same amount a single press scrolls up.
                        m_Doc.parentWindow.scrollBy(0, m_iScrollAmount)
                    End If
                    HandleKeypress = True
                Case m_iRightKey

                    If m_bNavigatingLinks Then
                        If m_bRepeatedKeypresses = False Then
                            timerKeyPress.Stop()
                            timerKeyPress.Start()
                        Else
                            If Not timerKeyPress.Enabled Then
                                timerKeyPress.Start()
                            End If
                        End If

                        'Increased the acceleration amount to give a higher increment of movement
                        For iCount = 1 To m_iAccelerationMax
                            LoadLinks(New Point(MousePosition.X + m_iMouseMoveAmount, MousePosition.Y))
                        Next
                        If m_bRepeatedKeypresses = False Then
                            m_iAccelerationMax = m_iAccelerationMax + 1
                        End If
                    Else
                        m_Doc.parentWindow.scrollBy(m_iScrollAmount, 0)
                    End If
                    HandleKeypress = True
                Case m_iLeftKey

                    If m_bNavigatingLinks Then
                        If m_bRepeatedKeypresses = False Then
                            timerKeyPress.Stop()
                            timerKeyPress.Start()
                        Else
                            If Not timerKeyPress.Enabled Then
                                timerKeyPress.Start()
                            End If
                        End If

                        'needs to move the mouse relative to its current position
                        For iCount = 1 To m_iAccelerationMax
                            LoadLinks(New Point(MousePosition.X - m_iMouseMoveAmount, MousePosition.Y))
                        Next

                        'increase the acceleration
                        If m_bRepeatedKeypresses = False Then
                            m_iAccelerationMax = m_iAccelerationMax + 1
                        End If
                    Else
                        m_Doc.parentWindow.scrollBy(-1 * m_iScrollAmount, 0)
                    End If
                    HandleKeypress = True
                Case m_iEnterKey

                    ' In link navigation, Enter clicks whatever is under the cursor. Otherwise,
                    ' False lets the key reach the page.
                    If m_bNavigatingLinks Then
                        ButtonClick()
                        HandleKeypress = True
                    Else
                        'Pass through enter key to browser
                        HandleKeypress = False
                    End If

                Case m_iRefreshKey
                    BrowserRefresh()
                    HandleKeypress = True
                Case m_iScrollUp 'scroll up the whole page
                    ' A page-scroll moves by the form height, which InitializeSettings stores.
                    m_Doc.parentWindow.scrollBy(0, -1 * m_iScrollPageAmount)
                    HandleKeypress = True
                Case m_iScrollDown 'scroll down the whole page
                    m_Doc.parentWindow.scrollBy(0, m_iScrollPageAmount)
                    HandleKeypress = True
                ' Same toggle as menu choice 0, but reached with one key.
                Case m_iToggleNavigationKey 'Toggle navigation mode
                    If m_bNavigatingLinks Then
                        m_bNavigatingLinks = False
                        InitializeLinkNavigator()
                    Else
                        m_bNavigatingLinks = True
                        LoadLinks(New Point(MousePosition.X, MousePosition.Y))
                    End If
                    m_Doc.focus()
                    HandleKeypress = True
                Case Else
                    HandleKeypress = False
            End Select
        Catch ex As Exception
            Me.TopMost = False
        End Try
    End Function

    ''' <summary>
    ''' Appends an RSSFeed element, with the address as both its name attribute and its text, under
    ''' the RSSFeeds root and saves the file. Without RSSFeeds.xml nothing is written, and a file
    ''' lacking the RSSFeeds root throws, which HandleKeypress's handler absorbs.
    ''' </summary>
    Private Sub AddRSSFeed(ByVal szURL As String)
        Dim oConfigXMLDoc As New XmlDocument
        Dim oNewFeedNode As XmlElement
        Dim oNewFeedName As XmlAttribute
        Dim szXMLFilePath As String

        szXMLFilePath = m_szApplicationRootPath & "\RSSFeeds.xml"
        If File.Exists(szXMLFilePath) Then
            oConfigXMLDoc.Load(szXMLFilePath)

            oNewFeedNode = oConfigXMLDoc.CreateElement("RSSFeed")
            oNewFeedNode.InnerText = szURL
            oNewFeedName = oConfigXMLDoc.CreateAttribute("name")
            oNewFeedName.Value = szURL
            oNewFeedNode.Attributes.Append(oNewFeedName)
            oConfigXMLDoc.SelectSingleNode("RSSFeeds").AppendChild(oNewFeedNode)
            oConfigXMLDoc.Save(szXMLFilePath)
            oConfigXMLDoc = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returning True stops the message from reaching any window. Every path that ends without a
    ''' Return gives False, so the message is delivered normally.
    ''' </summary>
    Public Function PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements System.Windows.Forms.IMessageFilter.PreFilterMessage
        Dim iKeyPressed As Keys
        ' Modifier bits are masked off, so only the bare key code is compared with the Keys
        ' settings.
        iKeyPressed = m.WParam.ToInt64() And Keys.KeyCode
        Dim bRV As Boolean
        Dim iBlockedPosition As Integer

        ' While either popup list is up, nothing here runs, and the lists receive their own keys.
        If m_oExitList.Visible = True Or m_oFavoriteList.Visible = True Then
            'We don't want to check any key events if we're sending the user to the exit list or the favorite list
        Else
            If Not IsNothing(oSettings) Then
                If oSettings.Visible Then
                    Exit Function
                End If
            End If

            If Not IsNothing(m_oOnScreenKeyboard) Then
                ' With the keyboard up, ordinary key-downs go straight to it. Only messages whose
                ' LParam is 777 are still handled here.
                If m_oOnScreenKeyboard.Visible And Not (m.LParam.ToInt32 = 777) And m.Msg = 256 Then
                    Exit Function
                End If
            End If

            If Not IsNothing(m_oDialogForm) Then
                If m_oDialogForm.Visible Then
                    Exit Function
                End If
            End If

            ' Message 522 scrolls by one arrow step: a WParam of exactly 7864320 scrolls up, and
            ' any other value scrolls down. m_Doc can be Nothing before the first page, which the
            ' Try absorbs.
            If m.Msg = 522 Then

                Try
                    If m.WParam.ToInt64 = 7864320 Then
                        m_Doc.parentWindow.scrollBy(0, -1 * m_iScrollAmount)
                    Else
                        m_Doc.parentWindow.scrollBy(0, m_iScrollAmount)
                    End If
                Catch ex As Exception

                End Try

            ElseIf (iKeyPressed = m_iDownKey Or iKeyPressed = m_iLeftKey Or iKeyPressed = m_iRightKey Or _
               iKeyPressed = m_iUpKey) And m.Msg = 257 Then
                ' Releasing an arrow key in hold mode resets acceleration and stops the timer,
                ' ending the hold-to-accelerate run.
                System.Diagnostics.Debug.WriteLine("Inside PreFilterMessage: keyup: " & m.ToString())
                If m_bRepeatedKeypresses Then
                    mAcceleration = 1
                    m_iAccelerationMax = 1
                    timerKeyPress.Stop()
                End If

            ElseIf m.Msg = 256 Then
                Try
                    'In order to allow web pages to handle keys,
                    'a special LParam value marks keys
                    'that are generated internally from the browser
                    'These keys are passed to the browser
                    If m.LParam.ToInt32 = 777 Then
                        m_Doc.focus()
                    End If

                    If m.LParam.ToInt32 = 309 Then
                        System.Diagnostics.Debug.WriteLine("Shouldn't ever go in here")
                    End If

                    ' ProcessCommandKey decides the result. True keeps the browser from also
                    ' acting on the key.
                    bRV = Me.ProcessCommandKey(Nothing, iKeyPressed)

                    'This needs to restore the focus to the internet browser
                    If m.LParam.ToInt32 = 777 Then m_Doc.focus()

                    System.Diagnostics.Debug.WriteLine("Sent Window Handle: " & m.HWnd.ToInt32 & _
                                                       ", Window Handle: " & Me.Handle.ToInt32 & _
                                                       ", Browser handle: " & WebBrowser.Handle.ToInt32)
                    System.Diagnostics.Debug.WriteLine("Inside PreFilterMessage - keydown: " & m.ToString & ". Handled: " _
                                         & CType(bRV, String) & ".  Keycode= " & CType(iKeyPressed, Integer))
                    Return bRV
                Catch ex As Exception
                End Try

            ElseIf m.Msg = WM_MOUSEMOVE Then
                ' With auto-hide on and link navigation off, moving below the label's band hides
                ' the title bar, and moving to the top edge or above brings it back.
                If m_bHideTitleBar = True And m_bNavigatingLinks = False Then
                    If XLabel1.Visible Then
                        If MousePosition.Y > XLabel1.Height + Me.Top Then
                            HideTheTitlebar(True)
                        End If
                    Else
                        If MousePosition.Y <= Me.Top Then
                            HideTheTitlebar(False)
                        End If
                    End If
                ElseIf m_gestureTypes > 0 And checkingGesture = True Then
                    ' Each move during a gesture adds the cursor position. gesture exists here
                    ' because BeginMouseGesture created it when it set checkingGesture.
                    AddToMouseGesture()
                End If

            ElseIf m_gestureTypes > 0 Then
                If checkingGesture Then
                    'A further occurrence of a gesture message is the second of a pair,
                    'so check for a match and store it in the "gesture" variable,
                    'then clear the state flag.
                    If m.Msg = WM_RBUTTONUP Then
                        ' EndMouseGesture returns TRUE if the gesture is recognized
                        ' The Right Mouse Up event is blocked if this is a known gesture.
                        bRV = EndMouseGesture()
                        ' A recognized gesture swallows the original release and posts a copy
                        ' carrying iBlockedPosition as its position. The copy arrives while
                        ' checkingGesture is already False and is not a button-down, so it passes
                        ' this filter to the window.
                        If bRV Then
                            iBlockedPosition = 2147450879
                            PostMessage(m.HWnd, WM_RBUTTONUP, m.WParam.ToInt32, iBlockedPosition)
                        End If
                        Return (bRV)
                    ElseIf m.Msg = WM_ACTIVATE Then
                        ' An activation message during a gesture abandons it without interpreting
                        ' the collected points.
                        checkingGesture = False
                    End If
                Else
                    'A further occurrence of a gesture message is the first of a pair.
                    If m.Msg = WM_RBUTTONDOWN Then
                        BeginMouseGesture()
                        ' The events are treated as pairs,
                        ' so WM_RBUTTONDOWN is not blocked.
                    End If
                End If
            Else
                ' Reached only when gestures are off and the message is none of the kinds handled
                ' above.
                Return False
            End If

        End If
    End Function

    'Sub to move the cursor for hyperlink navigation and scroll the page at its edges
    Private Sub LoadLinks(ByVal oPoint As System.Drawing.Point)
        ' Runs once per acceleration step. Callers build the target point from the live cursor
        ' position plus an offset, so consecutive calls build on each other's moves.
        Dim iCurrentBarTop As Integer

        Try
            m_oSelectedHighlight.Show()

            If m_bHideTitleBar Then
                iCurrentBarTop = 0
            Else
                iCurrentBarTop = XLabel1.Height
            End If
            'Set boundaries for top of the page
            If oPoint.Y <= (Me.Top + iCurrentBarTop) Then
                ' A target at or above the bottom of the title bar scrolls instead of moving: with
                ' the form at 0 and a 30-pixel bar, y = 25 scrolls up. Each edge case also drops
                ' acceleration to 1.
                m_Doc.parentWindow.scrollBy(0, -1 * m_iScrollAmount)
                m_iAccelerationMax = 1
                'Set boundaries for the bottom of the page
            ElseIf oPoint.Y >= Me.Top + m_oRectangle.Height Then
                m_Doc.parentWindow.scrollBy(0, m_iScrollAmount)
                m_iAccelerationMax = 1
                'Set boundaries for the right-hand side of the page
            ElseIf oPoint.X >= Me.Left + m_oRectangle.Width Then
                m_Doc.parentWindow.scrollBy(m_iScrollAmount, 0)
                m_iAccelerationMax = 1
                'Set boundaries for the left hand side of the page
            ElseIf oPoint.X <= Me.Left Then
                m_Doc.parentWindow.scrollBy(-1 * m_iScrollAmount, 0)
                m_iAccelerationMax = 1
            Else
                ' Inside the edges the real cursor moves, so the next step and the Enter click
                ' start from here. The highlight is centred on it: a 40 by 40 highlight at (300,
                ' 200) gets Left 280 and Top 180.
                Cursor.Position = oPoint
                m_oSelectedHighlight.Top = CInt(oPoint.Y - (m_oSelectedHighlight.Height / 2))
                m_oSelectedHighlight.Left = CInt(oPoint.X - (m_oSelectedHighlight.Width / 2))

            End If
        Catch
        End Try

    End Sub

    'Exit this procedure without loading it up into a new window
    Private Sub WebBrowser_NewWindow2(ByVal sender As Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_NewWindow2Event) Handles WebBrowser.NewWindow
        ' Every new window is cancelled. A dialog then offers the most recently clicked link for
        ' this window instead; with no recorded link, the request is simply dropped.
        System.Diagnostics.Debug.WriteLine("Tried to open another window")
        e.cancel = True

        If m_bLinkClicked And m_szLinkLocation <> "" Then
            ' The dialog gets the current keys and screen area on each use because settings can
            ' change between uses.
            m_oDialogForm.m_iEnterKey = m_iEnterKey
            m_oDialogForm.m_iLeftKey = m_iLeftKey
            m_oDialogForm.m_iRightKey = m_iRightKey
            m_oDialogForm.m_oRectangle = m_oRectangle
            'Instead of going in a downwards cascade, bring up a new window
            Dim oReturnedValue As DialogResult
            oReturnedValue = m_oDialogForm.ShowDialogToUser("This link is trying to open in another window.  Do you want to open it in simpleBrowser or ignore this link?", False, New String() {"Use simpleBrowser", "Ignore"})
            If oReturnedValue = DialogResult.Yes Then
                WebBrowser.Navigate(m_szLinkLocation, False)
                XLabel1.Text = "Loading - (" & m_szLinkLocation & ") ..."
                XLabel1.Invalidate()
                Me.Cursor = Cursors.WaitCursor
                WebBrowser.Cursor = Cursors.WaitCursor

            End If
        End If
    End Sub

    'Wrapper function to initialize all of the link navigator alongside the instantiation of any objects used
    Private Sub InitializeLinkNavigator()
        ' Disposes the old highlight and builds a new hidden one carrying the current keys.
        ' Callers show it again when navigation is on, and any failure here is ignored.
        Try
            m_oSelectedHighlight.Close()
            m_oSelectedHighlight.Dispose()
            m_oSelectedHighlight = New SelectedLink
            m_oSelectedHighlight.m_iDownKey = m_iDownKey
            m_oSelectedHighlight.m_iEnterKey = m_iEnterKey
            m_oSelectedHighlight.m_iLeftKey = m_iLeftKey
            m_oSelectedHighlight.m_iRightKey = m_iRightKey
            m_oSelectedHighlight.m_iUpKey = m_iUpKey
        Catch
        End Try
    End Sub

    Private Sub ToolBar1_ButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles ToolBar1.ButtonClick
        ' Toolbar buttons do nothing while link navigation is on.
        If m_bNavigatingLinks Then Exit Sub
        Try
            ' The button's Tag string chooses the action. Menu goes through the same path as the
            ' exit key, so it shows the full popup menu.
            Select Case e.Button.Tag
                Case "Back"
                    WebBrowser.GoBack()
                Case "Forward"
                    WebBrowser.GoForward()
                Case "Refresh"
                    Me.BrowserRefresh()
                Case "URL"
                    If Me.txtURLEntry.Visible = False Then
                        txtURLEntry.Show()
                    Else
                        txtURLEntry.Hide()
                    End If
                    txtURLEntry.Focus()
                Case "Menu"
                    HandleKeypress(m_iExitKey)
                Case "Settings"
                    ChangeSettings()
            End Select
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes by navigating to the current address again, so the reload passes through
    ''' DocumentComplete and zoom and font size are applied anew.
    ''' </summary>
    Private Sub BrowserRefresh()
        If m_iFontSize > 0 And m_szCurrentPage <> "" Then
            'http://support.microsoft.com/kb/309521
            WebBrowser.Navigate(m_szCurrentPage, False)
        Else
            WebBrowser.Navigate(m_szCurrentPage, False)
        End If
    End Sub

    'Sub to allow the user to change the application settings
    Private Sub ChangeSettings()
        ' Builds the settings form, shows it, and reads the results back by position. The 11
        ' general controls give indices 0 to 10 and the 13 key lists give 11 to 23, so adding,
        ' removing or reordering an AddControl call shifts every later index.
        Dim bChange As Boolean
        Dim iNewIndex As Integer
        Dim szItemsToAdd As String()
        Dim szButtonList As String()

        Dim szEnlargeFactor, szRepeatRate As String
        Dim iOptionIndex As Integer

        ' Slots 0 and 1 are overwritten for each key list with its label and preselected option;
        ' the button names start at slot 2.
        szButtonList = New String() {"Title PlaceHolder", "IndexNum", "UP", "DOWN", "RIGHT", "LEFT", "SELECT", "BACK", "CHANNELUP", "CHANNELDN", "0", "1", "2", "3", "4", _
                                     "5", "6", "7", "8", "9", "ENTER", "PLAY", "PAUSE", "NEXT", "PREVIOUS", "FFWD", "REW", "STOP", _
                                     "RECORD", "DISPLAY", "VOLUP", "VOLDN", "MUTE", "PREVCH", "GUIDE", "MENU", "INFO", "EXIT", "POWER", "CLEAR"}

        Try
            oSettings = New SettingsForm.frmSettings
            oSettings.m_iDownKey = m_iDownKey
            oSettings.m_iEnterKey = m_iEnterKey
            oSettings.m_iLeftKey = m_iLeftKey
            oSettings.m_iRightKey = m_iRightKey
            oSettings.m_iUpKey = m_iUpKey
            oSettings.TopMost = m_bAlwaysOnTop

            oSettings.SetSize(m_oRectangle)

            oSettings.AddControl(SettingsForm.frmSettings.ControlType.NUDIncrementer, New String() {"Font size on webpages (0-ignore):", CType(m_iFontSize, String), "0", "7"}, False)


            ' This control is seeded with the amount minus one, the scroll control below with the
            ' amount minus ten, and the desktop control with the number minus one. The returned
            ' values are stored as they come back.
            oSettings.AddControl(SettingsForm.frmSettings.ControlType.NUDIncrementer, New String() {"# of pixels the cursor moves in Navigator mode:", CType(m_iMouseMoveAmount - 1, String), "1", "20"}, False)

            oSettings.AddControl(SettingsForm.frmSettings.ControlType.NUDIncrementer, New String() {"Window scroll speed, up/down/left/right", CType((m_iScrollAmount - 10), String), "10", "100"}, False)

            ' Repeat rates 0, 0.5, 1, 1.5 and 2 map to option positions 0 to 4.
            Select Case m_dRepeatRate
                Case 0
                    iOptionIndex = 0
                Case 0.5
                    iOptionIndex = 1
                Case 1
                    iOptionIndex = 2
                Case 1.5
                    iOptionIndex = 3
                Case 2
                    iOptionIndex = 4
            End Select

            oSettings.AddControl(SettingsForm.frmSettings.ControlType.GroupList, New String() {"Key repeat rate in seconds (mouse acceleration)", CType(iOptionIndex, String), "0-Default", "0.5", "1.0", "1.5", "2.0"}, False)

            oSettings.AddControl(SettingsForm.frmSettings.ControlType.Checkbox, New String() {"Splash Screen?", CType(m_bShowSplashScreen, String)}, False)

            oSettings.AddControl(SettingsForm.frmSettings.ControlType.Checkbox, New String() {"Show Hovering Link?", CType(m_bShowHoverLink, String)}, True)

            ' Zoom 100 to 200 maps to option (value - 100) / 10, so 130 gives 3. Any other value
            ' keeps whatever index the repeat-rate mapping left.
            Select Case m_iEnlargeFactor
                Case 100
                    iOptionIndex = 0
                Case 110
                    iOptionIndex = 1
                Case 120
                    iOptionIndex = 2
                Case 130
                    iOptionIndex = 3
                Case 140
                    iOptionIndex = 4
                Case 150
                    iOptionIndex = 5
                Case 160
                    iOptionIndex = 6
                Case 170
                    iOptionIndex = 7
                Case 180
                    iOptionIndex = 8
                Case 190
                    iOptionIndex = 9
                Case 200
                    iOptionIndex = 10
            End Select

            oSettings.AddControl(SettingsForm.frmSettings.ControlType.GroupList, New String() {"Zoom webpage size", CType(iOptionIndex, String), "100% (Normal size)", "Enlarge by 10%", "Enlarge by 20%", "Enlarge by 30%", "Enlarge by 40%", "Enlarge by 50%", "Enlarge by 60%", "Enlarge by 70%", "Enlarge by 80%", "Enlarge by 90%", "Twice as large as normal"}, False)

            oSettings.AddControl(SettingsForm.frmSettings.ControlType.NUDIncrementer, New String() {"Desktop to display on (1 by default):", CType(m_iDesktop - 1, String), "1", "4"}, False)

            oSettings.AddControl(SettingsForm.frmSettings.ControlType.Checkbox, New String() {"Auto-Hide the TitleBar?", CType(m_bHideTitleBar, String)}, False)

            oSettings.AddControl(SettingsForm.frmSettings.ControlType.Checkbox, New String() {"Use On-Screen Keyboard?", CType(m_bUseOnscreenKeyboard, String)}, False)

            oSettings.AddControl(SettingsForm.frmSettings.ControlType.Checkbox, New String() {"Use Mouse Gestures?", CType(m_bUseMouseGestures, String)}, False)

            oSettings.AddPage("Keys")

            ' IndexOf starts at slot 2, so the two header slots never match, and subtracting 2
            ' makes the position count from 0 among the names. UP at slot 2 gives option 0 and
            ' DOWN gives 1; a name missing from the list gives -1 and so -3.
            iNewIndex = Array.IndexOf(szButtonList, m_szUp, 2, szButtonList.Length - 2)
            szButtonList(0) = "Up"
            szButtonList(1) = CType((iNewIndex - 2), String)
            oSettings.AddControl(SettingsForm.frmSettings.ControlType.GroupList, szButtonList, False)

            iNewIndex = Array.IndexOf(szButtonList, m_szDown, 2, szButtonList.Length - 2)
            szButtonList(0) = "Down"
            szButtonList(1) = CType(iNewIndex - 2, String)
            oSettings.AddControl(SettingsForm.frmSettings.ControlType.GroupList, szButtonList, True)


            iNewIndex = Array.IndexOf(szButtonList, m_szLeft, 2, szButtonList.Length - 2)
            szButtonList(0) = "Left"
            szButtonList(1) = CType(iNewIndex - 2, String)
            oSettings.AddControl(SettingsForm.frmSettings.ControlType.GroupList, szButtonList, False)

            iNewIndex = Array.IndexOf(szButtonList, m_szRight, 2, szButtonList.Length - 2)
            szButtonList(0) = "Right"
            szButtonList(1) = CType(iNewIndex - 2, String)
            oSettings.AddControl(SettingsForm.frmSettings.ControlType.GroupList, szButtonList, True)

            iNewIndex = Array.IndexOf(szButtonList, m_szEnter, 2, szButtonList.Length - 2)
            szButtonList(0) = "Enter"
            szButtonList(1) = CType(iNewIndex - 2, String)
            oSettings.AddControl(SettingsForm.frmSettings.ControlType.GroupList, szButtonList, False)

            iNewIndex = Array.IndexOf(szButtonList, m_szBack, 2, szButtonList.Length - 2)
            szButtonList(0) = "Backward"
            szButtonList(1) = CType(iNewIndex - 2, String)
            oSettings.AddControl(SettingsForm.frmSettings.ControlType.GroupList, szButtonList, False)

            iNewIndex = Array.IndexOf(szButtonList, m_szForward, 2, szButtonList.Length - 2)
            szButtonList(0) = "Forward"
            szButtonList(1) = CType(iNewIndex - 2, String)
            oSettings.AddControl(SettingsForm.frmSettings.ControlType.GroupList, szButtonList, False)

            iNewIndex = Array.IndexOf(szButtonList, m_szScrollUp, 2, szButtonList.Length - 2)
            szButtonList(0) = "ScrollUp"
            szButtonList(1) = CType(iNewIndex - 2, String)
            oSettings.AddControl(SettingsForm.frmSettings.ControlType.GroupList, szButtonList, False)

            iNewIndex = Array.IndexOf(szButtonList, m_szScrollDown, 2, szButtonList.Length - 2)
            szButtonList(0) = "ScrollDown"
            szButtonList(1) = CType(iNewIndex - 2, String)
            oSettings.AddControl(SettingsForm.frmSettings.ControlType.GroupList, szButtonList, False)

            iNewIndex = Array.IndexOf(szButtonList, m_szMenu, 2, szButtonList.Length - 2)
            szButtonList(0) = "PopupMenu"
            szButtonList(1) = CType(iNewIndex - 2, String)
            oSettings.AddControl(SettingsForm.frmSettings.ControlType.GroupList, szButtonList, False)

            iNewIndex = Array.IndexOf(szButtonList, m_szClose, 2, szButtonList.Length - 2)
            szButtonList(0) = "Exit"
            szButtonList(1) = CType(iNewIndex - 2, String)
            oSettings.AddControl(SettingsForm.frmSettings.ControlType.GroupList, szButtonList, False)

            iNewIndex = Array.IndexOf(szButtonList, m_szRefresh, 2, szButtonList.Length - 2)
            szButtonList(0) = "Refresh"
            szButtonList(1) = CType(iNewIndex - 2, String)
            oSettings.AddControl(SettingsForm.frmSettings.ControlType.GroupList, szButtonList, True)

            iNewIndex = Array.IndexOf(szButtonList, m_szToggleNavigation, 2, szButtonList.Length - 2)
            szButtonList(0) = "Toggle Navigation Mode"
            szButtonList(1) = CType(iNewIndex - 2, String)
            oSettings.AddControl(SettingsForm.frmSettings.ControlType.GroupList, szButtonList, False)

            Me.TopMost = m_bAlwaysOnTop
            szItemsToAdd = oSettings.ShowDialogToUser("simpleBrowser Settings:")
            Me.TopMost = False
            ' An empty result leaves every field unchanged and skips saving, but the settings are
            ' reloaded either way.
            If szItemsToAdd.Length > 0 Then
                m_iFontSize = CType(szItemsToAdd(0), Integer)
                m_iMouseMoveAmount = CType(szItemsToAdd(1), Integer)
                m_iScrollAmount = CType(szItemsToAdd(2), Integer)

                ' Option texts are mapped back to seconds; an unrecognized text keeps the previous
                ' rate.
                szRepeatRate = szItemsToAdd(3)
                If szRepeatRate = "0-Default" Then
                    m_dRepeatRate = 0
                ElseIf szRepeatRate = "0.5" Then
                    m_dRepeatRate = 0.5
                ElseIf szRepeatRate = "1.0" Then
                    m_dRepeatRate = 1.0
                ElseIf szRepeatRate = "1.5" Then
                    m_dRepeatRate = 1.5
                ElseIf szRepeatRate = "2.0" Then
                    m_dRepeatRate = 2
                End If

                m_bShowSplashScreen = CType(szItemsToAdd(4), Boolean)
                m_bShowHoverLink = CType(szItemsToAdd(5), Boolean)

                ' Zoom option texts map back to 100 to 200; an unrecognized text keeps the
                ' previous zoom.
                szEnlargeFactor = szItemsToAdd(6)
                If szEnlargeFactor = "100% (Normal size)" Then
                    m_iEnlargeFactor = 100
                ElseIf szEnlargeFactor = "Enlarge by 10%" Then
                    m_iEnlargeFactor = 110
                ElseIf szEnlargeFactor = "Enlarge by 20%" Then
                    m_iEnlargeFactor = 120
                ElseIf szEnlargeFactor = "Enlarge by 30%" Then
                    m_iEnlargeFactor = 130
                ElseIf szEnlargeFactor = "Enlarge by 40%" Then
                    m_iEnlargeFactor = 140
                ElseIf szEnlargeFactor = "Enlarge by 50%" Then
                    m_iEnlargeFactor = 150
                ElseIf szEnlargeFactor = "Enlarge by 60%" Then
                    m_iEnlargeFactor = 160
                ElseIf szEnlargeFactor = "Enlarge by 70%" Then
                    m_iEnlargeFactor = 170
                ElseIf szEnlargeFactor = "Enlarge by 80%" Then
                    m_iEnlargeFactor = 180
                ElseIf szEnlargeFactor = "Enlarge by 90%" Then
                    m_iEnlargeFactor = 190
                ElseIf szEnlargeFactor = "Twice as large as normal" Then
                    m_iEnlargeFactor = 200
                End If

                m_iDesktop = CType(szItemsToAdd(7), Integer)
                m_bHideTitleBar = CType(szItemsToAdd(8), Boolean)
                m_bUseOnscreenKeyboard = CType(szItemsToAdd(9), Boolean)
                m_bUseMouseGestures = CType(szItemsToAdd(10), Boolean)

                m_szUp = szItemsToAdd(11)
                m_szDown = szItemsToAdd(12)
                m_szLeft = szItemsToAdd(13)
                m_szRight = szItemsToAdd(14)
                m_szEnter = szItemsToAdd(15)
                m_szBack = szItemsToAdd(16)
                m_szForward = szItemsToAdd(17)
                m_szScrollUp = szItemsToAdd(18)
                m_szScrollDown = szItemsToAdd(19)
                m_szMenu = szItemsToAdd(20)
                m_szClose = szItemsToAdd(21)
                m_szRefresh = szItemsToAdd(22)
                m_szToggleNavigation = szItemsToAdd(23)

                bChange = True
            Else
                bChange = False
            End If
            If bChange = True Then
                ' Saving writes the fields into settings.xml. If that file does not exist, nothing
                ' is saved, and the reload that follows restores the built-in defaults.
                InitializeDisplaySettings(True)
            End If
            ' Reloading rebuilds key codes, screen placement, feeds and gesture mode from the
            ' files, which is where new settings take effect.
            Call InitializeSettings()
            oSettings = Nothing
        Catch ex As Exception
            Me.TopMost = False
        End Try
    End Sub

#Region "Misc subs"

    'Processes the chosen item from the box
    Private Sub txtURLEntry_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtURLEntry.SelectedIndexChanged
        ' Picking an address from the drop-down navigates at once and hides the box. A selection
        ' index of -1 throws and is ignored.
        Try
            WebBrowser.Navigate(CType(txtURLEntry.Items(txtURLEntry.SelectedIndex), String), False)
            XLabel1.Text = "Loading - (" & txtURLEntry.Items(txtURLEntry.SelectedIndex) & ") ..."
            XLabel1.Invalidate()
            txtURLEntry.Hide()
            Me.Cursor = Cursors.WaitCursor
            WebBrowser.Cursor = Cursors.WaitCursor
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Order matters here: the display settings, including the button names, are read first; the
    ''' names are then mapped to Keys; the form is sized; feeds are loaded; and finally the menus
    ''' receive the keys. It runs at start-up and after every settings change.
    ''' </summary>
    Private Sub InitializeSettings()

        Dim oAppSettings As New XmlDocument
        Dim oFeedSettings As New XmlDocument

        Dim szFilePath As String
        Dim iFeedCount As Integer
        Dim iFeed As Integer
        Dim rgRSSFeeds(,) As String

        Dim iScreenHeight As Integer
        Dim iScreenWidth As Integer

        InitializeDisplaySettings(False)

        m_szApplicationRootPath = Directory.GetParent(System.Reflection.Assembly.GetExecutingAssembly.Location).FullName

        ' A fixed install path is tried first, then a zaldeTo.cfg in the parent of the application
        ' folder. If neither exists, oAppSettings stays empty and the built-in keys below are
        ' used.
        szFilePath = "C:\Program Files\zaldeTo\zaldeTo.cfg"
        If File.Exists(szFilePath) Then
            oAppSettings.Load(szFilePath)
        Else
            szFilePath = Directory.GetParent(m_szApplicationRootPath).FullName & "\zaldeTo.cfg"
            If File.Exists(szFilePath) Then
                oAppSettings.Load(szFilePath)
            End If
        End If

        ' Each key is the Key attribute of the RemoteButton whose Code equals the stored button
        ' name. A missing button makes SelectSingleNode return Nothing and the lookup throws; this
        ' method does not catch that.
        If oAppSettings.ChildNodes.Count > 0 Then
            m_iForwardKey = CType(oAppSettings.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='" & m_szForward & "']").Attributes("Key").Value, Integer)
            m_iScrollDown = CType(oAppSettings.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='" & m_szScrollDown & "']").Attributes("Key").Value, Integer)
            m_iScrollUp = CType(oAppSettings.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='" & m_szScrollUp & "']").Attributes("Key").Value, Integer)
            m_iRefreshKey = CType(oAppSettings.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='" & m_szRefresh & "']").Attributes("Key").Value, Integer)
            m_iExitKey = CType(oAppSettings.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='" & m_szMenu & "']").Attributes("Key").Value, Integer)
            m_iBackKey = CType(oAppSettings.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='" & m_szBack & "']").Attributes("Key").Value, Integer)
            m_iDownKey = CType(oAppSettings.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='" & m_szDown & "']").Attributes("Key").Value, Integer)
            m_iEnterKey = CType(oAppSettings.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='" & m_szEnter & "']").Attributes("Key").Value, Integer)
            m_iUpKey = CType(oAppSettings.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='" & m_szUp & "']").Attributes("Key").Value, Integer)
            m_iLeftKey = CType(oAppSettings.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='" & m_szLeft & "']").Attributes("Key").Value, Integer)
            m_iRightKey = CType(oAppSettings.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='" & m_szRight & "']").Attributes("Key").Value, Integer)
            m_iCloseKey = CType(oAppSettings.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='" & m_szClose & "']").Attributes("Key").Value, Integer)
            m_iToggleNavigationKey = CType(oAppSettings.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("RemoteControl").SelectSingleNode("Buttons").SelectSingleNode("RemoteButton[@Code='" & m_szToggleNavigation & "']").Attributes("Key").Value, Integer)

            ' Desktop 2 or higher, when that many screens exist, fills that screen. Otherwise the
            ' Display element gives the position and size, with 0 for height or width meaning the
            ' primary screen's size: X 0, Y 0, Height 0, Width 800 on a 1080-high primary screen
            ' gives an 800 by 1080 form at the origin.
            If m_iDesktop > 1 And m_iDesktop <= Screen.AllScreens.Length Then
                Me.Height = Screen.AllScreens(m_iDesktop - 1).Bounds.Height
                Me.Width = Screen.AllScreens(m_iDesktop - 1).Bounds.Width
                Me.Left = Screen.AllScreens(m_iDesktop - 1).Bounds.Left
                Me.Top = Screen.AllScreens(m_iDesktop - 1).Bounds.Top
                m_oRectangle.Location = New System.Drawing.Point(Screen.AllScreens(m_iDesktop - 1).Bounds.Left, Screen.AllScreens(m_iDesktop - 1).Bounds.Top)
                m_oRectangle.Width = Me.Width
                m_oRectangle.Height = Me.Height
            Else
                Me.Left = CType(oAppSettings.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("Display").Attributes("X").Value, Integer)
                Me.Top = CType(oAppSettings.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("Display").Attributes("Y").Value, Integer)
                iScreenHeight = CType(oAppSettings.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("Display").Attributes("Height").Value, Integer)
                iScreenWidth = CType(oAppSettings.SelectSingleNode("Configuration").SelectSingleNode("General").SelectSingleNode("Display").Attributes("Width").Value, Integer)
                If iScreenHeight = 0 Then
                    Me.Height = System.Windows.Forms.Screen.PrimaryScreen.Bounds().Height
                Else
                    Me.Height = iScreenHeight
                End If
                If iScreenWidth = 0 Then
                    Me.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds().Width
                Else
                    Me.Width = iScreenWidth
                End If
                m_oRectangle.Location = New System.Drawing.Point(Me.Left, Me.Top)
                m_oRectangle.Width = Me.Width
                m_oRectangle.Height = Me.Height
            End If

        Else
            ' Keys values used when no remote configuration was found. The exit key Keys.Back is
            ' the value HandleKeypress tests for.
            m_iForwardKey = Keys.J
            m_iScrollDown = Keys.PageDown
            m_iScrollUp = Keys.PageUp
            m_iRefreshKey = Keys.Space
            m_iExitKey = Keys.Back
            m_iBackKey = Keys.H
            m_iDownKey = Keys.Down
            m_iEnterKey = Keys.Enter
            m_iUpKey = Keys.Up
            m_iLeftKey = Keys.Left
            m_iRightKey = Keys.Right
            ' The close key combines Alt with F4, and ProcessCommandKey also tests for Alt+F4
            ' directly.
            m_iCloseKey = Keys.Alt Or Keys.F4
            m_iToggleNavigationKey = Keys.Escape

            ' Without a configuration file, desktop 1 or an out-of-range number uses the whole
            ' primary screen.
            If m_iDesktop > 1 And m_iDesktop <= Screen.AllScreens.Length Then
                Me.Height = Screen.AllScreens(m_iDesktop - 1).Bounds.Height
                Me.Width = Screen.AllScreens(m_iDesktop - 1).Bounds.Width
                Me.Left = Screen.AllScreens(m_iDesktop - 1).Bounds.Left
                Me.Top = Screen.AllScreens(m_iDesktop - 1).Bounds.Top
                m_oRectangle.Location = New System.Drawing.Point(Screen.AllScreens(m_iDesktop - 1).Bounds.Left, Screen.AllScreens(m_iDesktop - 1).Bounds.Top)
                m_oRectangle.Width = Me.Width
                m_oRectangle.Height = Me.Height
            Else
                Me.Height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height
                Me.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
                Me.Left = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Left
                Me.Top = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Top
                m_oRectangle.Location = New System.Drawing.Point(Me.Left, Me.Top)
                m_oRectangle.Width = Me.Width
                m_oRectangle.Height = Me.Height
            End If
        End If

        szFilePath = m_szApplicationRootPath & "\RSSFeeds.xml"
        If File.Exists(szFilePath) Then
            oFeedSettings.Load(szFilePath)

            ' Each child of RSSFeeds becomes a row holding its name attribute and its text,
            ' which is the feed address. When the file is missing or has no feeds, m_szRSSFeeds
            ' keeps its earlier value.
            iFeedCount = oFeedSettings.SelectSingleNode("RSSFeeds").ChildNodes.Count
            If iFeedCount > 0 Then
                ' Rows run from 0 to count minus one, with two columns, so a file with 3 feeds
                ' gives a 3 by 2 array.
                ReDim rgRSSFeeds(iFeedCount - 1, 1)
                For iFeed = 0 To iFeedCount - 1
                    rgRSSFeeds(iFeed, 0) = oFeedSettings.SelectSingleNode("RSSFeeds").ChildNodes(iFeed).Attributes("name").Value
                    rgRSSFeeds(iFeed, 1) = oFeedSettings.SelectSingleNode("RSSFeeds").ChildNodes(iFeed).InnerText
                Next
                m_szRSSFeeds = rgRSSFeeds
            End If
            oFeedSettings = Nothing
        End If

        ' Only True is pushed to the menus; a False value does not reset their TopMost here.
        If m_bAlwaysOnTop Then
            m_oFavoriteList.TopMost = True
            m_oExitList.TopMost = True
        End If
        ' PreFilterMessage tests m_gestureTypes before collecting any gesture points.
        If m_bUseMouseGestures Then
            m_gestureTypes = MouseGestureTypes.AllGestureTypes
        Else
            m_gestureTypes = MouseGestureTypes.NoGesture
        End If

        m_iScrollPageAmount = Me.Height

        ' The menus get the key codes only after they are final. The favorites list also gets
        ' fixed PageUp and PageDown keys for paging.
        m_oFavoriteList.m_iDownKey = m_iDownKey
        m_oFavoriteList.m_iEnterKey = m_iEnterKey
        m_oFavoriteList.m_iUpKey = m_iUpKey
        m_oFavoriteList.m_iPageDownKey = Keys.PageDown
        m_oFavoriteList.m_iPageUpKey = Keys.PageUp

        m_oExitList.m_iDownKey = m_iDownKey
        m_oExitList.m_iEnterKey = m_iEnterKey
        m_oExitList.m_iUpKey = m_iUpKey

        'Once the settings and key presses have been all reinitialized, hide the titlebar if necessary
        Call HideTheTitlebar(m_bHideTitleBar)

    End Sub

    'Initialize all of the required global variables pertaining to display settings
    'Read in the settings from the XML document
    'If the bStoreSettings variable is TRUE, then store the settings instead
    Private Sub InitializeDisplaySettings(ByVal bStoreSettings As Boolean)
        ' With the file present, True writes the current fields into it and False reads them back,
        ' and reading also sets the key timer. Every element named here must exist under
        ' Configuration; otherwise SelectSingleNode returns Nothing and the call throws.
        Dim oConfigXMLDoc As XmlDocument
        Dim szXMLFilePath As String

        oConfigXMLDoc = New XmlDocument

        'Check to see if the configuration XML document exists
        szXMLFilePath = m_szApplicationRootPath & "\settings.xml"
        If File.Exists(szXMLFilePath) Then

            oConfigXMLDoc.Load(szXMLFilePath)

            If bStoreSettings Then
                ' AlwaysOnTop is read on the loading side but is not written here, so it can only
                ' be changed in the file itself.
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("ScrollAmount").InnerXml = CType(m_iScrollAmount, String)
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("MouseAmount").InnerXml = CType(m_iMouseMoveAmount, String)
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("ZoomAmount").InnerXml = CType(m_iEnlargeFactor, String)
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("AccelerationSpeed").InnerXml = CType(m_dRepeatRate, String)
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("ShowSplashScreen").InnerXml = CType(m_bShowSplashScreen, String)
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("ShowHoverLink").InnerXml = CType(m_bShowHoverLink, String)
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("FontSize").InnerXml = CType(m_iFontSize, String)
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Desktop").InnerXml = CType(m_iDesktop, String)
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("HideTitleBar").InnerXml = CType(m_bHideTitleBar, String)
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("UseOnscreenKeyboard").InnerXml = CType(m_bUseOnscreenKeyboard, String)
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("UseMouseGestures").InnerXml = CType(m_bUseMouseGestures, String)

                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("Forward").InnerXml = m_szForward
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("ScrollDown").InnerXml = m_szScrollDown
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("ScrollUp").InnerXml = m_szScrollUp
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("Refresh").InnerXml = m_szRefresh
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("Menu").InnerXml = m_szMenu
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("Back").InnerXml = m_szBack
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("Down").InnerXml = m_szDown
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("Enter").InnerXml = m_szEnter
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("Up").InnerXml = m_szUp
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("Left").InnerXml = m_szLeft
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("Right").InnerXml = m_szRight
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("Close").InnerXml = m_szClose
                oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("Navigation").InnerXml = m_szToggleNavigation
                oConfigXMLDoc.Save(szXMLFilePath)
            Else
                'Initialize values from the config values
                m_iScrollAmount = CType(oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("ScrollAmount").InnerXml, Integer)
                m_iMouseMoveAmount = CType(oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("MouseAmount").InnerXml, Integer)
                m_iEnlargeFactor = CType(oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("ZoomAmount").InnerXml, Integer)
                m_dRepeatRate = CType(oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("AccelerationSpeed").InnerXml, Double)
                ' A positive rate gives a timer interval in milliseconds, so 1.5 becomes 1500,
                ' along with per-press acceleration. A rate of 0 gives a 150 ms tick and
                ' hold-to-accelerate.
                If m_dRepeatRate > 0 Then
                    timerKeyPress.Interval = CType(m_dRepeatRate * 1000, Integer)
                    m_bRepeatedKeypresses = False
                Else
                    timerKeyPress.Interval = 150
                    m_bRepeatedKeypresses = True
                End If

                m_bShowSplashScreen = CType(oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("ShowSplashScreen").InnerXml, Boolean)
                m_bShowHoverLink = CType(oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("ShowHoverLink").InnerXml, Boolean)
                m_iFontSize = CType(oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("FontSize").InnerXml, Integer)
                m_iDesktop = CType(oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Desktop").InnerXml, Integer)
                m_bAlwaysOnTop = CType(oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("AlwaysOnTop").InnerXml, Boolean)
                m_bHideTitleBar = CType(oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("HideTitleBar").InnerXml, Boolean)
                m_bUseOnscreenKeyboard = CType(oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("UseOnscreenKeyboard").InnerXml, Boolean)
                m_bUseMouseGestures = CType(oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("UseMouseGestures").InnerXml, Boolean)

                m_szForward = oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("Forward").InnerXml
                m_szScrollDown = oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("ScrollDown").InnerXml
                m_szScrollUp = oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("ScrollUp").InnerXml
                m_szRefresh = oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("Refresh").InnerXml
                m_szMenu = oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("Menu").InnerXml
                m_szBack = oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("Back").InnerXml
                m_szDown = oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("Down").InnerXml
                m_szEnter = oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("Enter").InnerXml
                m_szUp = oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("Up").InnerXml
                m_szLeft = oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("Left").InnerXml
                m_szRight = oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("Right").InnerXml
                m_szClose = oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("Close").InnerXml
                m_szToggleNavigation = oConfigXMLDoc.SelectSingleNode("Configuration").SelectSingleNode("Keys").SelectSingleNode("Navigation").InnerXml
            End If
        Else
            'Set all of these variables to non-permanent values if the XML document isn't there
            'Otherwise, the default settings won't be used
            m_iScrollAmount = 30
            m_iMouseMoveAmount = 7
            m_iEnlargeFactor = 130
            ' On this path the repeat flag, the timer interval, always-on-top and the button names
            ' are not set and keep their earlier values.
            m_dRepeatRate = 0
            m_bShowSplashScreen = False
            m_bShowHoverLink = True
            m_iFontSize = 0
            m_iDesktop = 1
            m_bHideTitleBar = False
        End If

    End Sub

    'Handles the command keys while the browser has the focus
    Private Function ProcessCommandKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' Called from PreFilterMessage for each key-down with a default Message. Its Boolean
        ' result becomes the filter's result.
        System.Diagnostics.Debug.WriteLine("ProcessCmdKey pressed: " & CType(keyData, Integer) & " Msg: " & msg.ToString())
        Dim bHandled As Boolean
        Dim bKeyboardShown As Boolean

        ' While the address box is open, Enter navigates to the box's text. The function's result
        ' is assigned only in the other branch, so here it stays False and every key, Enter
        ' included, is still delivered.
        If txtURLEntry.Visible Then
            If keyData = m_iEnterKey Then
                Try
                    WebBrowser.Navigate(txtURLEntry.Text, False)
                    txtURLEntry.Hide()
                    XLabel1.Text = "Loading - (" & txtURLEntry.Text & ") ..."
                    XLabel1.Invalidate()
                    Me.Cursor = Cursors.WaitCursor
                    WebBrowser.Cursor = Cursors.WaitCursor
                    InitializeLinkNavigator()
                    If m_bNavigatingLinks Then
                        m_oSelectedHighlight.Show()
                        Me.Focus()
                    End If
                Catch
                End Try
            End If
            bHandled = True
        Else
            If Not IsNothing(m_oOnScreenKeyboard) Then
                If m_oOnScreenKeyboard.Visible Then
                    bKeyboardShown = True
                Else
                    bKeyboardShown = False
                End If
            Else
                bKeyboardShown = False
            End If

            ' The branch order sets priority: link navigation without the keyboard comes first,
            ' then a captured page field whose keys go to the page, then closing, then the normal
            ' key handler. A keyData of 0 never counts as typing into a field.
            If m_bNavigatingLinks And Not bKeyboardShown Then
                bHandled = HandleKeypress(keyData)
            ElseIf Not IsNothing(m_oInputElement) And Not keyData = 0 Then
                bHandled = False
            ElseIf Not IsNothing(m_oTextArea) And Not keyData = 0 Then
                bHandled = False
            ElseIf ((keyData And &HFF) = Keys.F4 And (keyData And Keys.Alt)) Or keyData = m_iCloseKey Then
                Close()
            Else
                bHandled = HandleKeypress(keyData)
            End If
            ProcessCommandKey = bHandled
        End If
    End Function

    'Transforms an input key into the characters it stands for and adds them to the string
    'Controls include a raw text input, a password, or textarea as they do not plug into the top level form
    Private Function ProcessInputKeyPresses(ByVal szInput As String, ByVal oKey As Keys) As String
        ' Returns szInput after applying one key: Back drops the last character, Delete clears
        ' everything, modifier keys change nothing, and Enter adds a CRLF. A Nothing input is
        ' treated as empty.
        If IsNothing(szInput) Then
            szInput = ""
        End If

        ' Only the low byte, the key code, is matched, so Shift never changes which Case runs; it
        ' is tested separately where a key has two characters. Cases are tried in order, so a
        ' navigation key that equals one of the earlier keys is typed rather than ignored.
        Select Case (oKey And &HFF)
            Case Keys.Back
                If szInput.Length > 0 Then
                    ProcessInputKeyPresses = szInput.Substring(0, szInput.Length - 1)
                Else
                    ProcessInputKeyPresses = szInput
                End If
            Case Keys.Delete
                ProcessInputKeyPresses = ""
            Case Keys.Menu, Keys.Tab, Keys.Shift, Keys.ShiftKey, Keys.Capital, Keys.ControlKey, Keys.Apps, Keys.LWin, Keys.RWin, Keys.LMenu, Keys.LShiftKey, Keys.RMenu, Keys.RShiftKey, Keys.RControlKey, Keys.LControlKey
                'Do nothing
                ProcessInputKeyPresses = szInput
            Case Keys.Enter
                ProcessInputKeyPresses = (szInput & vbCrLf)
            Case Keys.OemCloseBrackets
                ' Each punctuation key appends its shifted character when the Shift bit is set and
                ' its plain character otherwise.
                If (oKey And Keys.Shift) <> 0 Then
                    ProcessInputKeyPresses = (szInput & Chr(125))
                Else
                    ProcessInputKeyPresses = (szInput & Chr(93))
                End If
            Case Keys.OemOpenBrackets
                If (oKey And Keys.Shift) <> 0 Then
                    ProcessInputKeyPresses = (szInput & Chr(123))
                Else
                    ProcessInputKeyPresses = (szInput & Chr(91))
                End If
            Case Keys.OemPipe
                If (oKey And Keys.Shift) <> 0 Then
                    ProcessInputKeyPresses = (szInput & Chr(124))
                Else
                    ProcessInputKeyPresses = (szInput & Chr(92))
                End If
            Case Keys.Space
                ProcessInputKeyPresses = (szInput & Chr(32))
            Case Keys.OemQuotes
                If (oKey And Keys.Shift) <> 0 Then
                    ProcessInputKeyPresses = (szInput & Chr(34))
                Else
                    ProcessInputKeyPresses = (szInput & Chr(39))
                End If
            Case Keys.OemMinus
                If (oKey And Keys.Shift) <> 0 Then
                    ProcessInputKeyPresses = (szInput & Chr(95))
                Else
                    ProcessInputKeyPresses = (szInput & Chr(45))
                End If
            Case Keys.Oemplus
                If (oKey And Keys.Shift) <> 0 Then
                    ProcessInputKeyPresses = (szInput & Chr(43))
                Else
                    ProcessInputKeyPresses = (szInput & Chr(61))
                End If
            Case Keys.OemPeriod
                If (oKey And Keys.Shift) <> 0 Then
                    ProcessInputKeyPresses = (szInput & Chr(62))
                Else
                    ProcessInputKeyPresses = (szInput & Chr(46))
                End If
            Case Keys.OemQuestion
                If (oKey And Keys.Shift) <> 0 Then
                    ProcessInputKeyPresses = (szInput & Chr(63))
                Else
                    ProcessInputKeyPresses = (szInput & Chr(47))
                End If
            Case Keys.Oemcomma
                If (oKey And Keys.Shift) <> 0 Then
                    ProcessInputKeyPresses = (szInput & Chr(60))
                Else
                    ProcessInputKeyPresses = (szInput & Chr(44))
                End If
            Case Keys.Oemtilde
                If (oKey And Keys.Shift) <> 0 Then
                    ProcessInputKeyPresses = (szInput & Chr(126))
                Else
                    ProcessInputKeyPresses = (szInput & Chr(96))
                End If
            Case Keys.OemSemicolon
                If (oKey And Keys.Shift) <> 0 Then
                    ProcessInputKeyPresses = (szInput & Chr(58))
                Else
                    ProcessInputKeyPresses = (szInput & Chr(59))
                End If

            ' Unshifted digits take the second character of the key's name, so Keys.D7, named
            ' "D7", appends 7. Control gives the name "D7, Control", which still yields 7.
            Case Keys.D0, Keys.D1, Keys.D2, Keys.D3, Keys.D4, Keys.D5, Keys.D6, Keys.D7, Keys.D8, Keys.D9
                'a case of the user typing in a number
                If (oKey And Keys.Shift) <> 0 Then
                    If (oKey And &HFF) = Keys.D0 Then
                        ProcessInputKeyPresses = (szInput & Chr(41))
                    ElseIf (oKey And &HFF) = Keys.D1 Then
                        ProcessInputKeyPresses = (szInput & Chr(33))
                    ElseIf (oKey And &HFF) = Keys.D2 Then
                        ProcessInputKeyPresses = (szInput & Chr(64))
                    ElseIf (oKey And &HFF) = Keys.D3 Then
                        ProcessInputKeyPresses = (szInput & Chr(35))
                    ElseIf (oKey And &HFF) = Keys.D4 Then
                        ProcessInputKeyPresses = (szInput & Chr(36))
                    ElseIf (oKey And &HFF) = Keys.D5 Then
                        ProcessInputKeyPresses = (szInput & Chr(37))
                    ElseIf (oKey And &HFF) = Keys.D6 Then
                        ProcessInputKeyPresses = (szInput & Chr(94))
                    ElseIf (oKey And &HFF) = Keys.D7 Then
                        ProcessInputKeyPresses = (szInput & Chr(38))
                    ElseIf (oKey And &HFF) = Keys.D8 Then
                        ProcessInputKeyPresses = (szInput & Chr(42))
                    ElseIf (oKey And &HFF) = Keys.D9 Then
                        ProcessInputKeyPresses = (szInput & Chr(40))
                    Else
                        ProcessInputKeyPresses = szInput
                    End If
                Else
                    'Works because they're all numbers
                    ProcessInputKeyPresses = (szInput & oKey.ToString().Substring(1, 1))
                End If

            ' This Case comes after the character cases, so it only catches navigation keys not
            ' already matched above.
            Case m_iLeftKey, m_iRightKey, m_iUpKey, m_iDownKey
                'Navigation keys add nothing to the text
                ProcessInputKeyPresses = (szInput)

            Case Else
                ' Letters rely on the Keys name: with Shift, the modifier is masked off and Keys.A
                ' appends A; without it, the name is lowercased to a.
                If (oKey And Keys.Shift) <> 0 Then
                    oKey = oKey And &HFF
                    ProcessInputKeyPresses = (szInput & oKey.ToString())
                Else
                    ProcessInputKeyPresses = (szInput & LCase(oKey.ToString()))
                End If
        End Select
    End Function

#End Region

#Region "Web Browser events"

    ''' <summary>
    ''' Clears any earlier field and keyboard, then sorts the clicked element. Text, password and
    ''' text-area fields are captured and can be edited through the on-screen keyboard; link
    ''' elements record their address; any other element turns link navigation off.
    ''' </summary>
    Private Function m_Doc_HTMLDocumentEvents2_Event_onclick(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean

        System.Diagnostics.Debug.WriteLine("mDoc.onClick:")

        'Hiding an onscreen keyboard if it exists while navigating text by click
        m_oInputElement = Nothing
        m_oTextArea = Nothing

        If Not IsNothing(m_oOnScreenKeyboard) Then

            m_oOnScreenKeyboard.Close()

        End If

        Dim bIsPasswordEntry As Boolean
        Dim anchor As mshtml.HTMLAnchorElementClass
        Dim szReturnValue As String

        ' Only elements whose type attribute is text, password or textarea are captured. Other
        ' inputs, such as buttons, fall through with nothing done.
        If TypeOf pEvtObj.srcElement Is mshtml.HTMLInputElementClass Or TypeOf pEvtObj.srcElement Is mshtml.HTMLTextAreaElementClass Then
            'If the type is just text, then get the string
            'The type "PASSWORD" is an input control too, but it is flagged for the on-screen keyboard
            If pEvtObj.srcElement.getAttribute("type", 0) = "text" Or pEvtObj.srcElement.getAttribute("type", 0) = "textarea" Or pEvtObj.srcElement.getAttribute("type", 0) = "password" Then
                If pEvtObj.srcElement.getAttribute("type", 0) = "text" Then
                    'Capture the web page's textbox and display the contents on the screen
                    m_oInputElement = CType(pEvtObj.srcElement, mshtml.HTMLInputElementClass)
                    ' An empty value leaves szReturnValue Nothing for the keyboard.
                    If m_oInputElement.value <> "" Then
                        szReturnValue = m_oInputElement.value
                    End If
                ElseIf pEvtObj.srcElement.getAttribute("type", 0) = "password" Then
                    m_oInputElement = CType(pEvtObj.srcElement, mshtml.HTMLInputElementClass)

                    If m_oInputElement.value <> "" Then
                        szReturnValue = m_oInputElement.value
                    End If
                    bIsPasswordEntry = True
                ElseIf pEvtObj.srcElement.getAttribute("type", 0) = "textarea" Then
                    m_oTextArea = CType(pEvtObj.srcElement, mshtml.HTMLTextAreaElementClass)
                    If m_oTextArea.value <> "" Then
                        szReturnValue = m_oTextArea.value
                    End If
                End If
                ' The keyboard spans the screen width across the bottom 272 pixels. GetFocus
                ' supplies the handle that has focus at the moment of the click, and the password
                ' flag comes from the element's type.
                If m_bUseOnscreenKeyboard Then
                    Try
                        m_oOnScreenKeyboard = New frmEntry
                        m_oOnScreenKeyboard.Left = m_oRectangle.Left
                        m_oOnScreenKeyboard.Width = m_oRectangle.Width
                        m_oOnScreenKeyboard.Height = 272
                        m_oOnScreenKeyboard.TopMost = m_bAlwaysOnTop

                        m_oOnScreenKeyboard.m_iDownKey = m_iDownKey
                        m_oOnScreenKeyboard.m_iEnterKey = m_iEnterKey
                        m_oOnScreenKeyboard.m_iLeftKey = m_iLeftKey
                        m_oOnScreenKeyboard.m_iRightKey = m_iRightKey
                        m_oOnScreenKeyboard.m_iUpKey = m_iUpKey

                        TopMost = m_bAlwaysOnTop
                        m_oOnScreenKeyboard.GetTextFromUser(szReturnValue, "", New Point(m_oRectangle.Left, m_oRectangle.Top + m_oRectangle.Height - 272), m_oRectangle.Width, txtURLEntry.Items, GetFocus(), bIsPasswordEntry)
                        TopMost = False
                    Catch
                        TopMost = False
                    End Try
                End If
                m_Doc.focus()
            End If

        Else

            Try
                ' getAttribute gives DBNull when the attribute is absent. The element is checked
                ' first and then its parent, which covers text or an image nested directly inside
                ' a link.
                If Not IsDBNull(pEvtObj.srcElement.getAttribute("href", 0)) Then
                    m_bLinkClicked = True
                    m_szLinkLocation = CType(pEvtObj.srcElement.getAttribute("href", 0), String)

                    If TypeOf pEvtObj.srcElement Is mshtml.HTMLAnchorElementClass Then
                        Try
                            ' The hash attribute minus its leading # names an in-page anchor, so
                            ' #top scrolls to the anchor named top. A link without a hash throws
                            ' here and is ignored.
                            anchor = CType(m_Doc.anchors.item(CType(pEvtObj.srcElement.getAttribute("hash", 0), String).Substring(1)), mshtml.HTMLAnchorElementClass)
                            anchor.scrollIntoView()
                        Catch
                        End Try

                    End If

                ElseIf Not IsDBNull(pEvtObj.srcElement.parentElement.getAttribute("href", 0)) Then

                    m_bLinkClicked = True
                    m_szLinkLocation = CType(pEvtObj.srcElement.parentElement.getAttribute("href", 0), String)
                Else
                    'Case element is not a link, so the hyperlink should be deactivated
                    'To do this, it should initialize link navigator and set the navigation boolean to false
                    Try
                        'Test to see if the hyperlink would end here
                        If TypeOf pEvtObj.srcElement Is mshtml.HTMLPhraseElementClass And TypeOf pEvtObj.srcElement.parentElement Is mshtml.HTMLFontElementClass And TypeOf pEvtObj.srcElement.parentElement.parentElement Is mshtml.HTMLAnchorElementClass Then
                            ' A phrase element inside a font element inside an anchor is still
                            ' treated as a link click, two levels up.
                            m_bLinkClicked = True
                            m_szLinkLocation = CType(pEvtObj.srcElement.parentElement.parentElement.getAttribute("href", 0), String)
                        Else
                            m_bNavigatingLinks = False
                            InitializeLinkNavigator()
                        End If
                    Catch ex As Exception
                        m_bNavigatingLinks = False
                        InitializeLinkNavigator()
                    End Try
                End If
            Catch ex As Exception

            End Try
        End If

    End Function

    Private Sub WebBrowser_BeforeNavigate2(ByVal sender As Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_BeforeNavigate2Event) Handles WebBrowser.BeforeNavigate
        'Hook off BEFORE the navigation so that the link can be rewritten if need be
        System.Diagnostics.Debug.WriteLine("BeforeNavigate")

        ' Every navigation, including ones the page itself starts, shows the wait cursor;
        ' DocumentComplete sets the default cursor back.
        WebBrowser.Cursor = Cursors.WaitCursor
        Me.Cursor = Cursors.WaitCursor

        ' While bStop is True, every navigation is cancelled before it starts.
        If bStop Then e.cancel = True
    End Sub

    Private Sub WebBrowser_NavigateComplete2(ByVal sender As Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_NavigateComplete2Event) Handles WebBrowser.NavigateComplete
        System.Diagnostics.Debug.WriteLine(CStr(e.uRL))
    End Sub

#End Region

#Region "Form control Events"
    ''' <summary>
    ''' Releasing the exit key while the toolbar has focus opens the same menu as pressing it
    ''' elsewhere.
    ''' </summary>
    Private Sub ToolBar1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ToolBar1.KeyUp
        If e.KeyCode = m_iExitKey Then
            HandleKeypress(m_iExitKey)
        End If
    End Sub

    ''' <summary>
    ''' Fires once: it closes the splash if it is still showing and then disables itself.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If Not IsNothing(mSplashForm) Then
            If mSplashForm.Visible = True Then
                mSplashForm.Close()
            End If
        End If
        Timer1.Enabled = False
    End Sub


    'This occurs when the mouse hovers over a link that has a built in text-string
    'Display this in another place on the screen
    'If the user doesn't move, then lose the popup string in a few seconds
    Private Sub WebBrowser_StatusTextChange(ByVal sender As Object, ByVal szStatus As String) Handles WebBrowser.StatusTextChanged
        ' Empty and Done status texts hide the popup; any other text is shown beside the cursor,
        ' and Timer2 hides it later. With the area 1024 wide from 0, a 200-wide popup and the
        ' cursor at x 900, 1100 passes the edge, so the popup starts at x 685, 20 pixels below the
        ' cursor.
        If szStatus <> "" And szStatus <> "Done" And m_bShowHoverLink Then
            Timer2.Enabled = True
            m_oHoverLink.m_szTextString = szStatus
            Dim iStartX As Integer
            Dim iStartY As Integer

            'x-position - keep the starting box within the navigable window
            If MousePosition.X + m_oHoverLink.Width > m_oRectangle.Left + m_oRectangle.Width Then
                iStartX = MousePosition.X - (m_oHoverLink.Width + 15)
                iStartY = MousePosition.Y + 20
                'Next the height to make sure it is within the height of the screen
            ElseIf MousePosition.Y + m_oHoverLink.Height > m_oRectangle.Height + m_oRectangle.Top Then
                ' The bottom edge is checked only when the right edge is fine, so a popup that
                ' would pass both goes left and below.
                iStartX = MousePosition.X
                iStartY = MousePosition.Y - (m_oHoverLink.Height + 15)
            Else
                iStartX = MousePosition.X
                iStartY = MousePosition.Y + 20
            End If

            m_oHoverLink.Location = New Point(iStartX, iStartY)
            If Not m_oHoverLink.Visible Then
                m_oHoverLink.Show()
            End If
            m_Doc.focus()
        Else
            m_oHoverLink.Hide()
        End If

    End Sub

    'Turns the popup link text to be invisible after a couple of seconds
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        If m_oHoverLink.Visible Then
            m_oHoverLink.Hide()
        End If
        Timer2.Enabled = False
    End Sub

    'This occurs when the timer has gone several seconds without a keypress being registered
    Private Sub timerKeyPress_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerKeyPress.Tick
        ' In hold mode each tick adds one step to the next press, so a key held for 600 ms at the
        ' 150 ms tick gains about four steps. In per-press mode the first tick means a pause, so
        ' acceleration returns to 1 and the timer stops.
        If m_bRepeatedKeypresses Then
            m_iAccelerationMax = m_iAccelerationMax + 1
        Else
            m_iAccelerationMax = 1
            timerKeyPress.Enabled = False
        End If
    End Sub

    'Called when there is a progress change regarding the progress of DOM webdocument loading
    Private Sub WebBrowser_ProgressChange(ByVal sender As Object, ByVal iProgress As Integer, ByVal iMaxProgress As Integer) Handles WebBrowser.ProgressChange
        Dim iPercentageComplete As Integer
        ' Math.Max avoids dividing by zero when the maximum is 0; 30 of 120 gives 25. The bar
        ' shows only while progress is above 0 and under 100 percent.
        iPercentageComplete = CType((iProgress / Math.Max(iMaxProgress, 1)) * 100, Integer)
        If iProgress > 0 Then
            If iPercentageComplete < 100 Then
                m_iProgress = iPercentageComplete
                pnlProgress.Show()
                pnlProgress.Invalidate()
            Else
                pnlProgress.Hide()
            End If
        Else
            pnlProgress.Hide()
        End If
    End Sub

    'Draws the progress bar based on the variable set in the WebBrowser_ProgressChange event handler
    Private Sub pnlProgress_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlProgress.Paint
        Dim iPercentLength As Integer
        Dim oSF As New StringFormat
        Dim oLayoutRectangle As System.Drawing.RectangleF

        Dim oFont As New Font("Arial Black", 12.0!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))

        ' The bar width is the percentage of the panel width: 25 percent of 400 is 100 pixels. A
        ' zero width or a zero-height panel hides the panel instead of painting it.
        iPercentLength = CType(m_iProgress / 100 * pnlProgress.Width, Integer)

        If iPercentLength > 0 And pnlProgress.Height > 0 Then
            Dim oBarRectangle As New Rectangle(0, 0, iPercentLength, pnlProgress.Height)
            e.Graphics.FillRectangle(New LinearGradientBrush(oBarRectangle, Color.White, Color.LimeGreen, LinearGradientMode.ForwardDiagonal), oBarRectangle)

            oSF.Alignment = StringAlignment.Center
            oSF.LineAlignment = StringAlignment.Center
            oLayoutRectangle = New System.Drawing.RectangleF(0, 0, pnlProgress.Width, pnlProgress.Height)

            e.Graphics.DrawString((CType(m_iProgress, String) & " %"), oFont, New SolidBrush(Color.DodgerBlue), oLayoutRectangle, oSF)
        Else
            pnlProgress.Hide()
        End If

    End Sub
#End Region

#Region "OnDocumentLoad eventhandlers"

    'Sub to handle all other events that are captured by the browser
    'These are the events regarding click, mousedown, keydown and errors
    Private Sub WebBrowser_WebBrowserElementEvent(ByVal sender As Object, ByVal e As mshtml.IHTMLEventObj) Handles WebBrowser.WebBrowserElementEvent
        Dim bReturnedValue As Boolean
        Try
            System.Diagnostics.Debug.WriteLine("WebBrowser event: " & e.type)
        Catch ex As Exception
        End Try

        ' Only click is acted upon; mousedown and key events are only logged.
        If e.type = "click" Then
            System.Diagnostics.Debug.WriteLine("WebBrowser click event: " & e.srcElement.toString)
            m_Doc_HTMLDocumentEvents2_Event_onclick(e)
        ElseIf e.type = "mousedown" Then
            System.Diagnostics.Debug.WriteLine("WebBrowser mousedown event: " & e.srcElement.toString)
        ElseIf e.type = "keydown" Or e.type = "keypress" Then
            System.Diagnostics.Debug.WriteLine("WebBrowser keydown event: " & e.srcElement.toString & ".  Handled: " & CType(bReturnedValue, String))
        ElseIf e.type = "error" Then
            'Action:  setting error "handled" to false stops the progress bar at 100% (complete)
            System.Diagnostics.Debug.WriteLine("Error occured and supposedly trapped")
            e.returnValue = False
        End If

    End Sub

    'Restores the focus to the document whenever the form is activated
    'in order to process keypresses
    Private Sub frmMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Nothing is focused before the first document has completed.
        If Not IsNothing(m_Doc) Then
            m_Doc.focus()
            System.Diagnostics.Debug.WriteLine("Form Activated")
        End If
    End Sub

#End Region

#Region "Gesture Capability"

    '// Windows messages
    Const WM_ACTIVATE As Int32 = 6
    ''' <summary>
    ''' Message numbers compared in PreFilterMessage's gesture and title-bar checks.
    ''' </summary>
    Const WM_RBUTTONDOWN As Int32 = &H204
    Const WM_MOUSEMOVE As Int32 = &H200
    Const WM_RBUTTONUP As Int32 = &H205
    ''' <summary>
    ''' Travel in pixels that a stroke must exceed on an axis before that axis counts.
    ''' </summary>
    Const DEFAULT_HYSTERESIS_PIXELS As Int32 = 8
    ' Variable to set/return Gesture Hysteresis
    Protected hysteresis As Int32 = DEFAULT_HYSTERESIS_PIXELS

    ''' <summary>
    ''' Bit flags of the gesture types that are acted upon. NoGesture stops PreFilterMessage from
    ''' collecting points at all.
    ''' </summary>
    Private m_gestureTypes As MouseGestureTypes = MouseGestureTypes.NoGesture
    ''' <summary>
    ''' True between a right-button press and its release; gesture holds the points seen in that
    ''' time.
    ''' </summary>
    Private checkingGesture As Boolean = False
    Private recordedGesture As MouseGestureTypes = MouseGestureTypes.NoGesture
    Private gesture As ArrayList = Nothing

    ''' <summary>
    ''' Starts a fresh point list with the press position, discarding any previous list.
    ''' </summary>
    Private Sub BeginMouseGesture()
        gesture = New ArrayList
        gesture.Add(Cursor.Position)
        checkingGesture = True
    End Sub

    Private Sub AddToMouseGesture()
        gesture.Add(Cursor.Position)
    End Sub

    ''' <summary>
    ''' Closes the stroke, classifies it and runs its action. True means the action handled it and
    ''' the release should be swallowed, and any exception leaves the result False.
    ''' </summary>
    Private Function EndMouseGesture() As Boolean
        Dim ShouldCancel As Boolean = False
        Dim n, x, y As Integer
        Dim first, last As Point
        Dim eastEvidence, westEvidence As Boolean
        Dim northEvidence, southEvidence As Boolean

        Try
            checkingGesture = False
            gesture.Add(Cursor.Position)
            first = gesture(0)
            last = gesture(gesture.Count - 1)

            ' x holds the horizontal travel and y the vertical, each measured as first minus last.
            ' A positive y means the pointer rose on screen (north), and a positive x means it
            ' moved left (west). A drag from (100,200) to (40,195) gives x = 60, so west, and y =
            ' 5, which stays under the 8-pixel threshold. The result is WestGesture, which goes
            ' back.
            x = first.X - last.X
            y = first.Y - last.Y
            If Math.Abs(y) > DEFAULT_HYSTERESIS_PIXELS Then
                northEvidence = y > 0
                southEvidence = Not northEvidence
            End If
            If Math.Abs(x) > DEFAULT_HYSTERESIS_PIXELS Then
                westEvidence = x > 0
                eastEvidence = Not westEvidence
            End If

            ' Both axes can count only when each travel exceeds 8, so neither divisor below is
            ' ever 0. A stroke whose longer travel is more than seven times the shorter one drops
            ' the shorter axis: 80 across and 10 up gives a ratio of 8, so it counts as purely
            ' horizontal.
            If (northEvidence Or southEvidence) And (eastEvidence Or westEvidence) Then
                ' Diagonal casting Detection
                If (Math.Abs(x) > Math.Abs(y)) Then
                    ' Cast is mostly Left/Right
                    If ((Math.Abs(x) / Math.Abs(y)) > 7) Then
                        northEvidence = False
                        southEvidence = False
                    End If
                Else
                    ' Cast is mostly NorthSouth
                    If ((Math.Abs(y) / Math.Abs(x)) > 7) Then
                        eastEvidence = False
                        westEvidence = False
                    End If
                End If
            End If

            recordedGesture = MouseGestureTypes.NoGesture
            ' With no net movement past the threshold, the recorded points are searched for one
            ' more than 8 pixels above where the stroke ended. An up-and-back-down stroke becomes
            ' NorthThenSouthGesture, which refreshes the page. The loop reuses y as its index, so
            ' y no longer holds the vertical travel after it.
            If eastEvidence = False And westEvidence = False And northEvidence = False And southEvidence = False Then
                n = last.Y
                For y = 0 To gesture.Count - 1
                    If gesture(y).y < n Then
                        n = gesture(y).y
                    End If
                Next

                If n < (last.Y - DEFAULT_HYSTERESIS_PIXELS) Then
                    recordedGesture = MouseGestureTypes.NorthThenSouthGesture
                End If
            End If

            ' Evidence on one axis gives a simple direction, and evidence on both gives a compound
            ' one from interpretCompoundGesture. These branches run only when some axis has
            ' evidence, which the up-and-down search above required to be absent, so that result
            ' is kept.
            If northEvidence Or southEvidence Then
                If eastEvidence Or westEvidence Then
                    recordedGesture = interpretCompoundGesture(first, last, northEvidence, southEvidence, eastEvidence, westEvidence)
                Else
                    If northEvidence Then
                        recordedGesture = MouseGestureTypes.NorthGesture
                    Else
                        recordedGesture = MouseGestureTypes.SouthGesture
                    End If
                End If
            Else
                If eastEvidence Or westEvidence Then
                    If (eastEvidence) Then
                        recordedGesture = MouseGestureTypes.EastGesture
                    Else
                        recordedGesture = MouseGestureTypes.WestGesture
                    End If
                End If
            End If

            If recordedGesture <> MouseGestureTypes.NoGesture Then
                ' The flags test means only enabled gesture types reach the handler.
                If (m_gestureTypes And recordedGesture) Then
                    ShouldCancel = HandleMouseGestures(New MouseGestureEventArgs(recordedGesture, first, last))

                    Debug.WriteLine("Mouse gestures event handled: " & CType(ShouldCancel, String))
                End If
            End If
        Catch
        End Try

        Return (ShouldCancel)
    End Function

    ''' <summary>
    ''' Only refresh (up then down), forward (east) and back (west) are acted upon. Any other type
    ''' returns False, so the right-button release goes through.
    ''' </summary>
    Private Function HandleMouseGestures(ByVal oGestures As MouseGestureEventArgs) As Boolean

        Select Case oGestures.GestureType
            Case MouseGestureTypes.NorthThenSouthGesture
                BrowserRefresh()
                HandleMouseGestures = True
                Debug.WriteLine("Browser Refresh")
            Case MouseGestureTypes.EastGesture
                WebBrowser.GoForward()
                HandleMouseGestures = True
                Debug.WriteLine("Go Forward")
            Case MouseGestureTypes.WestGesture
                WebBrowser.GoBack()
                HandleMouseGestures = True
                Debug.WriteLine("Go Back")
            Case Else
                HandleMouseGestures = False
        End Select

    End Function

    ''' <summary>
    ''' Takes the straight line from first to last and counts the points whose Y is greater than the
    ''' line's Y at their X, which are lower on screen, against the rest. The side with more points
    ''' decides which direction came first. When called from EndMouseGesture, first.X and last.X
    ''' differ by more than 8, so the division is defined.
    ''' </summary>
    Private Function interpretCompoundGesture(ByVal first As Point, ByVal last As Point, ByVal north As Boolean, ByVal south As Boolean, ByVal east As Boolean, ByVal west As Boolean) As MouseGestureTypes
        Dim YHigher As Integer = 0
        Dim YLower As Integer = 0
        Dim n As Point
        Dim chk As Integer

        interpretCompoundGesture = MouseGestureTypes.NoGesture

        Try
            For Each n In gesture
                ' With first (0, 100) and last (100, 0), the point (50, 20) gives chk = 50 * 100 /
                ' -100 + 100 = 50. Its Y of 20 is not greater than 50, so it counts toward YLower,
                ' which favours NorthThenEast.
                chk = CInt(((((n.X - first.X) * (first.Y - last.Y)) / (first.X - last.X)) + first.Y))

                If (n.Y > chk) Then
                    YHigher += 1
                Else
                    YLower += 1
                End If
            Next

            ' For north with east, more points below the line mean the stroke went east first. For
            ' north with west, more points below the line give NoGesture.
            If north Then
                If east Then
                    If YHigher > YLower Then
                        interpretCompoundGesture = MouseGestureTypes.EastThenNorthGesture
                    Else
                        interpretCompoundGesture = MouseGestureTypes.NorthThenEastGesture
                    End If
                ElseIf south Then
                    interpretCompoundGesture = MouseGestureTypes.NorthThenSouthGesture
                Else
                    If YHigher > YLower Then
                        interpretCompoundGesture = MouseGestureTypes.NoGesture
                    Else
                        interpretCompoundGesture = MouseGestureTypes.NorthThenWestGesture
                    End If
                End If
            ElseIf south Then
                If east Then
                    If YHigher > YLower Then
                        interpretCompoundGesture = MouseGestureTypes.SouthThenEastGesture
                    Else
                        interpretCompoundGesture = MouseGestureTypes.EastThenSouthGesture
                    End If
                Else
                    If YHigher > YLower Then
                        interpretCompoundGesture = MouseGestureTypes.SouthThenWestGesture
                    Else
                        interpretCompoundGesture = MouseGestureTypes.WestThenSouthGesture
                    End If
                End If
            End If
        Catch
        End Try
    End Function

#End Region

    'The sub which is called when the form needs to repaint its bar at the top
    'Also used to repaint the titlebar
    Private Sub XLabel1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles XLabel1.Paint
        ' Paints the whole label itself: a white-to-blue diagonal gradient and the text centred,
        ' trimmed with an ellipsis when too long. The loading paths call Invalidate after changing
        ' Text so that this handler runs.
        Dim oStringFormat As New StringFormat

        oStringFormat.LineAlignment = StringAlignment.Center
        oStringFormat.Alignment = StringAlignment.Center
        oStringFormat.Trimming = StringTrimming.EllipsisCharacter
        e.Graphics.TextRenderingHint = TextRenderingHint.AntiAlias
        e.Graphics.FillRectangle(New LinearGradientBrush(New Rectangle(0, 0, XLabel1.Width, XLabel1.Height), Color.White, Color.Blue, LinearGradientMode.ForwardDiagonal), New Rectangle(0, 0, XLabel1.Width, XLabel1.Height))
        e.Graphics.DrawString(XLabel1.Text, XLabel1.Font, New SolidBrush(Color.Black), New RectangleF(0, 0, XLabel1.Width, XLabel1.Height), oStringFormat)

    End Sub

End Class
