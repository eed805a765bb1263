''' <summary>
''' Names two game types whose values are written as hexadecimal literals.
''' </summary>
Public Enum GameTypes
GAME_CUSTOM = &H1
GAME_LADDER = &H31
End Enum
