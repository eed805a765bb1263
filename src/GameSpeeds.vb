''' <summary>
''' Names five game speeds ordered slowest to fastest, valued zero through four.
''' </summary>
Public Enum GameSpeeds
SPEED_SLOWER = 0
SPEED_SLOW = 1
SPEED_NORMAL = 2
SPEED_FAST = 3
SPEED_FASTER = 4
End Enum
