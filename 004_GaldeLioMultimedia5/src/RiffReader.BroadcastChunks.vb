Imports System.IO
Imports System.Runtime.InteropServices
Imports GaldeLio.Multimedia5.Multimedia5Shared

''' <summary>
''' The broadcast chunks of a RIFF WAVE file that the media engine's file reader takes its
''' metadata from: the AES46 "cart" chunk (fixed fields, then its tag text) and the EBU "bext"
''' chunk (fixed fields, then the coding history).
''' </summary>
Partial Public Class RiffReader
    Public ReadOnly Property HasCartChunk As Boolean
    Public ReadOnly Property CartChunk As CARTCHUNK
    Public ReadOnly Property CartChunkTagText As String = ""
    Public ReadOnly Property HasBextChunk As Boolean
    Public ReadOnly Property BextChunk As BEXTCHUNK
    Public ReadOnly Property BextChunkCodingHistory As String = ""

    Private Sub ResetBroadcastChunks()
        _HasCartChunk = False
        _CartChunkTagText = ""
        _HasBextChunk = False
        _BextChunkCodingHistory = ""
    End Sub

    ''' <summary>
    ''' Takes a cart or bext chunk whose data starts at the reader's position; other chunks are
    ''' left alone.
    ''' </summary>
    Private Sub ReadBroadcastChunk(chunkId As String, reader As BinaryReader, chunkSize As Long)
        Select Case chunkId
            Case "cart"
                Dim text As String = Nothing
                _CartChunk = ReadChunkStructure(Of CARTCHUNK)(reader, chunkSize, text)
                _CartChunkTagText = text
                _HasCartChunk = True
            Case "bext"
                Dim text As String = Nothing
                _BextChunk = ReadChunkStructure(Of BEXTCHUNK)(reader, chunkSize, text)
                _BextChunkCodingHistory = text
                _HasBextChunk = True
        End Select
    End Sub

    ''' <summary>
    ''' The chunk's fixed part as a T (missing bytes read as zero) and the text after it, without
    ''' its NUL padding.
    ''' </summary>
    Private Shared Function ReadChunkStructure(Of T As Structure)(reader As BinaryReader, chunkSize As Long, ByRef trailingText As String) As T
        Dim data As Byte() = reader.ReadBytes(CInt(chunkSize))
        Dim fixedSize As Integer = Marshal.SizeOf(GetType(T))
        Dim content(fixedSize - 1) As Byte
        Array.Copy(data, content, Math.Min(fixedSize, data.Length))
        trailingText = If(data.Length > fixedSize, Text.Encoding.ASCII.GetString(data, fixedSize, data.Length - fixedSize).TrimEnd(Chr(0)), "")
        Dim pinned As GCHandle = GCHandle.Alloc(content, GCHandleType.Pinned)
        Try
            Return Marshal.PtrToStructure(Of T)(pinned.AddrOfPinnedObject())
        Finally
            pinned.Free()
        End Try
    End Function
End Class
