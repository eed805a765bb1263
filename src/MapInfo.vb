''' <summary>
''' Pulls game type, speed, map path, client tag and map name out of raw replay bytes by walking one
''' cursor from marker to marker. fPopulateMapInfo first resets the name to "Unknown".
''' fLoadInfoFromReplayFile then reads fields at fixed offsets after the first marker, scans for a
''' second marker and a zero run, and hands the cursor to fGetMapName. Any exception during the walk
''' leaves the fields partly filled and is reported as True.
''' </summary>
Public Class MapInfo
  Private DFLT() = {&H44, &H66, &H6C, &H74}
  Private S2MA() = {&H73, &H32, &H6D, &H61}
  Private HF As New HelperFunctions
  Private iGameType As Integer = 0
  Private iGameSpeed As Integer = 0
  Private sMapPath As String = ""
  Private sClient As String = ""
  Private sMapName As String = ""
  Public ReadOnly Property GameType()
    Get
      GameType = iGameType
    End Get
  End Property
  Public ReadOnly Property GameSpeed()
    Get
      GameSpeed = iGameSpeed
    End Get
  End Property
  Public ReadOnly Property MapPath()
    Get
      MapPath = sMapPath
    End Get
  End Property
  Public ReadOnly Property Client()
    Get
      Client = sClient
    End Get
  End Property
  Public ReadOnly Property MapName()
    Get
      MapName = sMapName
    End Get
  End Property
  Public Sub New()

  End Sub
  Public Sub New(ByRef bReplayData() As Byte)
    fPopulateMapInfo(bReplayData)
  End Sub
  Public Sub Dispose()
    ' Assigning Nothing to an Integer field stores 0.
    iGameType = Nothing
    iGameSpeed = Nothing
    sMapPath = Nothing
    sClient = Nothing
    sMapName = Nothing
  End Sub
  Public Function fPopulateMapInfo(ByRef bReplayData() As Byte) As Boolean
    fPopulateMapInfo = False
    fPopulateMapInfo = (fGetMapName(bReplayData) Or fPopulateMapInfo)
    fPopulateMapInfo = (fLoadInfoFromReplayFile(bReplayData) Or fPopulateMapInfo)
  End Function
  Private Function fLoadInfoFromReplayFile(ByRef bReplayData() As Byte) As Boolean
    Dim XLcur As Integer = 0, XLend As Integer, XLx As Integer, XLCh As Integer = 0
    XLend = bReplayData.Length - 1
    sMapPath = ""
    sClient = ""
    Try

      ' This scan has no end bound, so a replay without the marker runs off the array and lands in
      ' the Catch.
      While Not (bReplayData(XLcur) = DFLT(0) And bReplayData(XLcur + 1) = DFLT(1) And bReplayData(XLcur + 2) = DFLT(2) And bReplayData(XLcur + 3) = DFLT(3))
        XLcur += 1
      End While
      XLcur += 4

      ' The type is the first byte after the marker and the speed is the third.
      iGameType = bReplayData(XLcur)
      XLcur += 2
      iGameSpeed = bReplayData(XLcur)
      XLcur += 12
      XLCh = bReplayData(XLcur)
      XLcur += 1
      ' The path length is one byte, so the path has at most 255 characters; forward slashes
      ' become backslashes.
      For XLx = 1 To XLCh
        If Chr(bReplayData(XLcur)) = "/" Then
          sMapPath += "\"
        Else
          sMapPath += Chr(bReplayData(XLcur))
        End If
        XLcur += 1
      Next
      While (XLcur + 3) < XLend
        If bReplayData(XLcur) = S2MA(0) And bReplayData(XLcur + 1) = S2MA(1) And bReplayData(XLcur + 2) = S2MA(2) And bReplayData(XLcur + 3) = S2MA(3) Then
          Exit While
        End If
        XLcur += 1
      End While
      ' Moving five bytes from the marker's start skips its four bytes and one more to reach the
      ' three-character client tag. If the bounded scan ended without a match, the check below
      ' fails and "OFL" is used.
      XLcur += 5
      If (XLcur + 3) < XLend Then
        For XLx = 1 To 3
          sClient += Chr(bReplayData(XLcur))
          XLcur += 1
        Next
      Else
        sClient = "OFL"
      End If
      While (XLcur + 3 < XLend)
        If bReplayData(XLcur) = 0 And bReplayData(XLcur + 1) = 0 And bReplayData(XLcur + 2) = 0 And bReplayData(XLcur + 3) = 0 Then
          Exit While
        End If
        XLcur += 1
      End While
      XLcur += 4
      ' Zero bytes are skipped so that fGetMapName starts on the first non-zero byte.
      While (XLcur < XLend)
        If bReplayData(XLcur) = 0 Then
          XLcur += 1
        Else
          Exit While
        End If
      End While

      fGetMapName(bReplayData, XLcur)
      fLoadInfoFromReplayFile = False
    Catch ex As Exception
      fLoadInfoFromReplayFile = True
    End Try
  End Function
  Private Function fGetMapName(ByRef bReplayData() As Byte, Optional ByVal iStart As UInt32 = 0) As Integer
    sMapName = "Unknown"
    Dim sTemp As String = ""
    ' A start of zero keeps "Unknown". Otherwise, a byte of &H14 or more at iStart + 1 means the
    ' name starts on that byte, and anything smaller means it starts one byte later; for example,
    ' &H05 there moves the start to iStart + 2.
    If iStart > 0 Then
      If bReplayData(iStart + 1) >= &H14 Then
        iStart += 1
      Else
        iStart += 2
      End If
      ' Reads characters up to a zero byte; without one, the index overruns and the caller's Catch
      ' handles it.
      While True
        If bReplayData(iStart) = 0 Then
          Exit While
        Else
          sTemp += Chr(bReplayData(iStart))
          iStart += 1
        End If
      End While
      sMapName = sTemp
    End If
  End Function
End Class
