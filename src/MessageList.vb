''' <summary>
''' Parses replay bytes into an array of Message objects. fLoadMessages skips leading seven-byte
''' records, then calls fGetSingleMessage repeatedly on a shared cursor. It sums each message's
''' elapsed frames into a running total that becomes a minutes:seconds stamp. If a player list is
''' given, names are filled in from it afterwards.
''' </summary>
Public Class MessageList
  Private aMessages() As Message = {New Message}
  Private HF As New HelperFunctions
  Public ReadOnly Property Messages()
    Get
      Messages = aMessages
    End Get
  End Property
  Public Sub New()
    ReDim aMessages(0)
    aMessages(0) = New Message
  End Sub
  Public Sub New(ByRef bData() As Byte)
    ReDim aMessages(0)
    fLoadMessages(bData)
  End Sub
  Public Sub New(ByRef bData() As Byte, ByRef oPlayerList As PlayerList)
    ReDim aMessages(0)
    fLoadMessages(bData, oPlayerList)
  End Sub
  Public Sub Dispose()
    aMessages = Nothing
  End Sub
  Private Function fLoadMessages(ByRef bData() As Byte, Optional ByRef oPlayerList As PlayerList = Nothing) As Boolean
    Dim XLcur As Integer = 0, XLx As Integer, XLy As Integer, XLTotalFrames As Integer = 0
    aMessages = New Message() {New Message}
    Try
      While True
        ' Records with 0 first and &H80 two bytes later are skipped seven bytes at a time. If they
        ' reach the end, one empty message is kept and True is returned.
        If (bData(XLcur) = &H0 And bData(XLcur + 2) = &H80) Then
          XLcur += 7
          If XLcur + 4 > bData.Length Then
            aMessages(0) = New Message
            Return True
          End If
        Else
          Exit While
        End If
      End While

      While XLcur < bData.Length - 6
        ReDim Preserve aMessages(XLy)
        aMessages(XLy) = fGetSingleMessage(bData, XLcur)
        XLTotalFrames += aMessages(XLy).ElapsedFrames
        aMessages(XLy).Timestamp = fGetTimeStamp(XLTotalFrames)
        XLy += 1
      End While

      If Not oPlayerList Is Nothing Then
        For XLx = 0 To aMessages.Length - 1
          ' Player IDs count from one, so ID 1 maps to index 0.
          aMessages(XLx).PlayerName = oPlayerList.Players(aMessages(XLx).PlayerID - 1).Name

        Next
      End If
      Return False
    Catch ex As Exception
      For XLx = 0 To aMessages.Length - 1
        ' A failure inside fGetSingleMessage leaves the newly grown last slot empty. Trimming
        ' there keeps only complete messages, and a failure on the first message leaves an empty
        ' array.
        If aMessages(XLx) Is Nothing Then
          ReDim Preserve aMessages(XLx - 1)
          Exit For
        End If
      Next
      Return True
    End Try

  End Function

  Private Function fGetSingleMessage(ByRef bData() As Byte, ByRef iCurrent As Integer) As Message
    Dim iLength As Integer = 0, iElapsedTime As Integer = 0
    Dim iUserID As Integer = 0, sUserName As String = "", x As Integer
    Dim sMsg As String = "", i As UInt32 = 0, bFlags As Integer = 0
    iElapsedTime = HF.TimeStamper(bData, iCurrent)
    ' TimeStamper stops on the last timestamp byte, so this steps past it.
    iCurrent += 1
    iUserID = bData(iCurrent)
    iCurrent += 1
    i = bData(iCurrent)
    iCurrent += 1

    ' Opcode &H83 carries eight coordinate bytes, shown as hex pairs, and OPCode stays &H83.
    If i = &H83 Then
      'Player pinged
      sMsg &= "PING AT X:"
      For x = 1 To 4
        sMsg &= HF.fHexFix(Hex(bData(iCurrent))) & " "
        iCurrent += 1
      Next
      sMsg &= " Y: "
      For x = 1 To 4
        sMsg &= HF.fHexFix(Hex(bData(iCurrent))) & " "
        iCurrent += 1
      Next
    Else
      ' Bits above the third add multiples of 64 to the length, and only the low bit is kept as
      ' OPCode. For example, &H0A followed by &H05 gives length 69 and OPCode 0.
      bFlags = (i >> 3)
      i = (i And 1)
      If bFlags > 0 Then
        iLength = bFlags << 6
        iLength += bData(iCurrent)
      Else
        iLength = bData(iCurrent)
      End If
      iCurrent += 1
      For x = 1 To iLength
        sMsg &= Chr(bData(iCurrent))
        iCurrent += 1
      Next
    End If
    Return New Message("", iElapsedTime, iUserID, sUserName, CInt(i), sMsg)

  End Function
  Private Function fGetTimeStamp(ByVal iElapsedFrames As Integer) As String
    ' Dividing by 16 gives seconds, so 2000 frames make 125 seconds, shown as "02:05".
    Dim Tseconds As Double = iElapsedFrames / 16

    Return HF.fHexFix(Math.Floor(Tseconds / 60)) & ":" & HF.fHexFix(Math.Floor(Tseconds Mod 60))
  End Function
End Class
