#Region "Imports"
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.IO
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
    Public m_iPageDownKey As System.Windows.Forms.Keys
    Public m_iPageUpKey As System.Windows.Forms.Keys

    ''' <summary>
    ''' The image drawn beside the folder rows of a browse menu.
    ''' </summary>
    Public ListImagePath As String

    ' The screen the menu keeps to, and in browse mode the folder, extension and feeds listed.
    Private m_oScreen As Rectangle = Screen.PrimaryScreen.Bounds
    Private m_bBrowse As Boolean
    Private m_szFolder, m_szExtension As String
    Private m_szRSSFeeds(,) As String

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.BackColor = Color.Black

    End Sub

    Public Function ShowMenuToUser(ByVal szStrings() As String, ByVal myLocation As Point) As Integer

        Dim iLoop As Integer

        'Pass our keystroke info to our listbox
        lstList.m_iDownKey = m_iDownKey
        lstList.m_iEnterKey = m_iEnterKey
        lstList.m_iUpKey = m_iUpKey
        lstList.m_iSelectedItemWidth = 0
        lstList.ItemHeight = m_iItemHeight
        lstList.NumItemsShown = m_NumItemsShown
        lstList.m_iPageDownKey = m_iPageDownKey
        lstList.m_iPageUpKey = m_iPageUpKey

        'Clear our listbox!
        lstList.ItemsClear()
        For iLoop = 0 To szStrings.Length - 1
            ' Each item is a two-column string array with an empty second column.
            lstList.Items.Add(New String() {szStrings(iLoop), ""})
        Next
        AddBrowseRows()
        'Setup our initial selected listbox item and update the listbox
        lstList.SelectedIndex = 0
        lstList.UpdateListbox()
        'Now resize our form to accomodate for our list size
        Me.Height = lstList.Height + 2
        ' The list sits at (2, 2), so subtracting 4 leaves a 2-pixel margin on each side.
        lstList.Width = Me.Width - 4
        'Check the popup location on the X axis for the width of the window
        If myLocation.X + Me.Width > m_oScreen.Right Then
            ' Shift the menu left so its right edge meets the screen's edge; e.g. screen
            ' width 1920, form width 292 and X 1800 give Left 1628.
            Me.Left = m_oScreen.Right - Me.Width
        Else
            Me.Left = myLocation.X
        End If
        'Check the popup location onthe Y axis for the height of the menu
        If myLocation.Y + Me.Height > m_oScreen.Bottom Then
            Me.Top = m_oScreen.Bottom - Me.Height
        Else
            Me.Top = myLocation.Y
        End If
        'Wait for the user to select an item from our list
        Me.ShowDialog()

        Return lstList.SelectedIndex

    End Function

    ''' <summary>
    ''' Shows the menu on screen iDesktop (1-based; the primary screen when there is no such
    ''' screen). With bBrowse, szStrings(0) is a folder and szStrings(1) an extension: the rows are
    ''' its subfolders {name, path, True}, drawn with ListImagePath (choosing one opens it), its
    ''' files of that extension {name, path}, a row {name, "{RSSFeed}" &amp; address} per feed and
    ''' {"Cancel", "Cancel"}. The caller reads the chosen row from lstList.Items.
    ''' </summary>
    Public Function ShowMenuToUser(ByVal szStrings() As String, ByVal myLocation As Point, ByVal bBrowse As Boolean, ByVal iDesktop As Integer, ByVal szRSSFeeds(,) As String) As Integer
        Dim iReturn As Integer

        If iDesktop > 1 And iDesktop <= Screen.AllScreens.Length Then
            m_oScreen = Screen.AllScreens(iDesktop - 1).Bounds
        Else
            m_oScreen = Screen.PrimaryScreen.Bounds
        End If
        If Not bBrowse Then Return ShowMenuToUser(szStrings, myLocation)

        m_szFolder = szStrings(0)
        m_szExtension = szStrings(1)
        m_szRSSFeeds = szRSSFeeds
        If lstList.SelectedImage Is Nothing Then
            lstList.SelectedImage = Image.FromStream(New MemoryStream(File.ReadAllBytes(ListImagePath)))
        End If
        m_bBrowse = True
        Do
            iReturn = ShowMenuToUser(New String() {}, myLocation)
            If UBound(lstList.Items(iReturn + 1)) < 2 Then Exit Do
            m_szFolder = lstList.Items(iReturn + 1)(1)
        Loop
        m_bBrowse = False
        Return iReturn
    End Function

    ''' <summary>
    ''' The rows of the browse menu, sorted by name. An empty folder name (a system without a
    ''' favourites folder) is the working folder.
    ''' </summary>
    Private Sub AddBrowseRows()
        If Not m_bBrowse Then Exit Sub
        Dim szFolders() As String = Directory.GetDirectories(Path.Combine(m_szFolder, "."))
        Dim szFiles() As String = Directory.GetFiles(Path.Combine(m_szFolder, "."), "*" & m_szExtension)
        Array.Sort(szFolders)
        Array.Sort(szFiles)
        lstList.m_iSelectedItemWidth = 15
        For Each szFolder As String In szFolders
            lstList.Items.Add(New String() {Path.GetFileName(szFolder), szFolder, "True"})
        Next
        For Each szFile As String In szFiles
            lstList.Items.Add(New String() {Path.GetFileNameWithoutExtension(szFile), szFile})
        Next
        If Not IsNothing(m_szRSSFeeds) Then
            For iLoop As Integer = 0 To m_szRSSFeeds.GetUpperBound(0)
                lstList.Items.Add(New String() {m_szRSSFeeds(iLoop, 0), "{RSSFeed}" & m_szRSSFeeds(iLoop, 1)})
            Next
        End If
        lstList.Items.Add(New String() {"Cancel", "Cancel"})
    End Sub

    Public Property ShowListStatus() As Boolean
        Get
            Return lstList.ShowListStatus
        End Get
        Set(ByVal Value As Boolean)
            lstList.ShowListStatus = Value
        End Set
    End Property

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
        ' Setting DialogResult ends the modal ShowDialog loop without disposing the form, so
        ' lstList.SelectedIndex can still be read afterwards.
        Me.DialogResult = DialogResult.OK
    End Sub
End Class
