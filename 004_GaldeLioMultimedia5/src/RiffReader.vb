Imports System.IO

''' <summary>
''' Reads the chunk list of a RIFF WAVE file and keeps the Scott Studios "scot" chunk when there is
''' one.
''' </summary>
Public Class RiffReader
    Public ReadOnly Property HasScotChunk As Boolean
    Public ReadOnly Property ScotChunk As ScotRIFFChunk

    ''' <summary>
    ''' Returns False when the file is missing or is not a RIFF WAVE file.
    ''' </summary>
    Public Function LoadFromFile(filename As String) As Boolean
        _HasScotChunk = False
        ResetBroadcastChunks()
        Try
            Using reader As New BinaryReader(File.OpenRead(filename))
                If Text.Encoding.ASCII.GetString(reader.ReadBytes(4)) <> "RIFF" Then Return False
                reader.ReadInt32()
                If Text.Encoding.ASCII.GetString(reader.ReadBytes(4)) <> "WAVE" Then Return False
                Do While reader.BaseStream.Length - reader.BaseStream.Position >= 8
                    Dim chunkId As String = Text.Encoding.ASCII.GetString(reader.ReadBytes(4))
                    Dim chunkSize As Long = reader.ReadUInt32()
                    Dim dataStart As Long = reader.BaseStream.Position
                    If chunkId = "scot" Then
                        _ScotChunk = ReadChunkStructure(Of ScotRIFFChunk)(reader, chunkSize, Nothing)
                        _HasScotChunk = True
                    End If
                    ReadBroadcastChunk(chunkId, reader, chunkSize)
                    ' Chunks are padded to an even length.
                    reader.BaseStream.Position = dataStart + chunkSize + (chunkSize And 1)
                Loop
            End Using
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
End Class
