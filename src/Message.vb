''' <summary>
''' Holds one decoded chat or ping entry with its timing, sender and text, and formats it as a
''' display line.
''' </summary>
Public Class Message
  Public Timestamp As String = ""
  Public ElapsedFrames As Integer = 0
  Public PlayerID As Integer = 0
  Public PlayerName As String = ""
  Public OPCode As Integer = 0
  Public Msg As String = ""
  Public Sub New()

  End Sub
  Public Sub New(ByVal sTime As String, ByVal iEF As Integer, ByVal iP As Integer, ByVal sP As String, ByVal iMT As Integer, ByVal sM As String)
    Timestamp = sTime
    ElapsedFrames = iEF
    PlayerID = iP
    PlayerName = sP
    OPCode = iMT
    Msg = sM
  End Sub
  ''' <summary>
  ''' Comparing with Nothing treats an empty name as missing, so the numeric player ID is shown
  ''' instead.
  ''' </summary>
  Public Overrides Function ToString() As String
    If Not PlayerName = Nothing Then
      Return "[" & Timestamp & "] " & PlayerName & ": " & Msg
    Else
      Return "[" & Timestamp & "] (" & PlayerID & ")" & PlayerName & ": " & Msg
    End If
  End Function
End Class
