Imports System.Drawing
Imports MpqLib

Public Class Replay
    Private Const INFO_FILE As String = "replay.info"
    Private Const MESSAGE_FILE As String = "replay.message.events"
    Private Const EVENT_FILE As String = "replay.game.events"
    Private Const SYNC_FILE As String = "replay.sync.events"
    Private Const IMG_FILE As String = "save.jpg"

    Public RMapInfo As MapInfo
    Public REventList As EventList
    Public RMessageList As MessageList
    Public RPlayerList As PlayerList

    ''' <summary>
    ''' Stored as a whole number derived from the sync file size and narrowed to UInteger by
    ''' ReplayLength.
    ''' </summary>
    Private iReplayLength As Double
    Private oMapImage As Image

    Public ReadOnly Property ReplayLength() As UInteger
        Get
            Return iReplayLength
        End Get
    End Property

    Public ReadOnly Property MapImage() As Image
        Get
            If oMapImage Is Nothing Then
                Throw New Exception("No Image Loaded.  Use the public LoadMapImage Function First!")
            Else
                Return oMapImage
            End If
        End Get
    End Property

    Public Sub New(ByVal sFile As String)
        Initialize(sFile)
    End Sub

    Public Sub Dispose()
        RMapInfo.Dispose()
        RMapInfo = Nothing
        REventList.Dispose()
        REventList = Nothing
        RMessageList.Dispose()
        RMessageList = Nothing
        RPlayerList.Dispose()
        RPlayerList = Nothing

        iReplayLength = 0
        If Not (oMapImage Is Nothing) Then
            oMapImage.Dispose()
        End If
    End Sub

    Private Function Initialize(ByVal sFile As String)
        If Not System.IO.File.Exists(sFile) Then
            Throw New System.IO.FileNotFoundException("REPLAY FILE NOT FOUND.")
        End If
        Dim RArch As Mpq.CArchive = New MpqLib.Mpq.CArchive(sFile)

        Try
            Dim bBuffer() As Byte
            Dim RFStrm As Mpq.CFileStream = New Mpq.CFileStream(RArch, INFO_FILE)
            ' ReDim to Length gives one extra element, so each buffer ends with a zero byte that
            ' Read never fills.
            ReDim bBuffer(RFStrm.Length)

            Dim RFileInfo As Mpq.CFileInfo = RArch.FindFiles(SYNC_FILE)(0)
            ' For example, a size of 6400 gives 100 + 1 = 101; a size of 6432 gives 100.5, which
            ' CLng rounds to even (100), so the length is also 101.
            iReplayLength = CLng(RFileInfo.Size / 64) + 1

            RFStrm.Read(bBuffer, 0, RFStrm.Length)
            RFStrm.Close()
            RFStrm.Dispose()

            RMapInfo = New MapInfo(bBuffer)
            RPlayerList = New PlayerList(bBuffer)

            RFStrm = New Mpq.CFileStream(RArch, EVENT_FILE)
            ReDim bBuffer(RFStrm.Length)
            RFStrm.Read(bBuffer, 0, RFStrm.Length)
            RFStrm.Close()
            RFStrm.Dispose()
            REventList = New EventList(bBuffer, RPlayerList)

            RFileInfo = RArch.FindFiles(MESSAGE_FILE)(0)
            ' A message file of at most one byte gets an empty MessageList instead of being
            ' parsed.
            If RFileInfo.Size > 1 Then
                RFStrm = New Mpq.CFileStream(RArch, MESSAGE_FILE)
                ReDim bBuffer(RFStrm.Length)
                RFStrm.Read(bBuffer, 0, RFStrm.Length)
                RFStrm.Close()
                RFStrm.Dispose()
                If bBuffer.Length > 1 Then
                    RMessageList = New MessageList(bBuffer, RPlayerList)
                End If
            Else
                RMessageList = New MessageList
            End If

            ' Runs after EventList and MessageList, which both receive RPlayerList, so it uses the
            ' event counts held at that point.
            RPlayerList.CalculateAPMs(CUInt(iReplayLength))
        Finally
            ' Closing in Finally releases the archive while any parsing exception still propagates
            ' to the constructor's caller.
            RArch.Close()
            RArch.Dispose()
        End Try

        Return False
    End Function

    Public Sub LoadMapImage(ByVal sFile As String)
        If Not System.IO.File.Exists(sFile) Then
            Throw New System.IO.FileNotFoundException("REPLAY FILE NOT FOUND.")
        End If
        Dim RArch As Mpq.CArchive = New MpqLib.Mpq.CArchive(sFile)
        Dim sTmpFile As String = System.IO.Path.GetTempFileName
        Try
            RArch.ExportFile(IMG_FILE, sTmpFile)
            ' Read from memory, so that the temporary file is not held by the image and can go.
            oMapImage = Image.FromStream(New System.IO.MemoryStream(System.IO.File.ReadAllBytes(sTmpFile)))
        Finally
            RArch.Close()
            RArch.Dispose()
            ' The temporary file is removed even if export or decoding fails.
            System.IO.File.Delete(sTmpFile)
        End Try
    End Sub
End Class
