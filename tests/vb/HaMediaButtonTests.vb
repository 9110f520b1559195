Public Class HaMediaButtonTests

    <Fact>
    Public Sub EnterKeyRaisesItemClickedWithItsText()
        Dim oButton As New haMediaButton.haMediaButton()
        oButton.m_iEnterKey = Keys.Enter
        oButton.Text = "Play"
        Dim szClicked As String = Nothing
        AddHandler oButton.ItemClicked, Sub(s, e) szClicked = e
        Dim bHandled As Boolean = CBool(Run(oButton, "ProcessDialogKey", Keys.Enter))
        Assert.Equal("Play", szClicked)
        ' A key the button has no use for goes on to the form: Tab moves to the next control.
        Using oForm As New Form
            Dim oNext As New haMediaButton.haMediaButton() With {.Text = "Stop"}
            oForm.Controls.AddRange({oButton, oNext})
            oForm.Show()
            oButton.Focus()
            Run(oButton, "ProcessDialogKey", Keys.Tab)
            Assert.True(oForm.ActiveControl Is oNext)
        End Using
        Assert.True(bHandled)
    End Sub

End Class
