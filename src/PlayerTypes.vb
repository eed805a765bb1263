''' <summary>
''' Names three player kinds, declared in descending value order from two to zero.
''' </summary>
Public Enum PlayerTypes
AI = 2
PLAYER = 1
OBSERVER = 0
End Enum
