Public Class HaMediaButtonTests

    <Fact>
    Public Sub EnterKeyRaisesItemClickedWithItsText()
        Dim oButton As New haMediaButton.haMediaButton()
        oButton.m_iEnterKey = Keys.Enter
        oButton.Text = "Play"
        Dim szClicked As String = Nothing
        AddHandler oButton.ItemClicked, Sub(s, e) szClicked = e
        Run(oButton, "ProcessDialogKey", Keys.Enter)
        Assert.Equal("Play", szClicked)
    End Sub

End Class
