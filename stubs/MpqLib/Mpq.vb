' Stand-in for the outside MpqLib library, which no package registry here serves. It holds only
' the members that ReplayLib calls and hands the work on to StormLib (Debian's libstorm9).
Namespace Mpq
    Friend Module StormLib
        Public Const STREAM_FLAG_READ_ONLY As UInteger = &H100
        Public Const SFILE_OPEN_FROM_MPQ As UInteger = 0

        Public Declare Ansi Function SFileOpenArchive Lib "libstorm.so.9" (ByVal szMpqName As String, ByVal dwPriority As UInteger, ByVal dwFlags As UInteger, ByRef phMpq As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
        Public Declare Ansi Function SFileCloseArchive Lib "libstorm.so.9" (ByVal hMpq As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
        Public Declare Ansi Function SFileOpenFileEx Lib "libstorm.so.9" (ByVal hMpq As IntPtr, ByVal szFileName As String, ByVal dwSearchScope As UInteger, ByRef phFile As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
        Public Declare Ansi Function SFileGetFileSize Lib "libstorm.so.9" (ByVal hFile As IntPtr, ByRef pdwFileSizeHigh As UInteger) As UInteger
        Public Declare Ansi Function SFileReadFile Lib "libstorm.so.9" (ByVal hFile As IntPtr, ByVal lpBuffer() As Byte, ByVal dwToRead As UInteger, ByRef pdwRead As UInteger, ByVal lpOverlapped As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
        Public Declare Ansi Function SFileCloseFile Lib "libstorm.so.9" (ByVal hFile As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
        Public Declare Ansi Function SFileExtractFile Lib "libstorm.so.9" (ByVal hMpq As IntPtr, ByVal szToExtract As String, ByVal szExtracted As String, ByVal dwSearchScope As UInteger) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Module

    Public Class CFileInfo
        Public Size As Long
    End Class

    Public Class CArchive
        Friend Handle As IntPtr

        Public Sub New(ByVal sPath As String)
            If Not SFileOpenArchive(sPath, 0, STREAM_FLAG_READ_ONLY, Handle) Then
                Throw New IO.IOException("Cannot open MPQ archive " & sPath)
            End If
        End Sub

        ''' <summary>
        ''' Gives the named file with its unpacked size, or no entry when the archive lacks it.
        ''' </summary>
        Public Function FindFiles(ByVal sName As String) As CFileInfo()
            Dim hFile As IntPtr
            If Not SFileOpenFileEx(Handle, sName, SFILE_OPEN_FROM_MPQ, hFile) Then
                Return New CFileInfo() {}
            End If
            Dim oInfo As New CFileInfo
            oInfo.Size = SFileGetFileSize(hFile, 0)
            SFileCloseFile(hFile)
            Return New CFileInfo() {oInfo}
        End Function

        Public Sub ExportFile(ByVal sName As String, ByVal sDestination As String)
            If Not SFileExtractFile(Handle, sName, sDestination, SFILE_OPEN_FROM_MPQ) Then
                Throw New IO.IOException("Cannot export " & sName)
            End If
        End Sub

        Public Sub Close()
            If Handle <> IntPtr.Zero Then SFileCloseArchive(Handle)
            Handle = IntPtr.Zero
        End Sub

        Public Sub Dispose()
            Close()
        End Sub
    End Class

    Public Class CFileStream
        Private hFile As IntPtr
        Private iLength As Long

        Public Sub New(ByVal oArchive As CArchive, ByVal sName As String)
            If Not SFileOpenFileEx(oArchive.Handle, sName, SFILE_OPEN_FROM_MPQ, hFile) Then
                Throw New IO.FileNotFoundException("Cannot open " & sName & " in the MPQ archive")
            End If
            iLength = SFileGetFileSize(hFile, 0)
        End Sub

        Public ReadOnly Property Length() As Long
            Get
                Return iLength
            End Get
        End Property

        ''' <summary>
        ''' Reads up to iCount bytes into bBuffer from iOffset on and gives how many were read.
        ''' </summary>
        Public Function Read(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iCount As Integer) As Integer
            Dim bRead(Math.Max(iCount, 1) - 1) As Byte
            Dim iRead As UInteger = 0
            SFileReadFile(hFile, bRead, iCount, iRead, IntPtr.Zero)
            Array.Copy(bRead, 0, bBuffer, iOffset, iRead)
            Return iRead
        End Function

        Public Sub Close()
            If hFile <> IntPtr.Zero Then SFileCloseFile(hFile)
            hFile = IntPtr.Zero
        End Sub

        Public Sub Dispose()
            Close()
        End Sub
    End Class
End Namespace
