''' <summary>
''' Prints what a replay holds: ReplayInfo.exe path-to-replay
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        ' Exactly one argument is accepted. The exit code is 2 for wrong usage, 1 when the file is
        ' not found, and 0 after a full print.
        If args.Length <> 1 Then
            Console.WriteLine("Usage: ReplayInfo.exe path-to-replay")
            Return 2
        End If
        Dim r As Replay
        ' Only a missing file is caught and reported here. Any other exception from opening the
        ' replay ends the program.
        Try
            r = New Replay(args(0))
        Catch ex As IO.FileNotFoundException
            Console.WriteLine(ex.Message)
            Return 1
        End Try

        Console.WriteLine("Map:        " & r.RMapInfo.MapName)
        Console.WriteLine("Map path:   " & r.RMapInfo.MapPath)
        Console.WriteLine("Client:     " & r.RMapInfo.Client)
        ' The casts make ToString print the enum member's name. A number with no member in the
        ' enum prints as the number itself.
        Console.WriteLine("Game type:  " & CType(r.RMapInfo.GameType, GameTypes).ToString)
        Console.WriteLine("Game speed: " & CType(r.RMapInfo.GameSpeed, GameSpeeds).ToString)
        Console.WriteLine("Length:     " & r.ReplayLength & " s")
        Console.WriteLine("Events:     " & r.REventList.Events)
        Console.WriteLine("Winner:     " & r.REventList.Winner)

        ' Each player gets a block of its own, and the seen lists for the whole replay follow
        ' after all the players.
        For Each p As Player In r.RPlayerList.Players
            Console.WriteLine()
            Console.WriteLine("Player " & p.Name & ": " & p.Race & ", " & CType(p.PlayerType, PlayerTypes).ToString & ", " & p.Color.ToString)
            Console.WriteLine("  Events " & p.Events & ", APM " & p.APM)
            Console.WriteLine("  Units:     " & Names(GetType(UnitCodes), p.UnitsSeen))
            Console.WriteLine("  Abilities: " & Names(GetType(AbilityCodes), p.AbilitiesSeen))
            Console.WriteLine("  Upgrades:  " & Names(GetType(UpgradeCodes), p.UpgradesSeen))
        Next

        Console.WriteLine()
        Console.WriteLine("Units seen:     " & Names(GetType(UnitCodes), r.REventList.UnitsSeen))
        Console.WriteLine("Abilities seen: " & Names(GetType(AbilityCodes), r.REventList.AbilitiesSeen))
        Console.WriteLine("Upgrades seen:  " & Names(GetType(UpgradeCodes), r.REventList.UpgradesSeen))

        Console.WriteLine()
        Console.WriteLine("Messages:")
        For Each m As Message In r.RMessageList.Messages
            Console.WriteLine("  " & m.ToString)
        Next

        Console.WriteLine()
        ' Any exception, whether from loading the image or from reading MapImage, is reported as a
        ' replay without a map image.
        Try
            r.LoadMapImage(args(0))
            Console.WriteLine("Map image:  " & r.MapImage.Width & " x " & r.MapImage.Height)
        Catch ex As Exception
            Console.WriteLine("The replay has no map image.")
        End Try
        ' The tests show that Dispose sets the parsed parts to Nothing, so r must not be read
        ' after this point.
        r.Dispose()
        Return 0
    End Function

    ''' <summary>
    ''' The codes by their names in the enum; the 0 that marks an empty list is left out.
    ''' </summary>
    Function Names(codes As Type, seen As UInteger()) As String
        ' A code with no member in the enum gets Nothing from GetName, and String.Join prints that
        ' as empty. A list of just {0}, which a player with no upgrades has, prints as an empty
        ' string.
        Return String.Join(", ", seen.Where(Function(c) c <> 0).Select(Function(c) [Enum].GetName(codes, c)))
    End Function
End Module
