Imports System.Collections
Imports System.Linq
Imports System.Reflection
Imports Microsoft.Win32

''' <summary>
''' syreDor's frmMain started as the program starts it: the command line set through Mono's runtime,
''' settings.xml and RSSFeeds.xml beside the build (put back after each test), the keys from
''' ../zaldeTo.cfg, local pages. A shown browser loads from the message loop, so tests pump it; the
''' popups (menus, keyboard, settings, dialog) are answered by a timer on this thread. The
''' favourites folder is the working folder (Mono names none).
''' </summary>
Public Class SyreDorTests
    Implements IDisposable

    ''' <summary>
    ''' Folder of the built syreDor assembly; settings.xml, RSSFeeds.xml, rsstrial.htm and the icon
    ''' are read and written here, and zaldeTo.cfg is looked for in its parent folder.
    ''' </summary>
    Private Shared ReadOnly Dir As String = Path.GetDirectoryName(GetType(syreDor.frmMain).Assembly.Location)
    ''' <summary>
    ''' Original bytes of settings.xml and RSSFeeds.xml, taken before each test so that Dispose can
    ''' write them back even after a test rewrites them.
    ''' </summary>
    Private ReadOnly m_Saved As New Dictionary(Of String, Byte())
    ''' <summary>
    ''' Every form started through Start; StartForm adds to this list, and Dispose removes and
    ''' disposes each one.
    ''' </summary>
    Private ReadOnly m_Forms As New List(Of Form)
    ''' <summary>
    ''' A random folder under the temp path that holds the pages written for one test; Dispose
    ''' deletes it with all its contents.
    ''' </summary>
    Private ReadOnly m_Pages As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    ' Mono keeps the registry stores it found at its first use: both move to a temporary folder.
    Shared Sub New()
        ' A random folder for this run, so registry writes such as the Start Page set in the first
        ' test never reach a real store.
        Dim szStore As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", szStore)
        Dim oHandler As Type = GetType(Registry).Assembly.GetType("Microsoft.Win32.KeyHandler")
        Dim s As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static
        ' The user store is put under a ".mono/registry" folder inside the temporary folder, and
        ' the machine store is the folder itself.
        oHandler.GetField("user_store", s).SetValue(Nothing, Path.Combine(szStore, ".mono/registry"))
        oHandler.GetField("machine_store", s).SetValue(Nothing, szStore)
        ' Both handler caches are emptied so that keys opened before this point are made again
        ' under the new stores, not reused from the old ones.
        CType(oHandler.GetField("key_to_handler", s).GetValue(Nothing), Hashtable).Clear()
        CType(oHandler.GetField("dir_to_handler", s).GetValue(Nothing), Hashtable).Clear()
    End Sub

    Public Sub New()
        ' The pages folder has to exist before Page writes into it.
        Directory.CreateDirectory(m_Pages)
        For Each szFile As String In New String() {"settings.xml", "RSSFeeds.xml"}
            ' ReadAllBytes throws if either file is missing beside the build, so every test needs
            ' both files present.
            m_Saved(szFile) = File.ReadAllBytes(Path.Combine(Dir, szFile))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f As Form In m_Forms
            ' Each started form is taken out of the application's message filters before it is
            ' disposed, so later messages do not reach a dead form.
            Application.RemoveMessageFilter(CType(f, IMessageFilter))
            f.Dispose()
        Next
        For Each oSaved As KeyValuePair(Of String, Byte()) In m_Saved
            ' Restores the saved bytes, which undoes feeds or settings that a test added or
            ' replaced.
            File.WriteAllBytes(Path.Combine(Dir, oSaved.Key), oSaved.Value)
        Next
        ' Recursive delete, which also removes subfolders and .url files made by the menu test.
        Directory.Delete(m_Pages, True)
    End Sub

    ''' <summary>
    ''' Writes a minimal HTML page named after its title and returns its full path; the path goes
    ''' into /url= or Navigate, and Title waits for the same title.
    ''' </summary>
    Private Function Page(ByVal szTitle As String, Optional ByVal szBody As String = "") As String
        ' The title is also the file name, so two pages with the same title share one file and the
        ' later one wins.
        Dim szPath As String = Path.Combine(m_Pages, szTitle & ".html")
        File.WriteAllText(szPath, "<html><head><title>" & szTitle & "</title></head><body>" & szBody & "</body></html>")
        Return szPath
    End Function

    Private Function Start(ByVal szCommand As String) As Form
        ' The string given is the whole command line, with the program name first; an empty
        ' szCommand leaves only "syreDor.exe ", which makes the form fall back to the Start Page.
        Return StartForm(Of syreDor.frmMain)("syreDor.exe " & szCommand, m_Forms)
    End Function

    Private Shared Function Doc(ByVal f As Form) As mshtml.HTMLDocument
        ' The document the form keeps for its current page; Title and the DOM clicks read it
        ' through here.
        Return CType(Field(f, "m_Doc"), mshtml.HTMLDocument)
    End Function

    ' The title of the page shown once it is szTitle, or after 3 s.
    Private Shared Function Title(ByVal f As Form, ByVal szTitle As String) As String
        ' Pumps messages until the document exists and carries the wanted title, or until 3000 ms
        ' pass; a caller that asserts on the result then sees the wrong title on a timeout.
        Pump(3000, Function() Doc(f) IsNot Nothing AndAlso Doc(f).title = szTitle)
        Return Doc(f).title
    End Function

    ' A remote key, as the message filter hands it on.
    Private Shared Function Press(ByVal f As Form, ByVal key As Keys) As Boolean
        ' The return value tells whether the form took the key: True when handled there, False
        ' when the key is left for the page, as in the keyboard test.
        Return CBool(Run(f, "ProcessCommandKey", New Message(), key))
    End Function

    Private Shared Function Scroll(ByVal f As Form) As Point
        ' The scroll position held by the inner browser control, read through two levels of
        ' fields; its Y is what the scrolling asserts check.
        Return CType(Field(Field(Field(f, "_WebBrowser"), "webMain"), "scroll"), Point)
    End Function

    Private Shared Function Rows(ByVal oMenu As Form) As List(Of String)
        Dim szRows As New List(Of String)
        ' Each list row is a string array; Rows keeps only element 0, the text the user sees.
        For Each oRow As String() In CType(Field(oMenu, "_lstList"), CoolListbox.CoolListbox.CoolListBox).Items
            szRows.Add(oRow(0))
        Next
        Return szRows
    End Function

    ' Chooses the row of the popup list whose text is szRow.
    Private Shared Function Pick(ByVal szRow As String) As Action(Of Form)
        ' Returns the answer without running it; Answer calls it on the popup it finds, so Pick
        ' can be queued ahead of time.
        Return Sub(oMenu)
                   ' IndexOf gives -1 if no row has that text, so a misspelt row selects nothing.
                   CType(Field(oMenu, "_lstList"), CoolListbox.CoolListbox.CoolListBox).SelectedIndex = Rows(oMenu).IndexOf(szRow)
                   ' Raising the click handler after setting SelectedIndex is what makes the popup
                   ' act on the chosen row.
                   Run(oMenu, "lstList_ItemClicked", oMenu, EventArgs.Empty)
               End Sub
    End Function

    ' The popup menu (menu key) and its item szItem, then the answers of what it opens.
    Private Shared Sub Menu(ByVal f As Form, ByVal szItem As String, ByVal ParamArray answers As Action(Of Form)())
        ' The menu choice goes first, so any later answers reach the forms that choice opens, in
        ' order.
        Dim oAll As New List(Of Action(Of Form)) From {Pick(szItem)}
        oAll.AddRange(answers)
        ' Keys.Back is the key that opens the popup menu; Answer presses it and then deals with
        ' each popup in turn.
        Answer(Sub() Press(f, Keys.Back), oAll.ToArray())
    End Sub

    Private Function LongPage(ByVal szTitle As String) As String
        ' 300 paragraphs make the page taller than the screen so it can scroll, and the text box
        ' gives an input field.
        Return Page(szTitle, String.Concat(Enumerable.Repeat("<p>line of text</p>", 300)) & "<input type='text' value='hi'>")
    End Function

    <Fact>
    Public Sub StartFillsTheScreenOpensTheUrlOrTheStartPageAndClosesTheSplash()
        Dim f As Form = Start("/url=" & Page("Given"))
        ' The main form covers the whole primary screen.
        Assert.Equal(Screen.PrimaryScreen.Bounds, f.Bounds)
        Assert.Equal("Given", Title(f, "Given"))
        Pump(200)
        ' After a short pump the label shows the page title.
        Assert.Equal("Given", CType(Field(f, "_XLabel1"), Control).Text)
        Assert.False(CType(Field(f, "mSplashForm"), Form).Visible)
        ' Progress without a maximum, as at the start or end of a load, hides the bar.
        Run(f, "WebBrowser_ProgressChange", f, 30, 120)
        ' A maximum of 0 means no known total, and the bar is hidden even right after a load at 30
        ' of 120.
        Run(f, "WebBrowser_ProgressChange", f, 0, 0)
        Assert.False(CType(Field(f, "_pnlProgress"), Control).Visible)

        Using k As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Internet Explorer\Main")
            ' This key is read from the temporary registry set up in the shared constructor.
            k.SetValue("Start Page", Page("Home"))
        End Using
        ' With no /url= given, the form opens the Start Page from the registry.
        Assert.Equal("Home", Title(Start(""), "Home"))
    End Sub

    <Fact>
    Public Sub RemoteKeysScrollGoBackForwardRefreshAndClose()
        Dim f As Form = Start("/url=" & Page("One"))
        Title(f, "One")
        ' The second load makes a history with One before Two, which R and F then walk through.
        CType(Field(f, "_WebBrowser"), RenbeTra.WebBrowser).Navigate(LongPage("Two"), False)
        Title(f, "Two")
        Press(f, Keys.Down)
        Press(f, Keys.Down)
        Press(f, Keys.Up)
        ' Down, Down, Up leaves one step, and Y = 30 shows that each arrow step moves 30 pixels.
        Assert.Equal(30, Scroll(f).Y)
        Press(f, Keys.PageDown)
        ' Page Down moves by the form's height: 30 + f.Height.
        Assert.Equal(30 + f.Height, Scroll(f).Y)
        Press(f, Keys.PageUp)
        Assert.Equal(30, Scroll(f).Y)
        ' R goes back to One and F goes forward to Two.
        Press(f, Keys.R)
        Assert.Equal("One", Title(f, "One"))
        Press(f, Keys.F)
        Assert.Equal("Two", Title(f, "Two"))
        Dim iLoads As Integer = CInt(Field(f, "mCount"))
        ' Space reloads the page: the load count mCount rises by exactly one and the title stays
        ' Two.
        Assert.True(Press(f, Keys.Space))
        Pump(3000, Function() CInt(Field(f, "mCount")) > iLoads)
        Assert.Equal(iLoads + 1, Field(f, "mCount"))
        Assert.Equal("Two", Doc(f).title)
        ' F12 closes and disposes the main form.
        Press(f, Keys.F12)
        Assert.True(f.IsDisposed)
    End Sub

    <Fact>
    Public Sub PopupMenuTogglesLinkModeCancelsAndExits()
        Dim f As Form = Start("/url=" & Page("One"))
        Title(f, "One")
        Menu(f, "Navigate links on page")
        ' Choosing the item turns link mode on, and the form is still enabled once the menu
        ' closes.
        Assert.True(CBool(Field(f, "m_bNavigatingLinks")))
        Assert.True(f.Enabled)
        Menu(f, "Cancel")
        ' Cancel closes the menu and leaves link mode as it was.
        Assert.True(CBool(Field(f, "m_bNavigatingLinks")))
        ' When link mode is on, the menu offers this item to turn it off.
        Menu(f, "Turn OFF link navigation")
        Assert.False(CBool(Field(f, "m_bNavigatingLinks")))
        Menu(f, "Exit simpleBrowser")
        Assert.True(f.IsDisposed)
    End Sub

    <Fact>
    Public Sub BrowsingFavouritesOpensAShortcutInASubfolderOrAFeedThroughTheStylesheet()
        ' The favourites are read from the working folder, so a randomly named subfolder there
        ' keeps the test apart from other content.
        Dim szFolder As String = Path.Combine(Directory.GetCurrentDirectory(), "Favs" & Path.GetRandomFileName())
        Directory.CreateDirectory(szFolder)
        File.WriteAllText(Path.Combine(szFolder, "Saved.url"), "[InternetShortcut]" & vbCrLf & "URL=" & Page("Saved") & vbCrLf)
        Dim szFeed As String = Path.Combine(m_Pages, "feed.xml")
        File.WriteAllText(szFeed, "<rss><channel><title>News</title><item><title>Story one</title><link>x.html</link><description>Told</description></item></channel></rss>")
        ' RSSFeeds.xml now holds one local feed, which shows up as a row before Cancel; Dispose
        ' restores the file.
        File.WriteAllText(Path.Combine(Dir, "RSSFeeds.xml"), "<RSSFeeds><RSSFeed name=""Local news"">" & szFeed & "</RSSFeed></RSSFeeds>")
        Try
            Dim f As Form = Start("/url=" & Page("One"))
            Title(f, "One")
            Dim szSeen As New List(Of String)
            ' The first answer records the rows and then opens the subfolder, and the second
            ' answer picks the shortcut inside it.
            Menu(f, "Browse Favorites", Sub(m)
                                            szSeen = Rows(m)
                                            Pick(Path.GetFileName(szFolder))(m)
                                        End Sub, Pick("Saved"))
            ' The feed rows come after the folders and files, and Cancel is always the last row.
            Assert.Equal("Local news", szSeen(szSeen.Count - 2))
            Assert.Equal("Cancel", szSeen(szSeen.Count - 1))
            Assert.Equal("Saved", Title(f, "Saved"))
            Assert.True(f.Enabled)

            Menu(f, "Browse Favorites", Pick("Local news"))
            ' The feed is shown as a page titled with the channel's title and holds the items'
            ' text.
            Assert.Equal("News", Title(f, "News"))
            Assert.Contains("Story one", CType(Field(f, "_WebBrowser"), RenbeTra.WebBrowser).Text)
        Finally
            Directory.Delete(szFolder, True)
        End Try
    End Sub

    <Fact>
    Public Sub AnAddressTypedOnTheKeyboardOpensAndIsRememberedOnce()
        Dim f As Form = Start("/url=" & Page("One"))
        Title(f, "One")
        Dim szAddress As String = Page("Typed")
        Dim oEntry As Form = Nothing
        For i As Integer = 1 To 2
            ' The address is typed twice by setting the entry label directly; each time the page
            ' opens.
            Menu(f, "Enter a URL: ", Sub(e)
                                         oEntry = e
                                         CType(Field(e, "_lblEntry"), Label).Text = szAddress
                                     End Sub)
            Assert.Equal("Typed", Title(f, "Typed"))
        Next
        Assert.True(f.Enabled)
        ' The entry popup sits 272 pixels above the bottom edge of the main form.
        Assert.Equal(f.Bounds.Bottom - 272, oEntry.Top)
        ' After two entries of the same address, the combo box holds it once.
        Assert.Equal(New Object() {szAddress}, CType(Field(f, "_txtURLEntry"), ComboBox).Items.Cast(Of Object)().ToArray())
    End Sub

    <Fact>
    Public Sub AddingFavouritesKeepsAnXmlPageAsAFeedAndOtherPagesAsShortcuts()
        Dim szFeed As String = Path.Combine(m_Pages, "feed.xml")
        File.WriteAllText(szFeed, "<rss><channel><title>News</title></channel></rss>")
        Dim f As Form = Start("/url=" & szFeed)
        ' An RSS file loaded directly is shown as an XML document, and that makes Add save it as a
        ' feed.
        Pump(3000, Function() Doc(f) IsNot Nothing AndAlso Doc(f).mimeType = "XML Document")
        Menu(f, "Add current page to Internet Favorites")
        Dim oFeeds As New Xml.XmlDocument
        oFeeds.Load(Path.Combine(Dir, "RSSFeeds.xml"))
        ' The feed is added as the last RSSFeed entry, in its absolute file URI form.
        Assert.Equal(New Uri(szFeed).AbsoluteUri, oFeeds.SelectSingleNode("RSSFeeds/RSSFeed[last()]").InnerText)
        CType(Field(f, "_WebBrowser"), RenbeTra.WebBrowser).Navigate(New Uri(szFeed).AbsoluteUri & "?a=1&b=2", False)
        ' Query text with & has to survive the XML writing; it is checked after it comes back from
        ' the file.
        Pump(3000, Function() Doc(f).url.EndsWith("&b=2"))
        Menu(f, "Add current page to Internet Favorites")
        oFeeds.Load(Path.Combine(Dir, "RSSFeeds.xml"))
        Assert.Equal(New Uri(szFeed).AbsoluteUri & "?a=1&b=2", oFeeds.SelectSingleNode("RSSFeeds/RSSFeed[last()]").InnerText)
        ' Settings are read again, as after Change settings; the page written for the feed fetches its address.
        Run(f, "InitializeSettings")
        Menu(f, "Browse Favorites", Pick(New Uri(szFeed).AbsoluteUri & "?a=1&b=2"))
        ' The page written for the feed has the full address, query included, followed by a
        ' closing quote.
        Assert.Contains("?a=1&b=2'", File.ReadAllText(Path.Combine(Dir, "rsstrial.htm")))

        Dim szName As String = "Kept" & Path.GetRandomFileName()
        CType(Field(f, "_WebBrowser"), RenbeTra.WebBrowser).Navigate(Page(szName), False)
        Title(f, szName)
        Menu(f, "Add current page to Internet Favorites")
        Try
            ' A normal page is saved as a .url shortcut in the working folder, named by its title,
            ' and its URL value is the document's address.
            Assert.Equal(Doc(f).url, New syreDor.Org.Mentalis.Files.IniReader(szName & ".url").ReadString("InternetShortcut", "URL"))
        Finally
            ' The shortcut is removed here, since the working folder is not the pages folder that
            ' Dispose deletes.
            File.Delete(szName & ".url")
        End Try
    End Sub

    <Fact>
    Public Sub LinkModeMovesThePointerAndTheRingByTheSetAmount()
        Dim f As Form = Start("/url=" & Page("One", "<a href='x.html'>x</a>"))
        Title(f, "One")
        ' A fixed start point for the pointer, so the moves below can be checked as exact numbers.
        Cursor.Position = New Point(100, 100)
        ' Escape turns on link mode and shows the highlight ring.
        Press(f, Keys.Escape)
        Dim oRing As Form = CType(Field(f, "m_oSelectedHighlight"), Form)
        Assert.True(oRing.Visible)
        Press(f, Keys.Right)
        Press(f, Keys.Down)
        ' One Right and one Down from (100,100) give (107,107), so each link-mode step moves 7
        ' pixels.
        Assert.Equal(New Point(107, 107), Cursor.Position)
        ' The ring's centre follows the pointer's x value.
        Assert.Equal(107, oRing.Left + oRing.Width \ 2)
        ' A second Escape turns link mode off and hides the ring again.
        Press(f, Keys.Escape)
        Assert.False(CBool(Field(f, "m_bNavigatingLinks")))
        Assert.False(CType(Field(f, "m_oSelectedHighlight"), Form).Visible)
    End Sub

    <Fact>
    Public Sub SettingsShowTheCurrentValuesAndOkWritesThemAndTheyTakeEffect()
        Dim f As Form = Start("/url=" & Page("One"))
        Title(f, "One")
        Dim oBar As Control = CType(Field(f, "_XLabel1"), Control)
        Dim szShown As String = ""
        Dim oChange As Action(Of Form) = Sub(s)
                                             For Each c As Control In s.Controls
                                                 If c.Text = "Window scroll speed, up/down/left/right" Then
                                                     ' The item after the one selected reads "30", the
                                                     ' scroll amount shown; moving the selection 5 items
                                                     ' further is what changes it.
                                                     szShown = CStr(CType(c, SettingsForm.haMediaComboBox).Items(CType(c, SettingsForm.haMediaComboBox).SelectedIndex + 1))
                                                     CType(c, SettingsForm.haMediaComboBox).SelectedIndex += 5
                                                 ElseIf c.Text = "Auto-Hide the TitleBar?" Then
                                                     CType(c, SettingsForm.haMediaCheckbox).Checked = True
                                                 End If
                                             Next
                                         End Sub
        Menu(f, "Change settings", Sub(s)
                                       oChange(s)
                                       ' Cancel discards the changes: the title bar stays visible.
                                       Run(s, "btnCancel_ItemClicked", s, "")
                                   End Sub)
        Assert.Equal("30", szShown)
        Assert.True(oBar.Visible)
        Menu(f, "Change settings", Sub(s)
                                       oChange(s)
                                       Run(s, "btnOK_ItemClicked", s, "")
                                   End Sub)
        ' OK applies at once, so the title bar is now hidden, and the scroll amount 35 also goes
        ' to settings.xml.
        Assert.False(oBar.Visible)
        Assert.Equal(35, Field(f, "m_iScrollAmount"))
        Dim oSettings As New Xml.XmlDocument
        oSettings.Load(Path.Combine(Dir, "settings.xml"))
        Assert.Equal("35", oSettings.SelectSingleNode("Configuration/ScrollAmount").InnerText)
        Assert.Equal("True", oSettings.SelectSingleNode("Configuration/HideTitleBar").InnerText)
        ' Keys left alone are written out as they were, with Back kept as REW.
        Assert.Equal("REW", oSettings.SelectSingleNode("Configuration/Keys/Back").InnerText)
    End Sub

    <Fact>
    Public Sub PopupWindowsAreOfferedAndOpenOnlyWhenChosen()
        Dim f As Form = Start("/url=" & Page("One", "<a id='pop' href='" & Page("Popped") & "' target='_blank'>pop</a>"))
        Title(f, "One")
        Dim szAsked As String = ""
        Dim oPop As mshtml.HTMLElement = CType(Doc(f).all.item("pop"), mshtml.HTMLElement)
        ' Right then Enter in the dialog declines the new window, so the page stays One.
        Answer(Sub() oPop.click(), Sub(d)
                                       szAsked = CType(Field(d, "_lblUserText"), Label).Text
                                       Run(d, "ProcessDialogKey", Keys.Right)
                                       Run(d, "ProcessDialogKey", Keys.Enter)
                                   End Sub)
        Assert.StartsWith("This link is trying to open in another window.", szAsked)
        ' Counted after the first dialog is gone, so the equal count later shows that accepting
        ' opened no extra form.
        Dim iForms As Integer = Application.OpenForms.Count
        Pump(300)
        Assert.Equal("One", Doc(f).title)
        ' Enter alone accepts, and the link then opens in the same main form.
        Answer(Sub() oPop.click(), Sub(d) Run(d, "ProcessDialogKey", Keys.Enter))
        Assert.Equal("Popped", Title(f, "Popped"))
        Assert.Equal(iForms, Application.OpenForms.Count)
    End Sub

    <Fact>
    Public Sub ClickingATextFieldMakesAKeyboardAndPassesKeysToThePage()
        Dim f As Form = Start("/url=" & Page("One", "<input id='q' value='hi'> <b id='t'>text</b>"))
        Title(f, "One")
        CType(Doc(f).all.item("q"), mshtml.HTMLElement).click()
        ' The keyboard is made and placed; GetFocus (user32), which would hand it the field, can't run here.
        Assert.NotNull(Field(f, "m_oOnScreenKeyboard"))
        ' Clicking the text field records it as the input element, which here holds value "hi".
        Assert.Equal("hi", CType(Field(f, "m_oInputElement"), mshtml.HTMLInputElementClass).value)
        ' While a field is taken, Down returns False and goes on to the page instead of scrolling.
        Assert.False(Press(f, Keys.Down))
        CType(Doc(f).all.item("t"), mshtml.HTMLElement).click()
        ' Clicking plain text clears the input element, and Down is once more handled by the form.
        Assert.Null(Field(f, "m_oInputElement"))
        Assert.True(Press(f, Keys.Down))
    End Sub

    <Fact>
    Public Sub HoverLinkWheelTitleBarAndToolbar()
        Dim f As Form = Start("/url=" & LongPage("Long"))
        Title(f, "Long")
        ' The pointer over the page's first words, then over nothing.
        Dim oIE As Control = CType(Field(CType(Field(f, "_WebBrowser"), Control), "webMain"), Control)
        Dim oHover As Form = CType(Field(f, "m_oHoverLink"), Form)
        CType(Doc(f).body, mshtml.HTMLElement).innerHTML = "<a href='there.html'>link</a>"
        ' The pointer at (5,5) is over the link put first in the body, so the hover popup shows
        ' its full address.
        Run(oIE, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 5, 5, 0))
        Assert.True(oHover.Visible)
        Assert.EndsWith("/there.html", CStr(CallByName(oHover, "m_szTextString", CallType.Get)))
        ' At (500,300) there is nothing under the pointer, and the popup hides.
        Run(oIE, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 500, 300, 0))
        Assert.False(oHover.Visible)

        Dim oWheel As Message = Message.Create(f.Handle, 522, New IntPtr(-7864320), IntPtr.Zero)
        CType(Doc(f).body, mshtml.HTMLElement).innerHTML = String.Concat(Enumerable.Repeat("<p>line</p>", 300))
        ' The message is handed to the form's message filter directly; two moves one way and one
        ' move back leave Y at 30.
        CType(f, IMessageFilter).PreFilterMessage(oWheel)
        CType(f, IMessageFilter).PreFilterMessage(oWheel)
        oWheel.WParam = New IntPtr(7864320)
        CType(f, IMessageFilter).PreFilterMessage(oWheel)
        Assert.Equal(30, Scroll(f).Y)

        Dim oBar As ToolBar = CType(Field(f, "_ToolBar1"), ToolBar)
        ' A click 5 pixels below the form's top edge falls in the title area and toggles the
        ' toolbar.
        Cursor.Position = New Point(f.Left + 50, f.Top + 5)
        Run(f, "frmMain_Click", f, EventArgs.Empty)
        Assert.True(oBar.Visible)
        CType(Field(f, "_WebBrowser"), RenbeTra.WebBrowser).Navigate(Page("Next"), False)
        Title(f, "Next")
        ' The toolbar's Back button goes back from Next to Long, the same as the R key.
        Run(f, "ToolBar1_ButtonClick", oBar, New ToolBarButtonClickEventArgs(CType(Field(f, "_btnBack"), ToolBarButton)))
        Assert.Equal("Long", Title(f, "Long"))
        ' A second click in the same place hides the toolbar again.
        Run(f, "frmMain_Click", f, EventArgs.Empty)
        Assert.False(oBar.Visible)
    End Sub

    <Fact>
    Public Sub RightDragWestGoesBackAndEastForward()
        Dim f As Form = Start("/url=" & Page("One"))
        Title(f, "One")
        CType(Field(f, "_WebBrowser"), RenbeTra.WebBrowser).Navigate(Page("Two"), False)
        Title(f, "Two")
        ' Each stroke is a sideways offset and the title expected after it: 80 left goes back, 80
        ' right goes forward, and 5 is too short to count.
        For Each oStroke As Object() In New Object()() {New Object() {-80, "One"}, New Object() {80, "Two"}, New Object() {5, "Two"}}
            Cursor.Position = New Point(300, 200)
            Run(f, "BeginMouseGesture")
            Cursor.Position = New Point(300 + CInt(oStroke(0)), 203)
            ' A gesture counts only when the sideways move is more than 8 pixels, so 5 returns
            ' False; the 3-pixel vertical drift does not matter.
            Assert.Equal(Math.Abs(CInt(oStroke(0))) > 8, Run(f, "EndMouseGesture"))
            Assert.Equal(oStroke(1), Title(f, CStr(oStroke(1))))
        Next
    End Sub

    <Fact>
    Public Sub OldProgramSettingsDialogReturnsItsValuesOnOkOnly()
        Dim iScroll As Integer = 30, iMouse As Integer = 7, iZoom As Integer = 3
        Dim oOld As New syreDor.frmSettings
        ' Cancel returns False and leaves the ByRef values untouched even though the box was set
        ' to 9.
        Answer(Sub() Assert.False(oOld.GetProgramSettings(iScroll, iMouse, iZoom)), Sub(s)
                                                                                        CType(Field(s, "_numMouseMovement"), NumericUpDown).Value = 9
                                                                                        CType(Field(s, "_btnCancel"), Button).PerformClick()
                                                                                    End Sub)
        Assert.Equal(7, iMouse)
        Answer(Sub() Assert.True(oOld.GetProgramSettings(iScroll, iMouse, iZoom)), Sub(s)
                                                                                       CType(Field(s, "_numMouseMovement"), NumericUpDown).Value = 9
                                                                                       CType(Field(s, "_btnOK"), Button).PerformClick()
                                                                                   End Sub)
        ' OK returns True and writes back the new mouse value 9, while the unchanged 30 and 3 come
        ' back as they went in.
        Assert.Equal(New Integer() {30, 9, 3}, New Integer() {iScroll, iMouse, iZoom})
        oOld.Dispose()
    End Sub

    <Fact>
    Public Sub RemoteKeysComeFromZaldeToCfgByTheButtonNamesElseTheDefaults()
        ' zaldeTo.cfg sits in the parent folder of the build folder.
        Dim szConfig As String = Path.Combine(Path.GetDirectoryName(Dir), "zaldeTo.cfg")
        Dim szNames As String() = {"m_iBackKey", "m_iForwardKey", "m_iRefreshKey", "m_iExitKey", "m_iCloseKey", "m_iToggleNavigationKey", "m_iScrollUp"}
        Dim f As Form = Start("")
        ' These are the key codes read when zaldeTo.cfg is present.
        Assert.Equal(New Integer() {82, 70, 32, 8, 123, 27, 33}, szNames.Select(Function(s) CInt(Field(f, s))).ToArray())
        ' With the file moved away, the form falls back to its defaults; the first, second and
        ' fifth values differ from those read from the file.
        File.Move(szConfig, szConfig & ".away")
        Try
            f = Start("")
            Assert.Equal(New Integer() {72, 74, 32, 8, 262259, 27, 33}, szNames.Select(Function(s) CInt(Field(f, s))).ToArray())
            ' The fallback path still makes the form fill the screen.
            Assert.Equal(Screen.PrimaryScreen.Bounds, f.Bounds)
        Finally
            ' Puts the config back even if an assert failed, since other tests read it.
            File.Move(szConfig & ".away", szConfig)
        End Try
    End Sub

    <Fact>
    Public Sub BrowseMenuListsFoldersThenFilesOfTheExtensionThenFeedsThenCancel()
        Directory.CreateDirectory(Path.Combine(m_Pages, "b"))
        ' Folders are made in b, a order and files in z, y order, so the sorted listing below is
        ' the code's own doing.
        Directory.CreateDirectory(Path.Combine(m_Pages, "a"))
        File.WriteAllText(Path.Combine(m_Pages, "z.url"), "")
        File.WriteAllText(Path.Combine(m_Pages, "y.url"), "")
        Dim oMenu As New syreDor.MenuForm With {.ListImagePath = Path.Combine(Dir, "directoryicon.png"), .ItemHeight = 20, .NumItemsShown = 10}
        Dim oItems As Collection = Nothing
        ' Picking "y" returns 2, its zero-based place among rows a, b, y, z, Feed, Cancel.
        Answer(Sub() Assert.Equal(2, oMenu.ShowMenuToUser(New String() {m_Pages, ".url"}, Point.Empty, True, 1, New String(,) {{"Feed", "http://127.0.0.1/f"}})),
               Sub(m)
                   oItems = CType(Field(m, "_lstList"), CoolListbox.CoolListbox.CoolListBox).Items
                   Pick("y")(m)
               End Sub)
        Assert.Equal(New String() {"a", "b", "y", "z", "Feed", "Cancel"}, oItems.Cast(Of String()).Select(Function(r) r(0)).ToArray())
        ' Items is a 1-based Collection: row 1 (a) has "True" in its third column, row 3 holds the
        ' path of y.url, row 5 has the feed address after an {RSSFeed} prefix, and row 6 is
        ' Cancel.
        Assert.Equal(New String() {"True", Path.Combine(m_Pages, "y.url"), "{RSSFeed}http://127.0.0.1/f", "Cancel"}, New String() {oItems(1)(2), Path.GetFullPath(oItems(3)(1)), oItems(5)(1), oItems(6)(1)})
        oMenu.Dispose()
    End Sub

    <Fact>
    Public Sub IniReaderFindsKeysAnyCaseWithinTheirSectionOnly()
        Dim szIni As String = Path.Combine(m_Pages, "s.url")
        ' The same key sits in two sections, and the wanted one has spaces around both key and
        ' value.
        File.WriteAllLines(szIni, {"[Other]", "URL=wrong", "[InternetShortcut]", " url = http://127.0.0.1/ "})
        ' The section name matches in any case, only its own section is searched, and the key and
        ' value are trimmed.
        Assert.Equal("http://127.0.0.1/", New syreDor.Org.Mentalis.Files.IniReader(szIni).ReadString("internetshortcut", "URL"))
        ' A key that is not there gives an empty string.
        Assert.Equal("", New syreDor.Org.Mentalis.Files.IniReader(szIni).ReadString("InternetShortcut", "Icon"))
        ' A file that does not exist also gives an empty string, with no exception.
        Assert.Equal("", New syreDor.Org.Mentalis.Files.IniReader(szIni & ".gone").ReadString("InternetShortcut", "URL"))
    End Sub

End Class
