''' <summary>
''' Per-player record of identity, colour, counters, start position and arrays of seen unit, ability
''' and upgrade identifiers.
''' </summary>
Public Class Player
  Public Name As String
  Public Race As String
  Public Color As Drawing.Color
  Public Events As Integer
  Public Messages As Integer
  Public APM As Integer
  Public PlayerType As Integer
  Friend LeftGame As Boolean
  Public StartPosition As New XY(0, 0)
  Public UnitsSeen() As UInt32 = {0}
  Public AbilitiesSeen() As UInt32 = {0}
  Public UpgradesSeen() As UInt32 = {0}
  ''' <summary>
  ''' Assigning Nothing gives each value field its default, such as 0 or False.
  ''' </summary>
  Public Sub New()
    Name = Nothing
    Race = Nothing
    Color = Nothing
    Events = Nothing
    Messages = Nothing
    APM = Nothing
    PlayerType = Nothing
    LeftGame = Nothing
  End Sub
End Class
