Imports System.Reflection

Public Class HaMediaButtonTests

    <Fact>
    Public Sub EnterKeyRaisesItemClickedWithItsText()
        Dim oButton As New haMediaButton.haMediaButton()
        oButton.m_iEnterKey = Keys.Enter
        oButton.Text = "Play"
        Dim szClicked As String = Nothing
        AddHandler oButton.ItemClicked, Sub(s, e) szClicked = e
        oButton.GetType().GetMethod("ProcessDialogKey", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(oButton, New Object() {Keys.Enter})
        Assert.Equal("Play", szClicked)
    End Sub

End Class
