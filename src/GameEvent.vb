''' <summary>
''' A bare record of public fields, with no constructor, checks or methods.
''' </summary>
Public Class GameEvent
  Public EventType As String
  Public EventSubType As String
  Public PlayerID As Integer
  Public Units As Integer
  Public Hotkey As String
  Public Since As Integer
  Public sHex As String
End Class
