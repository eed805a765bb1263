''' <summary>
''' A mutable X and Y coordinate pair, zero by default.
''' </summary>
Public Class XY
  Public X As Double = 0
  Public Y As Double = 0
  Public Sub New()

  End Sub
  Public Sub New(ByVal iX As Double, ByVal iY As Double)
    X = iX
    Y = iY
  End Sub
End Class
