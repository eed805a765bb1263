''' <summary>
''' Decodes variable-width numbers from a byte array and formats small values for display.
''' TimeStamper and EventTimeStamper take a width code from the first byte, build the value through
''' Int32FromByteArrayBE, and advance the caller's shared index. The other functions pad hex text
''' and count bits in a byte.
''' </summary>
Public Class HelperFunctions
  ''' <summary>
  ''' Reads four bytes from iCurrent whatever the width, so three more bytes must exist after it. It
  ''' advances iCurrent by one less than the width, which leaves the caller to step past the last
  ''' byte.
  ''' </summary>
  Public Function TimeStamper(ByRef bData() As Byte, ByRef iCurrent As Integer) As UInt32
    Dim bTemp() As Byte = {0, 0, 0, 0}
    Dim tA As Byte = bData(iCurrent)
    Dim tB As Byte = bData(iCurrent + 1)
    Dim tC As Byte = bData(iCurrent + 2)
    Dim tD As Byte = bData(iCurrent + 3)
    Dim iTemp As UInt32 = 0

    ' The low two bits give the number of extra bytes and the upper six bits lead the value. For
    ' example, &H05 then &H20 selects case 1, builds the bytes 0, 0, 1, &H20 and yields 288.
    Select Case (tA And 3)
      Case 0
        iTemp = tA >> 2
      Case 1
        bTemp(2) = tA >> 2
        bTemp(3) = tB
        iTemp = Int32FromByteArrayBE(bTemp)
        iCurrent += 1
      Case 2
        bTemp(1) = tA >> 2
        bTemp(2) = tB
        bTemp(3) = tC
        iTemp = Int32FromByteArrayBE(bTemp)
        iCurrent += 2
      Case Else
        bTemp(0) = tA >> 2
        bTemp(1) = tB
        bTemp(2) = tC
        bTemp(3) = tD
        iTemp = Int32FromByteArrayBE(bTemp)
        iCurrent += 3
    End Select
    Return iTemp
  End Function
  ''' <summary>
  ''' Decodes exactly as TimeStamper does, but leaves iCurrent just past the value.
  ''' </summary>
  Public Function EventTimeStamper(ByRef bData() As Byte, ByRef iCurrent As Integer) As UInt32
    Dim bTemp() As Byte = {0, 0, 0, 0}
    Dim tA As Byte = bData(iCurrent)
    Dim tB As Byte = bData(iCurrent + 1)
    Dim tC As Byte = bData(iCurrent + 2)
    Dim tD As Byte = bData(iCurrent + 3)
    Dim iTemp As UInt32 = 0

    Select Case (tA And 3)
      Case 0
        iTemp = tA >> 2
        iCurrent += 1
      Case 1
        bTemp(2) = tA >> 2
        bTemp(3) = tB
        iTemp = Int32FromByteArrayBE(bTemp)
        iCurrent += 2
      Case 2
        bTemp(1) = tA >> 2
        bTemp(2) = tB
        bTemp(3) = tC
        iTemp = Int32FromByteArrayBE(bTemp)
        iCurrent += 3
      Case Else
        bTemp(0) = tA >> 2
        bTemp(1) = tB
        bTemp(2) = tC
        bTemp(3) = tD
        iTemp = Int32FromByteArrayBE(bTemp)
        iCurrent += 4
    End Select
    Return iTemp
  End Function
  Public Function fHexFix(ByVal sHex As String) As String
    If sHex.Length < 2 Then
      sHex = "0" & sHex
    End If
    Return sHex
  End Function
  ''' <summary>
  ''' Reverses the first four bytes so that BitConverter, which follows machine byte order, reads
  ''' them most significant first on a little-endian machine.
  ''' </summary>
  Public Function Int32FromByteArrayBE(ByVal BA() As Byte) As UInt32 'Int32FromByteArray custom function so that i dont get confused
    Dim i As Integer
    Dim bTemp(3) As Byte
    For i = 0 To 3
      bTemp(i) = BA(3 - i)
    Next
    Return BitConverter.ToUInt32(bTemp, 0)
  End Function
  Public Function fHowManyOnes(ByVal bTemp As Byte) As Integer
    Dim x As Integer, iFound As Integer = 0
    For x = 0 To 7
      If (Math.Pow(2, x)) And bTemp Then
        iFound += 1
      End If
    Next
    Return iFound
  End Function
  ''' <summary>
  ''' Returns the position of the highest set bit plus one: &amp;H05 gives 3 and zero gives 0.
  ''' </summary>
  Public Function fHowManyBits(ByVal bTemp As Byte) As Integer
    Dim x As Integer, iFound As Integer = 0
    For x = 0 To 7
      If (Math.Pow(2, x)) And bTemp Then
        iFound = x + 1
      End If
    Next
    Return iFound
  End Function
End Class
