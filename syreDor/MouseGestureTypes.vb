''' <summary>
''' Bit flags for mouse gestures, one bit each, combinable with Or; AllGestureTypes, 4095, sets all
''' twelve gesture bits.
''' </summary>
<System.FlagsAttribute()> _
Public Enum MouseGestureTypes
  NoGesture = 0
  NorthGesture = 1
  SouthGesture = 2
  EastGesture = 4
  WestGesture = 8
  NorthThenEastGesture = 16
  SouthThenEastGesture = 32
  SouthThenWestGesture = 64
  NorthThenWestGesture = 128
  EastThenNorthGesture = 256
  EastThenSouthGesture = 512
  WestThenSouthGesture = 1024
  NorthThenSouthGesture = 2048
  AllGestureTypes = 4095
End Enum
