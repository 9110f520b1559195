''' <summary>
''' A recognised mouse gesture, handed to frmMain's HandleMouseGestures: its type and the points
''' where the stroke began and ended.
''' </summary>
Public Class MouseGestureEventArgs
  Inherits EventArgs

  Private m_GestureType As MouseGestureTypes

  Public Sub New(ByVal gestureType As MouseGestureTypes, ByVal firstPoint As Point, ByVal lastPoint As Point)
    MyBase.New()
    m_GestureType = gestureType
  End Sub

  Public ReadOnly Property GestureType() As MouseGestureTypes
    Get
      Return m_GestureType
    End Get
  End Property
End Class
