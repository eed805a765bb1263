''' <summary>
''' Makes replay parts by hand, as ../shared/FORMATS.md lays them out, and packs them with smpq.
''' </summary>
Friend Module Parts
    ''' <summary>
    ''' Joins strings (a byte a character), numbers (a byte each) and byte arrays.
    ''' </summary>
    Function B(ParamArray items() As Object) As Byte()
        Dim l As New List(Of Byte)
        For Each o In items
            If TypeOf o Is String Then
                For Each c In CStr(o)
                    l.Add(AscW(c))
                Next
            ElseIf TypeOf o Is Byte() Then
                l.AddRange(o)
            Else
                l.Add(o)
            End If
        Next
        Return l.ToArray
    End Function

    Function Zeros(n As Integer) As Byte()
        Return New Byte(n - 1) {}
    End Function

    Function Map(Optional name As String = "Lost Temple") As Byte()
        Return B("Dflt", &H31, 0, 4, Zeros(11), 12, "Maps/Big/Map", "s2ma", 0, "EUR", Zeros(4), 11, name, 0)
    End Function

    ''' <summary>
    ''' byte 0, the start list, the map, zeros up to byte 160, then the end list.
    ''' </summary>
    Function Info(startList As Byte(), endList As Byte(), Optional mapPart As Byte() = Nothing) As Byte()
        Dim head = B(0, startList, 0, If(mapPart, Map()))
        Return B(head, Zeros(160 - head.Length), endList)
    End Function

    ''' <summary>
    ''' Alice (Terran) and Bob (Protoss) are people, Carl an observer.
    ''' </summary>
    Function TwoPeopleInfo() As Byte()
        Return Info(B(5, "Alice", Zeros(5), 3, "Bob", Zeros(5), 4, "Carl", Zeros(5)),
                    B(5, "Alice", 1, &HD0, 1, "255,180,20,20", 3, "Bob", 1, &H50, 1, "255,0,66,255"))
    End Function

    ''' <summary>
    ''' An ability event with the 24-bit code at type+5..type+7.
    ''' </summary>
    Function Ability(player As Byte, code As Integer) As Byte()
        Dim e = B(0, player, &HB, Zeros(32))
        e(7) = code >> 16 : e(8) = (code >> 8) And &HFF : e(9) = code And &HFF
        Return e
    End Function

    Declare Function readlink Lib "libc" (path As String, buf As Byte(), size As Integer) As Integer

    ''' <summary>
    ''' The paths of the files this process holds open, from /proc/self/fd.
    ''' </summary>
    Function OpenFiles() As String()
        Return IO.Directory.GetFiles("/proc/self/fd").Select(
            Function(fd)
                Dim buf(4095) As Byte
                Return Text.Encoding.UTF8.GetString(buf, 0, Math.Max(readlink(fd, buf, buf.Length), 0))
            End Function).ToArray
    End Function

    ''' <summary>
    ''' Writes the parts to a new folder and packs them; gives the archive's path.
    ''' </summary>
    Function Pack(info As Byte(), events As Byte(), messages As Byte(), Optional syncSize As Integer = 3776,
                  Optional image As Byte() = Nothing) As String
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(dir)
        IO.File.WriteAllBytes(IO.Path.Combine(dir, "replay.info"), info)
        IO.File.WriteAllBytes(IO.Path.Combine(dir, "replay.game.events"), events)
        IO.File.WriteAllBytes(IO.Path.Combine(dir, "replay.message.events"), messages)
        IO.File.WriteAllBytes(IO.Path.Combine(dir, "replay.sync.events"), Zeros(syncSize))
        Dim files = "replay.info replay.game.events replay.message.events replay.sync.events"
        If image IsNot Nothing Then
            IO.File.WriteAllBytes(IO.Path.Combine(dir, "save.jpg"), image)
            files &= " save.jpg"
        End If
        Dim p = Process.Start(New ProcessStartInfo("smpq", "-q -c test.SC2Replay " & files) With {
            .WorkingDirectory = dir, .UseShellExecute = False})
        p.WaitForExit()
        If p.ExitCode <> 0 Then Throw New Exception("smpq failed")
        Return IO.Path.Combine(dir, "test.SC2Replay")
    End Function
End Module
