''' <summary>
''' Names eight event categories, valued consecutively from zero through seven.
''' </summary>
Public Enum EventTypes
INITIALIZATION = 0
ACTION = 1
UNK = 2
REPLAY = 3
INACTION = 4
SYSTEM = 5
UNK2 = 6
UNK3 = 7
End Enum
