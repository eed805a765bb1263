Imports System.Drawing

''' <summary>
''' One test a job of the library, each through New Replay(path) on an archive packed with smpq.
''' </summary>
Public Class ReplayTests
    <Fact>
    Sub OpensAReplay()
        ' Pack's default sync part is 3776 bytes, which is 59 blocks of 64, and this test expects
        ' 60 s. CountsEventsSeenAndWinner uses 29 blocks, which gives the 30 s its APM figures
        ' need: 3 events in half a minute is 6.
        Dim r As New Replay(Pack(TwoPeopleInfo(), B(0, &H21, 5), B(&H40, 1, 0, 2, "hi")))
        Assert.Equal("Lost Temple", r.RMapInfo.MapName)
        ' Map() writes this path with forward slashes, but the expected value has backslashes.
        Assert.Equal("Maps\Big\Map", r.RMapInfo.MapPath)
        Assert.Equal("EUR", r.RMapInfo.Client)
        Assert.Equal(GameTypes.GAME_LADDER, CType(r.RMapInfo.GameType, GameTypes))
        Assert.Equal(GameSpeeds.SPEED_FASTER, CType(r.RMapInfo.GameSpeed, GameSpeeds))
        Assert.Equal(60UI, r.ReplayLength)
        ' Carl is in the start list but not in the end list, and he is still expected as the third
        ' player.
        Assert.Equal({"Alice", "Bob", "Carl"}, r.RPlayerList.Players.Select(Function(p) p.Name))
    End Sub

    <Fact>
    Sub ReadsPersonComputerAndObserver()
        ' Hal is only in the end list and Carl is only in the start list. Players from the end
        ' list are expected first, and Carl comes last.
        Dim data = Info(B(5, "Alice", Zeros(5), 4, "Carl", Zeros(5)),
                        B(5, "Alice", 1, &HD0, 1, "255,180,20,20", 3, "Hal", 2, &H5A, 1, 1, "128,0,66,255"))
        Dim p = New Replay(Pack(data, B(0, &H21, 5), B(0))).RPlayerList.Players
        Assert.Equal({"Alice", "Hal", "Carl"}, p.Select(Function(x) x.Name))
        ' Hal's entry carries 2 where Alice's carries 1, and it has one more byte before its
        ' colour. The expected types follow that byte, with 0 for Carl.
        Assert.Equal({1, 2, 0}, p.Select(Function(x) x.PlayerType))
        Assert.Equal({"Terran", "Zerg", "Observer"}, p.Select(Function(x) x.Race))
        ' Each colour string is read as alpha, red, green, blue. Carl has no end-list entry, so he
        ' gets the all-zero colour.
        Assert.Equal({Color.FromArgb(255, 180, 20, 20), Color.FromArgb(128, 0, 66, 255), Color.FromArgb(0, 0, 0, 0)},
                     p.Select(Function(x) x.Color))
    End Sub

    <Fact>
    Sub CountsEventsSeenAndWinner()
        ' Six events go in: the leading one, four abilities and Bob's closing 9. Alice is expected
        ' to have 3 and Bob 2, so the total is not the sum of the players' counts.
        Dim events = B(0, &H21, 5, Ability(&H21, UnitCodes.MARINE), Ability(&H21, AbilityCodes.STIMPACK_MARINE),
                       Ability(&H22, UpgradeCodes.STIMPACK), Ability(&H21, UnitCodes.MARINE), 0, &H22, 9)
        Dim r As New Replay(Pack(TwoPeopleInfo(), events, B(0), syncSize:=29 * 64))
        Dim alice = r.RPlayerList.Players(0), bob = r.RPlayerList.Players(1)
        Assert.Equal(6UI, r.REventList.Events)
        Assert.Equal({3, 2, 0}, r.RPlayerList.Players.Select(Function(p) p.Events))
        Assert.Equal({6, 4, 0}, r.RPlayerList.Players.Select(Function(p) p.APM))
        ' MARINE is sent twice but is expected only once, so each seen list holds a code once.
        Assert.Equal({CUInt(UnitCodes.MARINE)}, r.REventList.UnitsSeen)
        Assert.Equal({CUInt(AbilityCodes.STIMPACK_MARINE)}, r.REventList.AbilitiesSeen)
        Assert.Equal({CUInt(UpgradeCodes.STIMPACK)}, r.REventList.UpgradesSeen)
        Assert.Equal({CUInt(UnitCodes.MARINE)}, alice.UnitsSeen)
        Assert.Equal({CUInt(AbilityCodes.STIMPACK_MARINE)}, alice.AbilitiesSeen)
        ' A player with no upgrades holds the single 0 that marks an empty list, and the example's
        ' Names drops it.
        Assert.Equal({0UI}, alice.UpgradesSeen)
        Assert.Equal({CUInt(UpgradeCodes.STIMPACK)}, bob.UpgradesSeen)
        ' Bob's last event carries 9, and Alice is expected to win. In RuleTests, the lone person
        ' sending 9 gives UNDETERMINED instead.
        Assert.Equal("Alice", r.REventList.Winner)
    End Sub

    <Fact>
    Sub ReadsChat()
        ' &H40 reads as 16, and 1 followed by &HF0 reads as 240 (see TimeStampsOfOneToFourBytes).
        ' The stamps add up to 16 and 256, which are shown as 00:01 and 00:16 at sixteen to a
        ' second. The ping's stamp is 0, so it stays at 00:16.
        Dim messages = B(&H40, 1, 0, 5, "hello", 1, &HF0, 2, 0, 2, "gg", 0, 2, &H83, 1, 2, 3, 4, &HA, &HB, &HC, &HD)
        Dim m As Message() = New Replay(Pack(TwoPeopleInfo(), B(0, &H21, 5), messages)).RMessageList.Messages
        Assert.Equal({"[00:01] Alice: hello", "[00:16] Bob: gg", "[00:16] Bob: PING AT X:01 02 03 04  Y: 0A 0B 0C 0D "},
                     m.Select(Function(x) x.ToString))
    End Sub

    <Fact>
    Sub LoadsMapImage()
        Dim jpg As New IO.MemoryStream
        Using bmp As New Bitmap(4, 3)
            bmp.Save(jpg, Imaging.ImageFormat.Jpeg)
        End Using
        Dim path = Pack(TwoPeopleInfo(), B(0, &H21, 5), B(0), image:=jpg.ToArray)
        Dim r As New Replay(path)
        ' Before LoadMapImage is called, reading MapImage is expected to throw.
        Assert.ThrowsAny(Of Exception)(Function() r.MapImage)
        ' This snapshot lets the test check that LoadMapImage leaves no new tmp*.tmp files behind.
        Dim tempFiles = IO.Directory.GetFiles(IO.Path.GetTempPath(), "tmp*.tmp")
        r.LoadMapImage(path)
        Assert.Equal(New Size(4, 3), r.MapImage.Size)
        Assert.Empty(IO.Directory.GetFiles(IO.Path.GetTempPath(), "tmp*.tmp").Except(tempFiles))
        ' OpenFiles reads /proc/self/fd, so this check that the archive is no longer held open
        ' works only on Linux.
        Assert.DoesNotContain(path, OpenFiles())
    End Sub

    <Fact>
    Sub DisposeReleasesParts()
        Dim r As New Replay(Pack(TwoPeopleInfo(), B(0, &H21, 5), B(0)))
        r.Dispose()
        Assert.Null(r.RMapInfo)
        Assert.Null(r.REventList)
        Assert.Null(r.RMessageList)
        Assert.Null(r.RPlayerList)
        Assert.Equal(0UI, r.ReplayLength)
    End Sub

    <Fact>
    Sub MissingFileThrows()
        ' The path does not exist, and the test expects exactly FileNotFoundException rather than
        ' a subtype or some other error.
        Assert.Throws(Of IO.FileNotFoundException)(Function() New Replay("/no/such.SC2Replay"))
    End Sub
End Class
