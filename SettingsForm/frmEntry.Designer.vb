Partial Public Class frmEntry

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblClear As System.Windows.Forms.Label
    Friend WithEvents lblSpace As System.Windows.Forms.Label
    Friend WithEvents lblDelete As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents Label32 As System.Windows.Forms.Label
    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents Label34 As System.Windows.Forms.Label
    Friend WithEvents Label35 As System.Windows.Forms.Label
    Friend WithEvents Label36 As System.Windows.Forms.Label
    Friend WithEvents Label37 As System.Windows.Forms.Label
    Friend WithEvents Label38 As System.Windows.Forms.Label
    Friend WithEvents Label39 As System.Windows.Forms.Label
    Friend WithEvents lblEntry As System.Windows.Forms.Label
    Friend WithEvents lblOK As System.Windows.Forms.Label
    Friend WithEvents lblDash As System.Windows.Forms.Label
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents lblDown As System.Windows.Forms.Label
    Friend WithEvents lblUp As System.Windows.Forms.Label
    Friend WithEvents lblPeriod As System.Windows.Forms.Label
    Friend WithEvents lblSlash As System.Windows.Forms.Label
    Friend WithEvents lblComma As System.Windows.Forms.Label
    Friend WithEvents lblColon As System.Windows.Forms.Label
    Friend WithEvents lblTick As System.Windows.Forms.Label
    Friend WithEvents lblWebPrefix As System.Windows.Forms.Label
    Friend WithEvents lblComSuffix As System.Windows.Forms.Label
    Friend WithEvents lblShift As System.Windows.Forms.Label
    Friend WithEvents lblNetSuffix As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label40 As System.Windows.Forms.Label
    Friend WithEvents Label41 As System.Windows.Forms.Label
    Friend WithEvents Label42 As System.Windows.Forms.Label
    Friend WithEvents Label44 As System.Windows.Forms.Label
    Friend WithEvents lblCAPS As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'The keys lie in rows 0 to 4 as in mTextEntryArray; LoadCharacters sets their characters.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SuspendLayout()
        Me.lblTitle = NewKey("lblTitle", "", 0, -1, 640)
        Me.lblTitle.Top = 0
        Me.lblTitle.Height = 22
        Me.lblEntry = NewKey("lblEntry", "", 2, -1, 636)
        Me.lblEntry.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblEntry.BackColor = System.Drawing.Color.FromArgb(33, 63, 125)
        '
        'Row 0: ` 1 2 3 4 5 6 7 8 9 0 - = Backspace
        '
        Me.Label1 = NewKey("Label1", "", 2, 0, 38)
        Me.Label31 = NewKey("Label31", "", 42, 0, 38)
        Me.Label32 = NewKey("Label32", "", 82, 0, 38)
        Me.Label33 = NewKey("Label33", "", 122, 0, 38)
        Me.Label34 = NewKey("Label34", "", 162, 0, 38)
        Me.Label35 = NewKey("Label35", "", 202, 0, 38)
        Me.Label36 = NewKey("Label36", "", 242, 0, 38)
        Me.Label37 = NewKey("Label37", "", 282, 0, 38)
        Me.Label38 = NewKey("Label38", "", 322, 0, 38)
        Me.Label39 = NewKey("Label39", "", 362, 0, 38)
        Me.Label30 = NewKey("Label30", "", 402, 0, 38)
        Me.lblDash = NewKey("lblDash", "", 442, 0, 38)
        Me.Label2 = NewKey("Label2", "", 482, 0, 38)
        Me.lblDelete = NewKey("lblDelete", "Backspace", 522, 0, 78)
        '
        'Row 1: Tab q w e r t y u i o p [ ] \
        '
        Me.Label3 = NewKey("Label3", "Tab", 2, 1, 58)
        Me.Label20 = NewKey("Label20", "", 62, 1, 38)
        Me.Label26 = NewKey("Label26", "", 102, 1, 38)
        Me.Label8 = NewKey("Label8", "", 142, 1, 38)
        Me.Label21 = NewKey("Label21", "", 182, 1, 38)
        Me.Label23 = NewKey("Label23", "", 222, 1, 38)
        Me.Label28 = NewKey("Label28", "", 262, 1, 38)
        Me.Label24 = NewKey("Label24", "", 302, 1, 38)
        Me.Label12 = NewKey("Label12", "", 342, 1, 38)
        Me.Label18 = NewKey("Label18", "", 382, 1, 38)
        Me.Label19 = NewKey("Label19", "", 422, 1, 38)
        Me.Label40 = NewKey("Label40", "", 462, 1, 38)
        Me.Label41 = NewKey("Label41", "", 502, 1, 38)
        Me.Label42 = NewKey("Label42", "", 542, 1, 38)
        '
        'Row 2: CAPS a s d f g h j k l ; ' Enter
        '
        Me.lblCAPS = NewKey("lblCAPS", "CAPS", 2, 2, 78)
        Me.Label4 = NewKey("Label4", "", 82, 2, 38)
        Me.Label22 = NewKey("Label22", "", 122, 2, 38)
        Me.Label7 = NewKey("Label7", "", 162, 2, 38)
        Me.Label9 = NewKey("Label9", "", 202, 2, 38)
        Me.Label10 = NewKey("Label10", "", 242, 2, 38)
        Me.Label11 = NewKey("Label11", "", 282, 2, 38)
        Me.Label13 = NewKey("Label13", "", 322, 2, 38)
        Me.Label14 = NewKey("Label14", "", 362, 2, 38)
        Me.Label15 = NewKey("Label15", "", 402, 2, 38)
        Me.lblColon = NewKey("lblColon", "", 442, 2, 38)
        Me.lblTick = NewKey("lblTick", "", 482, 2, 38)
        Me.Label44 = NewKey("Label44", "Enter", 522, 2, 78)
        '
        'Row 3: z x c v b n m , . / www. .com .net
        '
        Me.Label29 = NewKey("Label29", "", 2, 3, 38)
        Me.Label27 = NewKey("Label27", "", 42, 3, 38)
        Me.Label6 = NewKey("Label6", "", 82, 3, 38)
        Me.Label25 = NewKey("Label25", "", 122, 3, 38)
        Me.Label5 = NewKey("Label5", "", 162, 3, 38)
        Me.Label17 = NewKey("Label17", "", 202, 3, 38)
        Me.Label16 = NewKey("Label16", "", 242, 3, 38)
        Me.lblComma = NewKey("lblComma", "", 282, 3, 38)
        Me.lblPeriod = NewKey("lblPeriod", "", 322, 3, 38)
        Me.lblSlash = NewKey("lblSlash", "", 362, 3, 38)
        Me.lblWebPrefix = NewKey("lblWebPrefix", "", 402, 3, 64)
        Me.lblComSuffix = NewKey("lblComSuffix", "", 468, 3, 64)
        Me.lblNetSuffix = NewKey("lblNetSuffix", "", 534, 3, 64)
        '
        'Row 4: Shift Erase Space OK; column 14: the arrows through the previous entries
        '
        Me.lblShift = NewKey("lblShift", "Shift", 2, 4, 98)
        Me.lblClear = NewKey("lblClear", "Erase", 102, 4, 98)
        Me.lblSpace = NewKey("lblSpace", "Space", 202, 4, 298)
        Me.lblOK = NewKey("lblOK", "OK", 502, 4, 98)
        Me.lblUp = NewKey("lblUp", ChrW(&H25B2), 604, 0, 34)
        Me.lblUp.Height = 80
        Me.lblDown = NewKey("lblDown", ChrW(&H25BC), 604, 2, 34)
        Me.lblDown.Height = 80
        '
        'frmEntry
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(640, 272)
        Me.ControlBox = False
        Me.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmEntry"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.ResumeLayout(False)

    End Sub

    'A key: white on black with a border; row -1 holds the title and the entry, without a border.
    Private Function NewKey(ByVal szName As String, ByVal szText As String, ByVal iX As Integer, ByVal iRow As Integer, ByVal iWidth As Integer) As System.Windows.Forms.Label
        Dim oLabel As New System.Windows.Forms.Label
        oLabel.Name = szName
        oLabel.Text = szText
        oLabel.Location = New System.Drawing.Point(iX, 64 + iRow * 42)
        oLabel.Size = New System.Drawing.Size(iWidth, 38)
        oLabel.ForeColor = System.Drawing.Color.White
        oLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        If iRow >= 0 Then oLabel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(oLabel)
        Return oLabel
    End Function

End Class
