''' <summary>
''' The rules and error paths that the jobs rest on, part by part. Buffers end in the extra zero
''' that Replay adds to each part.
''' </summary>
Public Class HelperFunctionsTests
    ''' <summary>
    ''' xUnit makes a fresh class instance for each test, so no HelperFunctions state carries over
    ''' from one test to another.
    ''' </summary>
    Private HF As New HelperFunctions

    <Fact>
    Sub TimeStampsOfOneToFourBytes()
        ' Each case holds the bytes, the expected stamp and the expected index afterwards. Take
        ' &H5: its low two bits ask for one more byte, and &H5 shifted right by 2 is 1, so the
        ' stamp is 1 × 256 + &H10 = 272.
        Dim cases = {(B(&H8, 9, 9, 9), 2UI, 0), (B(&H5, &H10, 9, 9), 272UI, 1),
                     (B(&H6, 1, 2, 9), &H10102UI, 2), (B(&H7, 1, 2, 3), &H1010203UI, 3)}
        For Each c In cases
            Dim i = 0, j = 0
            Assert.Equal(c.Item2, HF.TimeStamper(c.Item1, i))
            ' TimeStamper leaves the index on the last byte it read. EventTimeStamper leaves it
            ' one byte further on.
            Assert.Equal(c.Item3, i)
            Assert.Equal(c.Item2, HF.EventTimeStamper(c.Item1, j))
            Assert.Equal(c.Item3 + 1, j)
        Next
    End Sub

    <Fact>
    Sub BytesAndBits()
        ' Only the first four bytes are read, big-endian, and the fifth byte is ignored.
        Assert.Equal(&H1020304UI, HF.Int32FromByteArrayBE(B(1, 2, 3, 4, 5)))
        ' A one-character hex string is padded to two characters, and longer strings come back
        ' unchanged.
        Assert.Equal({"0A", "AB", "ABC"}, {HF.fHexFix("A"), HF.fHexFix("AB"), HF.fHexFix("ABC")})
        ' &HB is binary 1011, so it has three ones and four significant bits. Zero has no bits.
        Assert.Equal(3, HF.fHowManyOnes(&HB))
        Assert.Equal(4, HF.fHowManyBits(&HB))
        Assert.Equal(0, HF.fHowManyBits(0))
    End Sub
End Class

Public Class MapInfoTests
    <Fact>
    Sub NoDfltGivesUnknown()
        Dim m As New MapInfo
        ' Data without "Dflt" still makes fPopulateMapInfo return True, and the name falls back to
        ' "Unknown".
        Assert.True(m.fPopulateMapInfo(B("no map here", 0)))
        Assert.Equal("Unknown", m.MapName)
    End Sub

    <Fact>
    Sub NoS2maGivesOFL()
        Assert.Equal("OFL", New MapInfo(B("Dflt", 1, 0, 2, Zeros(11), 1, "M", Zeros(9))).Client)
    End Sub

    <Fact>
    Sub NameStartsOneOrTwoBytesOn()
        Assert.Equal("Lost Temple", New MapInfo(B(Map(), 0)).MapName)
        ' Here a 2 sits between the length byte 11 and the name, and the name is still expected in
        ' full.
        Dim twoOn = B("Dflt", 1, 0, 2, Zeros(11), 1, "M", "s2ma", 0, "EUR", Zeros(4), 11, 2, "Lost Temple", 0, 0)
        Assert.Equal("Lost Temple", New MapInfo(twoOn).MapName)
    End Sub
End Class

Public Class PlayerListTests
    <Fact>
    Sub RaceByteTable()
        ' The ten race bytes pair in order with the ten expected names. The last byte is expected
        ' to give NO RACE AVAILABLE.
        Dim races As Byte() = {&H5A, &HEC, &HE8, &H50, &HE7, &HD0, &H54, &HED, &HE4, &H41}
        Dim endList As New List(Of Byte)
        For i = 0 To races.Length - 1
            ' The names run Aba, Abb and so on, so every name is three characters and fits the
            ' length byte 3. The start list is left empty.
            endList.AddRange(B(3, "Ab" & ChrW(AscW("a") + i), 1, races(i), 1, "255,1,2,3"))
        Next
        Dim p As New PlayerList(B(Info(B(), endList.ToArray), 0))
        Assert.Equal({"Zerg", "Zerg", "Zerg", "Protoss", "Protoss", "Terran", "Terran", "Terran", "Terran", "NO RACE AVAILABLE"},
                     p.Players.Select(Function(x) x.Race))
    End Sub

    <Fact>
    Sub ColourOver255KeepsPlayersBefore()
        Dim p As New PlayerList
        ' Ben's 300 does not fit in a byte. fLoadPlayers still returns True and keeps the players
        ' read before him.
        Assert.True(p.fLoadPlayers(B(Info(B(), B(3, "Ann", 1, &H50, 1, "255,1,2,3", 3, "Ben", 1, &H50, 1, "300,1,2,3")), 0)))
        Assert.Equal({"Ann"}, p.Players.Select(Function(x) x.Name))
        Assert.Equal("Protoss", p.Players(0).Race)
    End Sub
End Class

Public Class EventListTests
    <Fact>
    Sub StepsOverOtherEventsAndCountsSome()
        Dim hotkey = B(0, &H21, &HD, 0, 0), sync = B(0, &H21, 0, 1, 2, 3, 4), camera = B(0, &H21, &H81, Zeros(20))
        Dim move = B(0, &H21, &H89, 1, 2, 3, 4), selection = B(0, &H21, &HAC, 0, 0, 0, 1, 1, 2, 3, 4)
        Dim longAbility = Ability(&H21, AbilityCodes.STIMPACK_MARINE)
        ' Byte 21 of this ability is set, and a lone 1 follows it. The marine after them is still
        ' expected, and 7 events in all, one for each event built, so that lone byte must be
        ' stepped over.
        longAbility(21) = 1
        Dim players As New PlayerList(B(TwoPeopleInfo(), 0))
        Dim e As New EventList(B(hotkey, sync, camera, move, selection, longAbility, 1, Ability(&H21, UnitCodes.MARINE), 0), players)
        Assert.Equal(7UI, e.Events)
        Assert.Equal({CUInt(UnitCodes.MARINE)}, e.UnitsSeen)
        Assert.Equal({CUInt(AbilityCodes.STIMPACK_MARINE)}, e.AbilitiesSeen)
        ' All seven events carry &H21, but only four are expected to count for Alice.
        Assert.Equal(4, players.Players(0).Events)
    End Sub

    <Fact>
    Sub NoWinnerWhenThePersonLeavesAComputer()
        ' Hal appears only in the end list. Alice, the only name in the start list, is the one who
        ' sends the 9.
        Dim players As New PlayerList(B(Info(B(5, "Alice", Zeros(5)), B(5, "Alice", 1, &HD0, 1, "255,1,2,3", 3, "Hal", 1, &H5A, 1, "255,1,2,3")), 0))
        Assert.Equal("UNDETERMINED", New EventList(B(0, &H21, 9, 0), players).Winner)
    End Sub
End Class

Public Class MessageListTests
    Private Function Read(data As Byte()) As Message()
        Return New MessageList(B(data, 0), New PlayerList(B(TwoPeopleInfo(), 0))).Messages
    End Function

    <Fact>
    Sub SkipsLeadingRecords()
        ' Two leading records, each an &H80 with four bytes, are expected to give no message.
        Dim m = Read(B(0, 1, &H80, 1, 2, 3, 4, 0, 2, &H80, 1, 2, 3, 4, &H40, 1, 0, 5, "hello"))
        Assert.Equal({"[00:01] Alice: hello"}, m.Select(Function(x) x.ToString))
    End Sub

    <Fact>
    Sub LongMessageFromFlagBits()
        Dim text = New String("x"c, 69)
        ' With the flag byte &HA and the length byte 5, all 69 characters are expected, which is
        ' 64 more than the length byte alone names.
        Dim m = Read(B(&H40, 1, &HA, 5, text))(0)
        Assert.Equal(text, m.Msg)
        Assert.Equal(0, m.OPCode)
    End Sub

    <Fact>
    Sub OneByteFileGivesOneBlankMessage()
        ' A message part of one zero byte gives a single message with empty text.
        Dim m As Message() = New Replay(Pack(TwoPeopleInfo(), B(0, &H21, 5), B(0))).RMessageList.Messages
        Assert.Single(m)
        Assert.Equal("", m(0).Msg)
    End Sub

    <Fact>
    Sub CutOrShortDataLeavesNoEmptySlot()
        ' The second message claims 10 characters, but only 2 remain, so it is expected to be
        ' dropped without leaving an empty slot.
        Dim m = Read(B(&H40, 1, 0, 2, "hi", &H40, 2, 0, 10, "gg"))
        Assert.Equal({"hi"}, m.Select(Function(x) x.Msg))
        ' A record followed by stray 9s gives one blank message.
        m = Read(B(0, 1, &H80, 1, 2, 3, 4, 9, 9, 9, 9))
        Assert.Equal("", Assert.Single(m).Msg)
    End Sub

    <Fact>
    Sub PlayerIdZeroLeavesNamesFromThereOn()
        ' After the message from player 0, even Bob's id 2 is expected to give an empty name.
        Dim m = Read(B(&H40, 1, 0, 2, "hi", &H40, 0, 0, 2, "yo", &H40, 2, 0, 2, "gg"))
        Assert.Equal({"hi", "yo", "gg"}, m.Select(Function(x) x.Msg))
        Assert.Equal({"Alice", "", ""}, m.Select(Function(x) x.PlayerName))
    End Sub
End Class
