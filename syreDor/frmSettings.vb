' Modal dialog that edits three integer settings in place: the caller's ByRef values fill the
' numeric controls, and only when the user confirms with OK are the edited values written back.
Public Partial Class frmSettings
	Inherits System.Windows.Forms.Form

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

	End Sub

	Public Function GetProgramSettings(ByRef iScrollSpeed As Integer, ByRef iMouseSpeed As Integer, ByRef iZoomFactor As Integer) As Boolean
		numMouseMovement.Value = iMouseSpeed
		numWindowScrollSpeed.Value = iScrollSpeed
		numTextSize.Value = iZoomFactor

		' ShowDialog blocks until the form closes, so the DialogResult checked next reflects the
		' user's choice.
		ShowDialog()

		If Me.DialogResult = DialogResult.OK Then
			iMouseSpeed = Convert.ToInt32(numMouseMovement.Value)
			iScrollSpeed = Convert.ToInt32(numWindowScrollSpeed.Value)
			iZoomFactor = Convert.ToInt32(numTextSize.Value)
			Return True
		Else
			Return False
		End If
	End Function
End Class
