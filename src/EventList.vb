''' <summary>
''' Parses a buffer of timestamped event records into GameEvent values as soon as an instance is
''' built, and feeds per-player counts, unit, ability and upgrade sightings, and "left" flags into
''' the PlayerList it was given. fPopulateEventData loops over the buffer and calls
''' fParseSingleEvent, which reads the timestamp and picks a parser from the byte after the player
''' byte. Every parser advances the shared ByRef cursor iCurrent past its record. When a record
''' cannot be identified, fSkipAhead scans ahead for the next plausible record. The fields aUnits,
''' aAbilities, aUpgrades, iActualPlayers and sWinner are filled during that single pass and then
''' exposed through the read-only properties.
''' </summary>
Public Class EventList
    '=============
    'Stuff
    '=============

    Private Class cEventTypes
        'Event type constants
        Public Const tError As String = "ERROR"
        Public Const tSync As String = "SYNCH"
        Public Const tLeft As String = "LEFT"
        Public Const tCamera As String = "CAMERA"
        Public Const tScreenMove As String = "SCREEN MOVE"
        Public Const tUnknown As String = "COMPLETELY UNKNOWN"
        Public Const tSelect As String = "SELECT"
        Public Const tAddSelect As String = "SHIFT ADD SELECT"
        Public Const tDeleteSelect As String = "SHIFT DELETE SELECT"
        Public Const tUSelect As String = "UNKNOWN SELECT"
        Public Const tAbility As String = "ABILITY"
        Public Const tAssignHotkey As String = "ASSIGN HOTKEY"
        Public Const tHotkey As String = "HOTKEY"
        Public Const tRecallHotkey As String = "RECALL HOTKEY"
        Public Const tOtherHotkey As String = "OTHER HOTKEY"
        Public Const tUnknownHotkey As String = "UNKNOWN HOTKEY"
        Public Const tGameStart As String = "GAME START"
        Public Const tEntered As String = "ENTERED"
    End Class

    ''' <summary>
    ''' Byte values compared with the byte that follows the player byte. tPlayer1, tPlayerCam1 and
    ''' tScreenMove1 are the bases that fGetPlayerID subtracts from the player byte.
    ''' </summary>
    Private Enum cTypes
        tSelect = &HAC
        tSelect2 = &H9C
        tSelect3 = &HC
        tSelect4 = 92
        tHotkey = &HD
        tCamera = &H81
        tScreenMove = &H89
        tAbility = 11
        tSync = 0
        tLeft = 9
        tEntered = 27
        tGameStart = 5
        tPlayer1 = &H21
        tPlayer2 = &H22

        tPlayerCam1 = &H61
        tPlayerCam2 = &H62

        tScreenMove1 = &HA1
        tScreenMove2 = &HA2
        tScreenMove3 = 62
    End Enum

    ''' <summary>
    ''' Supplies EventTimeStamper, fHexFix and Int32FromByteArrayBE to the parsers.
    ''' </summary>
    Private HF As New HelperFunctions
    '============

    Public ReadOnly Property UnitsSeen() As UInt32()
        Get
            ' Returns the field itself, so a caller holds the same array. It reads {0} when no
            ' unit code was seen.
            Return aUnits
        End Get
    End Property
    Public ReadOnly Property AbilitiesSeen() As UInt32()
        Get
            Return aAbilities
        End Get
    End Property
    ''' <summary>
    ''' Has no As clause, so callers receive the array typed as Object.
    ''' </summary>
    Public ReadOnly Property UpgradesSeen()
        Get
            Return aUpgrades
        End Get
    End Property
    Public ReadOnly Property Winner() As String
        Get
            ' Stays "UNDETERMINED" unless fParseLeft sees exactly one non-observer player
            ' remaining.
            Return sWinner
        End Get
    End Property
    Public ReadOnly Property Events() As UInt32
        Get
            ' Counts every record the loop parsed, including error records.
            Return iEvents
        End Get
    End Property
    Sub New(ByRef bData() As Byte, ByRef oPlayerList As PlayerList)
        ' Must be stored before parsing, because fPopulateEventData counts non-observers from it
        ' and the parsers write into it.
        oPlayerArray = oPlayerList
        iActualPlayers = 0
        iEvents = 0
        sWinner = "UNDETERMINED"
        fPopulateEventData(bData)

    End Sub
    Sub Dispose()
        ' Numeric fields set to Nothing become 0, and the array and object references are
        ' released.
        HF = Nothing
        aUnits = Nothing
        aAbilities = Nothing
        iTempWinner = Nothing
        iActualPlayers = Nothing
        sWinner = Nothing
        oPlayerArray = Nothing
        iEvents = Nothing
    End Sub

    '============
    'Heavy work stuff
    '============

    Private Function fPopulateEventData(ByRef bData() As Byte) As Boolean
        '[00][1B][03][0C][0B][FF][09][0D] 00 fF 0b 05 09 02 0b 42 00 01 0b 52+
        Dim iCurrent As Integer = 0
        Dim oCurrentEvent As GameEvent

        ' Each array is seeded with a single 0 so that Sort and BinarySearch in fParseAbility
        ' always have an element to work on. A 0 in slot 0 means "empty", so the first code found
        ' overwrites that slot instead of growing the array.
        aUnits = New UInt32() {0}
        aAbilities = New UInt32() {0}
        aUpgrades = New UInt32() {0}
        iEvents = 0
        iActualPlayers = 0
        ' Starts as the number of non-observers. fParseLeft decrements it and fSkipAhead compares
        ' player ids against it.
        For i = 0 To oPlayerArray.Players.Length - 1
            If oPlayerArray.Players(i).PlayerType <> PlayerTypes.OBSERVER Then
                iActualPlayers = iActualPlayers + 1
            End If
        Next


        ' Each parser moves iCurrent forward. A negative cursor left by the timestamp helper
        ' produces an error record, and that negative value also ends this loop.
        Do While iCurrent < bData.Length - 1 And iCurrent >= 0
            oCurrentEvent = fParseSingleEvent(bData, iCurrent)
            ' Camera, screen-move, unknown, error, game-start and sync records are not credited to
            ' a player. All other types are added to the player's event count, but only when
            ' PlayerID indexes the list.
            Select Case oCurrentEvent.EventType

                Case cEventTypes.tCamera

                Case cEventTypes.tScreenMove

                Case cEventTypes.tUnknown

                Case cEventTypes.tError

                Case cEventTypes.tGameStart

                Case cEventTypes.tSync

                Case Else
                    If oCurrentEvent.PlayerID >= 0 AndAlso oCurrentEvent.PlayerID < oPlayerArray.Players.Length Then
                        oPlayerArray.AddEventToPlayer(oCurrentEvent.PlayerID)
                    End If
            End Select


            iEvents = iEvents + 1
            'Determine Winner
            If oCurrentEvent.PlayerID >= 0 AndAlso oCurrentEvent.PlayerID < oPlayerArray.Players.Length Then
                If oPlayerArray.Players(oCurrentEvent.PlayerID).PlayerType = PlayerTypes.PLAYER Then
                    iTempWinner = oCurrentEvent.PlayerID
                End If
            End If

            'After this routine, see if all the other players left but one and that one by force quit
            ' since we should already know who that other one was, grant iTempWinner as winner
        Loop

        ' The result is always False, and the constructor ignores it.
        Return False

    End Function

    Private Function fParseSingleEvent(ByRef bData() As Byte, ByRef iCurrent As Integer) As GameEvent

        Dim oEvent As New GameEvent
        Dim iNext As Integer
        Dim iLastDuration As Integer = 0


        ' After this call, iCurrent is treated as the index of the record's player byte, and a
        ' negative value is taken as failure.
        HF.EventTimeStamper(bData, iCurrent)
        If iCurrent < 0 Then
            Return fErrorEvent()
        End If
        iNext = iCurrent + 1
        ' The byte just before the player byte is kept as the record's Since value.
        iLastDuration = bData(iCurrent - 1)

        ' Order matters here because the tests overlap. Any type byte whose low nibble is &HD and
        ' whose high nibble is 0 to 9 (for example &H3D) is a hotkey. &HAD fails this test and
        ' matches none of the later ones, so it ends in fParseUnknown.
        If bData(iNext) Mod 16 = cTypes.tHotkey And Int(bData(iNext) / 16) <= 9 Then
            oEvent = fParseHotkey(bData, iCurrent)

        ElseIf bData(iNext) = cTypes.tSync Then
            oEvent = fParseSync(bData, iCurrent)

        ElseIf bData(iNext) = cTypes.tEntered Then

            oEvent = fParseEntered(bData, iCurrent)

        ElseIf bData(iNext) = cTypes.tGameStart Then
            oEvent = fParseGameStart(bData, iCurrent)

        ElseIf bData(iNext) = cTypes.tCamera Or bData(iNext - 1) = &H81 Then

            oEvent = fParseCam(bData, iCurrent)


        ElseIf bData(iNext) = cTypes.tSelect Then
            oEvent = fParseSelect_NEW(bData, iCurrent)

        ElseIf bData(iNext) Mod 16 = cTypes.tSelect3 Then
            oEvent = fParseSelect_NEW(bData, iCurrent)

        ElseIf bData(iNext) = cTypes.tAbility Then
            oEvent = fParseAbility(bData, iCurrent)

        ElseIf bData(iNext) = cTypes.tLeft Then
            oEvent = fParseLeft(bData, iCurrent)

        ElseIf bData(iNext) = cTypes.tScreenMove Then
            oEvent = fParseCamMove(bData, iCurrent)

        Else
            oEvent = fParseUnknown(bData, iCurrent)

        End If
        ' Set after dispatch, so every parser's result except the early error return carries the
        ' duration.
        oEvent.Since = iLastDuration

        Return oEvent
    End Function

    Private Function fErrorEvent() As GameEvent
        'Return an Error Event
        Dim oEvent As New GameEvent
        ' PlayerID 0 and Units 0 keep later PlayerID indexing in range. The loop excludes error
        ' records from per-player counts by their type.
        oEvent.EventType = cEventTypes.tError
        oEvent.Units = 0
        oEvent.PlayerID = 0
        Return oEvent
    End Function

    Private Function fParseHotkey(ByRef bData() As Byte, ByRef iCurrent As Integer) As GameEvent
        Dim oTempEvent As New GameEvent
        Dim iLength As Integer
        iLength = 3

        ' fGetPlayerID chooses its base from the type byte, which for a hotkey is never &H81 or
        ' &H89, so &H21 is subtracted.
        oTempEvent.PlayerID = fGetPlayerID(bData, iCurrent)
        If fGetPlayerID(bData, iCurrent) < 0 Then
            Return fErrorEvent()
        End If
        iCurrent = iCurrent + 1

        ' Keeps the first character of the hex text of the type byte. For a two-digit byte such as
        ' &H3D that is the high nibble "3", which dispatch limited to 0 to 9.
        oTempEvent.Hotkey = Left(HF.fHexFix(Hex(bData(iCurrent))), 1)

        oTempEvent.Units = 0
        oTempEvent.EventType = cEventTypes.tHotkey

        'Last is the type of hotkey i.e. set/recall
        If bData(iCurrent + 1) = 0 Then
            oTempEvent.EventSubType = cEventTypes.tAssignHotkey
        ElseIf bData(iCurrent + 1) = 2 Then
            oTempEvent.EventSubType = cEventTypes.tRecallHotkey
        Else
            oTempEvent.EventSubType = cEventTypes.tUnknownHotkey
            iCurrent = fSkipAhead(bData, iCurrent) 'Without this it might jump the pointer backwards
            Return oTempEvent
        End If

        ' With the player byte at p, the hex text covers p through p+3 and the cursor moves from
        ' p+1 to p+4, so a hotkey record is four bytes long.
        sBuildHex(oTempEvent, bData, iLength + 1, iCurrent - 1)
        iCurrent = iCurrent + iLength

        'Return the event
        Return oTempEvent
    End Function

    Private Function fParseCam(ByRef bData() As Byte, ByRef iCurrent As Integer) As GameEvent
        Dim oTempEvent As New GameEvent
        Dim iLength As Integer

        ' Lengths are counted from the player byte: 22 bytes normally, or 6 when both bytes after
        ' the player byte are zero. The hex text and the cursor advance use the same length.
        iLength = 22

        'Identify the player
        oTempEvent.PlayerID = GetPlayerID_NEW(bData(iCurrent))

        oTempEvent.EventType = cEventTypes.tCamera

        If bData(iCurrent + 1) = 0 And bData(iCurrent + 2) = 0 Then

            iLength = 6

        End If


        sBuildHex(oTempEvent, bData, iLength, iCurrent)
        iCurrent = iCurrent + iLength
        Return oTempEvent


    End Function

    Private Function fParseAbility(ByRef bData() As Byte,
                                   ByRef iCurrent As Integer) As GameEvent
        Dim oTempEvent As New GameEvent
        Dim iLength As Integer
        Dim iTest As UInt32
        iLength = 0
        iTest = 0
        'PlayerID
        oTempEvent.PlayerID = GetPlayerID_NEW(bData(iCurrent))
        iCurrent = iCurrent + 1
        oTempEvent.EventType = cEventTypes.tAbility
        oTempEvent.Units = 0
        ' The code is read from the three bytes at p+6, p+7 and p+8, where p is the player byte,
        ' with a zero leading byte added so four bytes go to the helper.
        Dim baTest() As Byte = New Byte() _
            {0, bData(iCurrent + 5), bData(iCurrent + 6), bData(iCurrent + 7)}
        iTest = HF.Int32FromByteArrayBE(baTest)
        '<UnitCodes> is -Enum- Containing All Unit Codes
        If [Enum].IsDefined(GetType(UnitCodes), iTest) = True Then
            ' Sort keeps the array ordered for BinarySearch. A code is credited to a player only
            ' on its first sighting in the whole buffer. Example: {0} receives 100 as {100}; then
            ' 50 grows it to {100,50}, which the next Sort turns into {50,100}.
            Array.Sort(aUnits)
            If Array.BinarySearch(aUnits, iTest) < 0 Then
                If aUnits(0) <> 0 Then
                    ReDim Preserve aUnits(aUnits.Length)
                End If
                aUnits(aUnits.Length - 1) = iTest
                oPlayerArray.AddUnitToPlayer(oTempEvent.PlayerID, iTest)
            End If
        End If
        '<AbilityCodes> is -Enum- Containing All Ability Codes
        If [Enum].IsDefined(GetType(AbilityCodes), iTest) Then
            Array.Sort(aAbilities)
            If Array.BinarySearch(aAbilities, iTest) < 0 Then
                If aAbilities(0) <> 0 Then
                    ReDim Preserve aAbilities(aAbilities.Length)
                End If
                aAbilities(aAbilities.Length - 1) = iTest
                oPlayerArray.AddAbilityToPlayer(oTempEvent.PlayerID, iTest)
            End If
        End If
        '<UpgradeCodes> is -Enum- Containing All Upgrade Codes
        If [Enum].IsDefined(GetType(UpgradeCodes), iTest) Then
            Array.Sort(aUpgrades)
            If Array.BinarySearch(aUpgrades, iTest) < 0 Then
                If aUpgrades(0) <> 0 Then
                    ReDim Preserve aUpgrades(aUpgrades.Length)
                End If
                aUpgrades(aUpgrades.Length - 1) = iTest
                oPlayerArray.AddUpgradeToPlayer(oTempEvent.PlayerID, iTest)
            End If
        End If
        ' Decided by the byte at p+20. The record spans iLength+1 bytes from the player byte p, so
        ' it is 35 bytes when that byte is non-zero and 34 when it is zero, and the cursor lands
        ' just past the record.
        If bData(iCurrent + 19) > 0 Then
            iLength = 34
        Else
            iLength = 33
        End If
        sBuildHex(oTempEvent, bData, iLength + 1, iCurrent - 1)
        iCurrent = iCurrent + iLength
        Return oTempEvent
    End Function

    Private Function fParseUnknown(ByRef bData() As Byte, ByRef iCurrent As Integer) As GameEvent
        Dim oTempEvent As New GameEvent
        Dim iNext, iLength As Integer

        ' fSkipAhead returns the next index that looks like a record start. The skipped bytes are
        ' reported as hex starting one byte before the cursor. Example: cursor 100 and next 110
        ' give iLength 9, covering bytes 99 to 107.
        iNext = fSkipAhead(bData, iCurrent)
        iLength = iNext - iCurrent - 1

        oTempEvent.PlayerID = 0


        ' The integer index is converted to Boolean, so any non-zero index takes this branch. An
        ' index of 0 returns an error record without moving the cursor.
        If (fSkipAhead(bData, iCurrent)) Then
            oTempEvent = fErrorEvent()
            sBuildHex(oTempEvent, bData, iLength, iCurrent - 1)
            iCurrent = fSkipAhead(bData, iCurrent)
            Return oTempEvent
        Else
            oTempEvent = fErrorEvent()

            Return oTempEvent
        End If
    End Function

    Private Function fParseSelect(ByRef bData() As Byte, _
                                  ByRef iCurrent As Integer) As GameEvent
        Dim oTempEvent As New GameEvent
        Dim iLength As Integer
        iLength = 0

        ' Layout assumed: player byte, type byte, then at offsets from the type byte a flag at +5,
        ' a select marker at +4 and a unit count at +8.
        oTempEvent.PlayerID = fGetPlayerID(bData, iCurrent)

        iCurrent = iCurrent + 1
        If bData(iCurrent + 5) = 0 Then
            oTempEvent.Units = 0
            iLength = iLength + 5
        Else
            oTempEvent.Units = bData(iCurrent + 8)

            ' Each unit adds four bytes. Three units give 21, or 20 for the add form. When the
            ' flag at +5 is zero, no EventType is set.
            iLength = 9 + (oTempEvent.Units * 4)
            If bData(iCurrent + 4) = 1 Then
                oTempEvent.EventType = cEventTypes.tSelect
            Else
                iLength = iLength - 1
                oTempEvent.EventType = cEventTypes.tAddSelect

            End If

        End If
        sBuildHex(oTempEvent, bData, iLength, iCurrent - 1)

        ' The advance is counted from the type byte, so the next record starts at the player byte
        ' plus iLength plus 1.
        iCurrent = iCurrent + iLength

        Return oTempEvent
    End Function

    Private Function fParseSelect_NEW(ByRef bData() As Byte, _
                            ByRef iCurrent As Integer) As GameEvent
        Dim oTempEvent As New GameEvent
        Dim iLength, iUnits As Integer
        iLength = 0
        iUnits = 0
        Dim iFilled As Integer
        Dim iFullEmpty As Integer 'So we skip over Fulls and Empty correctly
        Dim iEmpty, iEmptyOnLast, iEmptited As Integer
        Dim bEmpty, bFull As Byte

        Dim i As Integer

        ' Offsets below are relative to the type byte t, which is one past the player byte p.
        oTempEvent.PlayerID = GetPlayerID_NEW(bData(iCurrent))
        iCurrent = iCurrent + 1

        ' A non-zero byte at t+2 takes the deletion layout, whose unit count sits at t+2.
        If bData(iCurrent + 2) > 0 Then 'FROM HERE ON OUT, WE ARE NOT KEEPING TRACK OF UNITS
            iLength = 2
            iUnits = bData(iCurrent + iLength)
            oTempEvent.Units = iUnits
            iFilled = 0
            iEmpty = 0

            ' One byte per eight units is skipped. Example: 10 units give Ceiling(1.25) = 2, so
            ' iLength becomes 4, and 10 Mod 8 = 2 gives the mask &H03.
            iLength = iLength + Math.Ceiling(iUnits / 8)
            iEmptyOnLast = iUnits Mod 8
            iEmptyOnLast = fMakeMask(iEmptyOnLast)
            iEmptited = Not iEmptyOnLast
            bEmpty = 0



            If iEmptyOnLast > 0 Then
                iLength = iLength + 1
                ' And binds tighter than Or in VB. Each count is therefore rebuilt from the low
                ' (units Mod 8) bits of the current byte and the other bits of the byte before it.
                bEmpty = bData(iCurrent + iLength) And iEmptyOnLast Or bData((iCurrent - 1) + iLength) And iEmptited
                iFullEmpty = bEmpty
                ' Each counted group takes four bytes and adds its own value to iFilled. The
                ' filled units then take four bytes each, plus two trailing bytes.
                For i = 1 To iFullEmpty
                    iLength = iLength + 3
                    iLength = iLength + 1
                    bFull = bData(iCurrent + iLength) And iEmptyOnLast Or bData((iCurrent - 1) + iLength) And iEmptited

                    iFilled = iFilled + bFull
                Next
                bFull = bData(iCurrent + iLength) And iEmptyOnLast Or bData((iCurrent - 1) + iLength) And iEmptited
                iLength = iLength + (4 * iFilled) + 2
            Else
                ' When the unit count is a multiple of eight, the counts are whole bytes and are
                ' read directly.
                iLength = iLength + 1
                iEmpty = bData(iCurrent + iLength)
                For i = 1 To iEmpty
                    iLength = iLength + 3
                    iLength = iLength + 1
                    bFull = bData(iCurrent + iLength)
                    iFilled = iFilled + bFull
                Next
                bFull = bData(iCurrent + iLength)
                iLength = iLength + (4 * iFilled) + 2
            End If

            oTempEvent.EventType = cEventTypes.tDeleteSelect
        Else
            ' Plain selection: a group count at t+3, four bytes per group, then the unit count.
            ' Example: no groups and 2 units give iLength 4+8+1 = 13, so the next record starts at
            ' p+14.
            iLength = iLength + 3
            iEmpty = bData(iCurrent + iLength)
            iLength = iLength + 1

            For i = 1 To iEmpty
                iLength = iLength + 3
                iFilled = bData(iCurrent + iLength)
                iLength = iLength + 1
            Next
            oTempEvent.Units = bData(iCurrent + iLength)
            iUnits = bData(iCurrent + iLength)
            iLength = iLength + (4 * iUnits) + 1

            oTempEvent.EventType = cEventTypes.tSelect
        End If

        ' Covers p through p+iLength, the same bytes the cursor advance skips.
        sBuildHex(oTempEvent, bData, iLength + 1, iCurrent - 1)

        iCurrent = iCurrent + iLength


        Return oTempEvent
    End Function

    Private Function fParseLeft(ByRef bData() As Byte, _
                                ByRef iCurrent As Integer) As GameEvent
        Dim oTempEvent As New GameEvent
        Dim iPlayer As Integer = fGetPlayerID(bData, iCurrent)
        ' Also rejects an id equal to the player count, which fGetPlayerID passes through. The
        ' cursor still moves two bytes, matching the normal advance.
        If iPlayer < 0 OrElse iPlayer >= oPlayerArray.Players.Length Then
            iCurrent = iCurrent + 2
            Return fErrorEvent()
        End If
        oTempEvent.PlayerID = iPlayer

        iCurrent = iCurrent + 1

        oTempEvent.EventType = cEventTypes.tLeft
        oTempEvent.Units = 0

        ' The leaver is flagged before the count is tested, so the scan below skips them.
        oPlayerArray.SetPlayerLeftFlag(oTempEvent.PlayerID)
        If oPlayerArray.Players(oTempEvent.PlayerID).PlayerType = PlayerTypes.PLAYER Then
            iActualPlayers = iActualPlayers - 1
        End If
        ' If several non-observers are still unflagged, the last one in list order becomes the
        ' winner. If none is, sWinner keeps its value.
        If iActualPlayers = 1 Then
            'Find this one player who must have not quit
            For i = 0 To oPlayerArray.Length - 1
                If oPlayerArray.Players(i).PlayerType = PlayerTypes.PLAYER And oPlayerArray.Players(i).LeftGame = False Then
                    sWinner = oPlayerArray.Players(i).Name

                End If
            Next
        End If
        iCurrent = iCurrent + 1

        Return oTempEvent
    End Function

    Private Function fParseEntered(ByRef bData() As Byte, _
                                ByRef iCurrent As Integer) As GameEvent
        Dim oTempEvent As New GameEvent
        ' A two-byte record made of the player byte and the type byte. The cursor ends two past
        ' the player byte, and the hex text covers both bytes.
        oTempEvent.PlayerID = GetPlayerID_NEW(bData(iCurrent))

        iCurrent = iCurrent + 1

        oTempEvent.EventType = cEventTypes.tEntered
        oTempEvent.Units = 0


        iCurrent = iCurrent + 1
        sBuildHex(oTempEvent, bData, 2, iCurrent - 2)

        Return oTempEvent
    End Function

    Private Function fParseGameStart(ByRef bData() As Byte, _
                               ByRef iCurrent As Integer) As GameEvent
        Dim oTempEvent As New GameEvent
        ' Same two-byte layout and cursor handling as fParseEntered, with a different type.
        oTempEvent.PlayerID = GetPlayerID_NEW(bData(iCurrent))

        iCurrent = iCurrent + 1

        oTempEvent.EventType = cEventTypes.tGameStart
        oTempEvent.Units = 0



        iCurrent = iCurrent + 1
        sBuildHex(oTempEvent, bData, 2, iCurrent - 2)

        Return oTempEvent
    End Function

    Private Function fParseCamMove(ByRef bData() As Byte, _
                             ByRef iCurrent As Integer) As GameEvent
        Dim oTempEvent As New GameEvent
        Dim iLength As Integer
        iLength = 4
        oTempEvent.PlayerID = GetPlayerID_NEW(bData(iCurrent))

        iCurrent = iCurrent + 1

        oTempEvent.Units = 0
        oTempEvent.EventType = cEventTypes.tScreenMove
        ' The hex text covers five bytes from the player byte p, while the cursor moves to p+6.
        sBuildHex(oTempEvent, bData, iLength + 1, iCurrent - 1)
        iCurrent = iCurrent + iLength + 1
        Return oTempEvent
    End Function

    Private Function fParseSync(ByRef bData() As Byte, _
                             ByRef iCurrent As Integer) As GameEvent
        Dim oTempEvent As New GameEvent
        Dim iLength As Integer


        iLength = 4
        oTempEvent.PlayerID = GetPlayerID_NEW(bData(iCurrent))

        iCurrent = iCurrent + 1

        oTempEvent.EventType = cEventTypes.tSync
        oTempEvent.Units = 0


        ' The hex text shows four bytes from the player byte p, while the cursor moves to p+6.
        sBuildHex(oTempEvent, bData, iLength, iCurrent - 1)

        iCurrent = iCurrent + (iLength + 1)
        Return oTempEvent

    End Function

    '============
    'Helper Perhaps Slow things
    '============


    Private Function fSkipAhead(ByRef bData() As Byte, _
                                ByVal iCurrent As Integer) As Integer
        ' Scans forward one byte at a time for a valid player byte followed by a hotkey, &HAC
        ' select, screen-move, ability or camera byte, or by four zero bytes. It returns the
        ' position held before the timestamp call, so the main loop re-reads that record's
        ' timestamp itself.
        Dim iNext As Integer
        Dim iLastPlayer As Integer = iCurrent
        '[04][01][21][04][02][03][01] 03 [0C][02](as in 21 might come through here)
        Dim iPlayerID As UInt32 = 0
        Do
            iLastPlayer = iCurrent
            'Check to see if we've gone too far
            If bData.Length > iCurrent + 4 Then
                'Make sure this event has a decent time stamp duration
                HF.EventTimeStamper(bData, iCurrent)
                If fCheckByteID(bData(iCurrent)) Then
                    iPlayerID = GetPlayerID_NEW(bData(iCurrent))
                    iNext = iCurrent + 1
                    ' CLng rounds to nearest, so &H8D gives 9 and passes, while &H9D gives 10 and
                    ' does not. And binds tighter than Or, so the four zero-byte tests form one
                    ' alternative.
                    If bData(iNext) Mod 16 = cTypes.tHotkey And CLng(bData(iNext) / 16) <= 9 _
                    Or bData(iNext) = cTypes.tSelect Or bData(iNext) = cTypes.tScreenMove _
                    Or bData(iNext) = cTypes.tAbility Or bData(iNext) = cTypes.tCamera _
                    Or bData(iNext) = 0 And bData(iNext + 1) = 0 _
                    And bData(iNext + 2) = 0 And bData(iNext + 3) = 0 Then
                        If (bData(iNext) Mod 16 = cTypes.tHotkey And CLng(bData(iNext) / 16) <= 9) _
                    Or bData(iNext) = cTypes.tAbility Then

                            ' Hotkey and ability candidates are accepted only when the player id
                            ' is below the non-observer count. Otherwise the scan restarts one
                            ' byte past its previous start.
                            If iPlayerID < iActualPlayers Then
                                Return iLastPlayer
                            End If
                            iCurrent = iLastPlayer + 1

                        Else
                            Return iLastPlayer

                        End If

                    Else
                        iCurrent = iLastPlayer + 1

                    End If
                Else
                    iCurrent = iLastPlayer + 1
                End If
            Else 'Couldn't find a decent selection ahead
                Return bData.Length - 1
            End If

        Loop While True

    End Function

    Private Function fGetPlayerID(ByRef bData() As Byte, _
                                  ByVal iCurrent As Integer) As Integer
        Dim iOut As Integer = 0
        ' The base depends on the type byte. Example: &H62 followed by &H81 gives 1, and &H23
        ' followed by &H0B gives 2. A negative result is returned unchanged, and only values above
        ' the list length become -1.
        If bData(iCurrent + 1) = cTypes.tCamera Then
            iOut = bData(iCurrent) - cTypes.tPlayerCam1
        ElseIf bData(iCurrent + 1) = cTypes.tScreenMove Then
            iOut = bData(iCurrent) - cTypes.tScreenMove1
        Else
            iOut = bData(iCurrent) - cTypes.tPlayer1
        End If
        If iOut > oPlayerArray.Players.Length Then
            Return -1
        Else
            Return iOut
        End If
    End Function

    Private Function fCheckByteID(ByVal bByte As Byte) As Boolean
        'Make up this byte
        Dim fPossiblePlayer As Boolean
        ' The high nibble must be 2, 6, 8 or B. The low nibble must be non-zero, and minus one it
        ' must be below the player count. With four players, &H23 passes, while &H20 and &H43
        ' fail.
        Dim bID As Byte = bByte And &HF

        fPossiblePlayer = (bByte >> 4 = &H6 Or bByte >> 4 = &H2 Or bByte >> 4 = &H8 Or _
                           bByte >> 4 = &HB)
        If bID = 0 Then fPossiblePlayer = False
        If bID > 0 Then
            bID = bID - 1
        End If
        If bID <= oPlayerArray.Players.Length - 1 And bID >= 0 And fPossiblePlayer = True Then
            Return True
        Else
            Return False
        End If


    End Function

    'Find and return the first byte that is a time stamp
    Private Function fFindTS(ByRef bData() As Byte, ByVal iCurrent As UInt32) As UInt32
        Dim bByte As Byte = bData(iCurrent)
        ' Checks only the low two bits. &H05 returns the previous index and &H04 returns iCurrent.
        Dim bIDM As Byte = bByte And &H3

        If bIDM = &H1 Then
            Return iCurrent - 1
        Else
            Return iCurrent
        End If
    End Function

    Private Sub sBuildHex(ByRef oEvent As GameEvent, ByRef bData() As Byte, ByVal iLength As Integer, ByVal iStart As Integer)
        ' The range is clamped to the buffer, so a start of -1 with length 4 appends bytes 0 to 2,
        ' and a length of zero appends nothing. Each byte is appended as upper-case hex followed
        ' by a space.
        For i = Math.Max(iStart, 0) To Math.Min(iStart + iLength - 1, bData.Length - 1)
            oEvent.sHex = oEvent.sHex & UCase(HF.fHexFix(Hex(bData(i)))) & " "
        Next
    End Sub

    Private Function GetEventType(ByVal bByte As Byte) As String
        ' Keeps the top three bits as a value from 0 to 7, so &HA5 gives 5. Enum.GetName returns
        ' Nothing for an undefined value.
        Dim bEventID As Byte = bByte And &HE0
        bEventID = bEventID >> 5
        Return [Enum].GetName(GetType(EventTypes), bEventID)

    End Function

    Private Function GetPlayerID_NEW(ByVal bByte As Byte) As UInt32
        ' Uses the low nibble minus one, with 0 kept as 0, so &H20 and &H21 both give 0 and &H63
        ' gives 2. The player count is not checked, so callers bound PlayerID before indexing.
        Dim bID As Byte = bByte And &HF
        If bID > 0 Then bID = bID - 1
        Return bID
    End Function

    Private Function fMakeMask(ByVal iBits As Integer) As Byte
        Dim sMask As Byte = 0
        ' Sets the low iBits bits: 3 gives &H07, and 0 gives 0.
        For i = 0 To iBits - 1
            sMask = sMask Or (2 ^ i)
        Next
        Return sMask
    End Function

    Public Function debugoutput(ByVal iCurrent As UInt32, ByVal newline As Boolean, ByVal ds As String, Optional ByVal bErr As Boolean = False) As Boolean
        ' Prints only past a very large cursor value or when bErr is set. Without a Return
        ' statement, the function yields False.
        If iCurrent > 999990000 Or bErr = True Then
            Console.Write(ds)
            If newline = True Then
                Console.WriteLine()
            End If
        End If
    End Function


    '=====================================================================================
    ' VARIABLES
    '=====================================================================================
    Private iTempWinner = 0
    ''' <summary>
    ''' Sorted, distinct codes found by fParseAbility. A lone 0 means none were found.
    ''' </summary>
    Private aUnits() As UInt32
    Private aAbilities() As UInt32
    Private aUpgrades() As UInt32

    Private iActualPlayers As UInt32
    Private sWinner As String
    Private oPlayerArray As PlayerList
    Private iEvents As UInt32
End Class
