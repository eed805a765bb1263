' Parses the player roster out of a replay's info bytes, then collects per-player statistics.
' fLoadPlayers finds a list of length-prefixed names near the end of the buffer. For each name,
' fGetPlayerType classifies it by whether the name occurs again in the buffer read as text, and
' fGetPlayerInfo reads race and ARGB colour from the bytes after a matching occurrence. A second
' pass over a list starting at offset 1 appends observers. Afterwards the Add and Set methods
' update players by index, and CalculateAPMs turns event counts into a per-minute rate.
Imports System.Drawing

Public Class PlayerList

    Private Const RACE_ZERG As String = "Zerg"
    Private Const RACE_PROTOSS As String = "Protoss"
    Private Const RACE_TERRAN As String = "Terran"
    Private Const RACE_OBSERVER As String = "Observer"
    Private Const RACE_ERROR As String = "NO RACE AVAILABLE"

    ''' <summary>
    ''' Starts with one default Player so Players and Length work before loading; the first parsed
    ''' player replaces slot 0.
    ''' </summary>
    Private aPlayers() As Player = New Player() {New Player}
    ''' <summary>
    ''' Counts parsed PLAYER and AI entries but not observers; only Dispose resets it.
    ''' </summary>
    Private iActualPlayers As Integer

    Public ReadOnly Property Players() As Player()
        Get
            Return aPlayers
        End Get
    End Property

    Public ReadOnly Property Length()
        Get
            Return aPlayers.Length
        End Get
    End Property

    ''' <summary>
    ''' IDs at or beyond the array length are ignored; every per-player method below uses the same
    ''' guard.
    ''' </summary>
    Public Sub AddEventToPlayer(ByVal iPlayerID)
        If iPlayerID < aPlayers.Length Then
            aPlayers(iPlayerID).Events += 1
        End If
    End Sub

    ''' <summary>
    ''' Each seen array starts as {0}, and a zero in slot 0 marks it empty. The first opcode fills
    ''' slot 0, and later ones grow the array by one, keeping duplicates in call order. An opcode of
    ''' 0 leaves slot 0 at zero, so the next call overwrites instead of appending.
    ''' </summary>
    Public Sub AddUnitToPlayer(ByVal iPlayerID, ByVal iOpCode)
        If iPlayerID < aPlayers.Length Then
            If aPlayers(iPlayerID).UnitsSeen(0) = 0 Then
                aPlayers(iPlayerID).UnitsSeen(aPlayers(iPlayerID).UnitsSeen.Length - 1) = iOpCode
            Else
                ReDim Preserve aPlayers(iPlayerID).UnitsSeen(aPlayers(iPlayerID).UnitsSeen.Length)
                aPlayers(iPlayerID).UnitsSeen(aPlayers(iPlayerID).UnitsSeen.Length - 1) = iOpCode
            End If
        End If
    End Sub

    Public Sub AddAbilityToPlayer(ByVal iPlayerID, ByVal iOpCode)
        If iPlayerID < aPlayers.Length Then
            If aPlayers(iPlayerID).AbilitiesSeen(0) = 0 Then
                aPlayers(iPlayerID).AbilitiesSeen(aPlayers(iPlayerID).AbilitiesSeen.Length - 1) = iOpCode
            Else
                ReDim Preserve aPlayers(iPlayerID).AbilitiesSeen(aPlayers(iPlayerID).AbilitiesSeen.Length)
                aPlayers(iPlayerID).AbilitiesSeen(aPlayers(iPlayerID).AbilitiesSeen.Length - 1) = iOpCode
            End If
        End If
    End Sub

    Public Sub AddUpgradeToPlayer(ByVal iPlayerID, ByVal iOpCode)
        If iPlayerID < aPlayers.Length Then
            If aPlayers(iPlayerID).UpgradesSeen(0) = 0 Then
                aPlayers(iPlayerID).UpgradesSeen(aPlayers(iPlayerID).UpgradesSeen.Length - 1) = iOpCode
            Else
                ReDim Preserve aPlayers(iPlayerID).UpgradesSeen(aPlayers(iPlayerID).UpgradesSeen.Length)
                aPlayers(iPlayerID).UpgradesSeen(aPlayers(iPlayerID).UpgradesSeen.Length - 1) = iOpCode
            End If
        End If
    End Sub

    Public Sub SetPlayerLeftFlag(ByVal iPlayerID)
        If iPlayerID < aPlayers.Length Then
            aPlayers(iPlayerID).LeftGame = True
        End If
    End Sub

    ''' <summary>
    ''' For example, 300 events with sFileLength 600 gives 300 / (600 / 60) = 30. CInt rounds halves
    ''' to even, and observers are included.
    ''' </summary>
    Public Sub CalculateAPMs(ByVal sFileLength As UInteger)
        Dim i As Integer
        For i = 0 To aPlayers.Length - 1
            aPlayers(i).APM = CInt(aPlayers(i).Events / (sFileLength / 60))
        Next
    End Sub

    Public Sub New()
        ReDim aPlayers(0)
        aPlayers(0) = New Player
    End Sub

    ''' <summary>
    ''' The Boolean result of fLoadPlayers is discarded, so a partly parsed roster can remain.
    ''' </summary>
    Public Sub New(ByRef bData() As Byte)
        fLoadPlayers(bData)
    End Sub

    Public Sub Dispose()
        iActualPlayers = 0
        aPlayers = Nothing
    End Sub

    ''' <summary>
    ''' Returns False on success and True when any exception was raised, such as reading past the
    ''' buffer end; players appended before that stay in aPlayers.
    ''' </summary>
    Public Function fLoadPlayers(ByRef bData() As Byte) As Boolean
        Dim iByteRead As Integer = 1
        Dim iPlayerNdx As Integer = 0
        Dim sName As String = ""
        Dim iPlayerType As PlayerTypes = PlayerTypes.PLAYER

        Try
            Dim i As Integer
            Dim sSearch As String = ""
            ' Chr yields one character per byte, so 1-based character k of sSearch, as InStr
            ' counts, is bData(k - 1).
            For i = 0 To bData.Length - 1
                sSearch &= Chr(bData(i))
            Next i

            Dim iNameLength As Integer = 0
            Dim bTop As Boolean = False

            ' Seek to the top of the Namne's list
            For i = bData.Length - 1 To 0 Step -1
                ' Walking backwards, trailing zeros are skipped until a nonzero byte sets bTop;
                ' the next zero found is just before the list. For example, a zero at index 39
                ' followed by nonzero bytes to the end gives iByteRead 40.
                If bData(i) = 0 And bTop Then
                    iByteRead = i + 1
                    Exit For
                End If
                If bData(i) <> 0 Then
                    bTop = True
                End If
            Next i
            ' Retrieve Total Number of Players
            Dim j As Integer

            ' fGetPlayerInfo advances iByteRead through ByRef iCurrent to just past the colour
            ' digits, where the next length byte is expected; a zero length ends the list.
            While True
                iNameLength = bData(iByteRead)
                sName = ""
                iByteRead += 1
                For j = iByteRead To iByteRead + iNameLength - 1
                    sName &= Chr(bData(j))
                Next j

                iPlayerType = fGetPlayerType(sSearch, sName, False)
                Dim oPlayer As Player = fGetPlayerInfo(bData, sSearch, sName, iPlayerType, iByteRead)
                ReDim Preserve aPlayers(iPlayerNdx)
                aPlayers(iPlayerNdx) = oPlayer
                aPlayers(iPlayerNdx).UnitsSeen = New UInteger() {0UI}
                aPlayers(iPlayerNdx).AbilitiesSeen = New UInteger() {0UI}
                aPlayers(iPlayerNdx).UpgradesSeen = New UInteger() {0UI}

                If iPlayerType = PlayerTypes.PLAYER Then
                    iActualPlayers += 1
                End If

                If iPlayerType = PlayerTypes.AI Then
                    iActualPlayers += 1
                End If

                iPlayerNdx += 1
                If bData(iByteRead) = 0 Then Exit While

            End While

            ' Restarts at offset 1 with bTop True, so a name with no further occurrence becomes an
            ' observer, not AI; names classed PLAYER are not appended again.
            iByteRead = 1
            While True
                iNameLength = bData(iByteRead)
                sName = ""
                iByteRead += 1

                For j = iByteRead To iByteRead + iNameLength - 1
                    sName &= Chr(bData(j))
                Next j

                iPlayerType = fGetPlayerType(sSearch, sName, True)
                If iPlayerType = PlayerTypes.OBSERVER Then

                    ' Expand the Array
                    ReDim Preserve aPlayers(iPlayerNdx)
                    ' The stride below advances the position here; Race is overwritten because
                    ' fGetPlayerInfo gives observers RACE_ERROR.
                    aPlayers(iPlayerNdx) = fGetPlayerInfo(bData, sSearch, sName, iPlayerType)
                    aPlayers(iPlayerNdx).Race = RACE_OBSERVER
                    iPlayerNdx += 1
                End If

                ' Skips the name and five more bytes to reach the next length byte.
                iByteRead += iNameLength + 5
                If bData(iByteRead) = 0 Then Exit While

            End While
            fLoadPlayers = False
        Catch ex As Exception
            fLoadPlayers = True
        End Try
    End Function

    ''' <summary>
    ''' Looks for another occurrence of sName after the first, skipping one found before position
    ''' 150. Found gives PLAYER; otherwise OBSERVER when bTop is True, AI when False.
    ''' </summary>
    Private Function fGetPlayerType(ByRef sData As String, ByVal sName As String, ByRef bTop As Boolean) As Integer
        Dim iInstOldIndex As Integer
        Dim iInstIndex As Integer
        ' InStr returns 0 when absent, so iInstIndex > 0 means a further occurrence exists.
        iInstOldIndex = InStr(sData, sName)
        iInstIndex = InStr(iInstOldIndex + 1, sData, sName)

        If iInstIndex < 150 And iInstIndex > 0 Then
            iInstIndex = InStr(iInstIndex + 1, sData, sName)
        End If

        If bTop Then
            If iInstIndex > 0 Then Return PlayerTypes.PLAYER Else Return PlayerTypes.OBSERVER
        Else
            If iInstIndex > 0 Then Return PlayerTypes.PLAYER Else Return PlayerTypes.AI
        End If
    End Function

    ''' <summary>
    ''' PLAYER reads after the second occurrence of the name, AI after the first; OBSERVER returns
    ''' early with transparent black.
    ''' </summary>
    Private Function fGetPlayerInfo(ByRef bData() As Byte, ByRef sData As String, ByVal sPlayer As String, ByVal iPlayerType As Integer, Optional ByRef iCurrent As Integer = 0) As Player
        Dim iLoop As Integer = 0
        Dim iCtr As Integer
        Dim iByteRead As Integer = 1
        Dim sTemp As Object
        Dim iAlpha As Integer = 0
        Dim iGreen As Integer = 0
        Dim iRed As Integer = 0
        Dim iBlue As Integer = 0
        Dim sAlpha As Object
        Dim sRed As Object
        Dim oQuickCheck As Byte

        Dim oP As New Player
        oP.Name = sPlayer
        oP.Events = 0           ' Inistalize the Players event tracking
        oP.StartPosition.X = 1
        If iPlayerType = PlayerTypes.OBSERVER Then
            oP.PlayerType = PlayerTypes.OBSERVER
            oP.Race = RACE_ERROR
            oP.Color = Color.FromArgb(0, 0, 0, 0)
            Return oP
        End If

        If iPlayerType = PlayerTypes.PLAYER Then
            iLoop = InStr(sData, sPlayer) ' finds the first instance of the string
            iByteRead = InStr(iLoop + 1, sData, sPlayer) + sPlayer.Length ' for instance - Char_##ImageType
            oP.PlayerType = PlayerTypes.PLAYER
        End If

        If iPlayerType = PlayerTypes.AI Then
            iLoop = InStr(sData, sPlayer) ' finds the first instance of the string
            iByteRead = iLoop + sPlayer.Length  ' ' for instance - Char_##ImageType
            oP.PlayerType = PlayerTypes.AI
        End If

        ' Example: a 3-character name found at position 200 gives iByteRead 203. If bData(202),
        ' the byte after the name, is 10, then iCtr is 11, the race byte is bData(203), and the
        ' colour digits start at 214.
        iCtr = bData(iByteRead - 1) + 1 ' Gets the size of the stuff
        oQuickCheck = bData(iByteRead)
        ' Each race matches a fixed set of byte values; any other value gives RACE_ERROR.
        If oQuickCheck = &H5A Then
            oP.Race = RACE_ZERG
        ElseIf oQuickCheck = &HEC Then
            oP.Race = RACE_ZERG
        ElseIf oQuickCheck = &HE8 Then
            oP.Race = RACE_ZERG

        ElseIf oQuickCheck = &H50 Then
            oP.Race = RACE_PROTOSS
        ElseIf oQuickCheck = &HE7 Then
            oP.Race = RACE_PROTOSS

        ElseIf oQuickCheck = &HD0 Then
            oP.Race = RACE_TERRAN
        ElseIf oQuickCheck = &H54 Then
            oP.Race = RACE_TERRAN
        ElseIf oQuickCheck = &HED Then
            oP.Race = RACE_TERRAN
        ElseIf oQuickCheck = &HE4 Then
            oP.Race = RACE_TERRAN
        Else
            oP.Race = RACE_ERROR
        End If

        iByteRead += iCtr

        ' Colour is four runs of ASCII digits in alpha, red, green, blue order, and the byte after
        ' each of the first three runs is skipped. An empty run gives Val 0.
        sAlpha = ""
        While bData(iByteRead) >= &H30 And bData(iByteRead) <= &H39
            sAlpha &= Chr(bData(iByteRead))
            iByteRead += 1
        End While
        iByteRead += 1

        iAlpha = Val(sAlpha)

        sRed = ""
        While bData(iByteRead) >= &H30 And bData(iByteRead) <= &H39
            sRed &= Chr(bData(iByteRead))
            iByteRead += 1
        End While
        iByteRead += 1

        iRed = Val(sRed)

        sTemp = ""
        While bData(iByteRead) >= &H30 And bData(iByteRead) <= &H39
            sTemp &= Chr(bData(iByteRead))
            iByteRead += 1
        End While
        iByteRead += 1

        iGreen = Val(sTemp)

        sTemp = ""
        While bData(iByteRead) >= &H30 And bData(iByteRead) <= &H39
            sTemp &= Chr(bData(iByteRead))
            iByteRead += 1
        End While
        iBlue = Val(sTemp)

        ' Components outside 0 to 255 make FromArgb throw, which fLoadPlayers treats as failure.
        oP.Color = Color.FromArgb(iAlpha, iRed, iGreen, iBlue)
        ' No separator is skipped after blue, so this is the byte after its digits.
        iCurrent = iByteRead
        Return oP

    End Function
End Class
