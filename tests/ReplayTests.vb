Public Class ReplayTests
    <Fact>
    Sub OpensAReplay()
        Dim r As New Replay(Pack(TwoPeopleInfo(), B(0, &H21, 5), B(&H40, 1, 0, 2, "hi")))
        Assert.Equal("Lost Temple", r.RMapInfo.MapName)
        Assert.Equal("Maps\Big\Map", r.RMapInfo.MapPath)
        Assert.Equal("EUR", r.RMapInfo.Client)
        Assert.Equal(GameTypes.GAME_LADDER, CType(r.RMapInfo.GameType, GameTypes))
        Assert.Equal(GameSpeeds.SPEED_FASTER, CType(r.RMapInfo.GameSpeed, GameSpeeds))
        Assert.Equal(60UI, r.ReplayLength)
        Assert.Equal({"Alice", "Bob", "Carl"}, r.RPlayerList.Players.Select(Function(p) p.Name))
    End Sub
End Class
