''' <summary>
''' Names two message audiences; no member takes the value one.
''' </summary>
Public Enum MessageTypes
ALL = 0
ALLIES = 2
End Enum
