' Stand-in for OpusOggWriteStream of the Concentus.Oggfile package (not served): encodes 16-bit PCM
' with a Concentus Opus encoder in 20 ms packets and writes them as an Ogg Opus stream (RFC 7845:
' OpusHead and OpusTags headers, audio pages with granule positions and Ogg CRCs).
Imports System.IO
Imports System.Text
Imports Concentus.Structs

Namespace Concentus.Oggfile
    Public Class OpusOggWriteStream
        Private Const FRAME_MS As Integer = 20
        ' An Opus packet of 20 ms has at most 1275 bytes (6 lacing values), so a page stays under 255.
        Private Const PACKETS_PER_PAGE As Integer = 25
        Private Shared ReadOnly _CrcTable As UInteger() = BuildCrcTable()

        Private ReadOnly _Encoder As OpusEncoder
        Private ReadOnly _Output As Stream
        Private ReadOnly _Channels As Integer
        Private ReadOnly _FrameSamples As Integer
        Private ReadOnly _PreSkip As Integer
        Private ReadOnly _Serial As Integer = New Random().Next()
        Private ReadOnly _Pending As New List(Of Short)
        Private ReadOnly _PagePackets As New List(Of Byte())
        Private _PageSequence As Integer
        Private _Granule As Long
        Private _Finished As Boolean

        ''' <summary>
        ''' This stub's constructor takes only the encoder and the output stream. The package's
        ''' constructor also accepts optional file tags and an input sample rate, and it resamples
        ''' input given at that rate. Here, samples must already be at the encoder's rate, and the
        ''' OpusTags header carries only the vendor string and no comments.
        ''' </summary>
        Public Sub New(encoder As OpusEncoder, outputStream As Stream)
            _Encoder = encoder
            _Output = outputStream
            _Channels = encoder.NumChannels
            _FrameSamples = encoder.SampleRate * FRAME_MS \ 1000
            _PreSkip = encoder.Lookahead * 48000 \ encoder.SampleRate
            _Granule = _PreSkip
            WriteHeaders()
        End Sub

        ''' <summary>Takes interleaved samples at the encoder's rate and channel count.</summary>
        Public Sub WriteSamples(samples As Short(), offset As Integer, count As Integer)
            If _Finished Then Throw New InvalidOperationException("The stream has been finished")
            For index As Integer = offset To offset + count - 1
                _Pending.Add(samples(index))
            Next
            Do While _Pending.Count >= _FrameSamples * _Channels
                EncodeFrame(_Pending.GetRange(0, _FrameSamples * _Channels).ToArray())
                _Pending.RemoveRange(0, _FrameSamples * _Channels)
            Loop
        End Sub

        ''' <summary>Encodes what is left (padded with silence) and ends the stream; the granule of the
        ''' last page marks where the real audio ends.</summary>
        Public Sub Finish()
            If _Finished Then Return
            Dim realGranule As Long = _Granule + (_Pending.Count \ _Channels) * 48000L \ _Encoder.SampleRate
            If _Pending.Count > 0 Then
                Dim lastFrame(_FrameSamples * _Channels - 1) As Short
                _Pending.CopyTo(lastFrame)
                _Pending.Clear()
                EncodeFrame(lastFrame)
            End If
            _Granule = realGranule
            WritePage(_PagePackets, 4, _Granule)
            _PagePackets.Clear()
            _Output.Flush()
            _Finished = True
        End Sub

        Private Sub EncodeFrame(frame As Short())
            Dim packet(3999) As Byte
            Dim length As Integer = _Encoder.Encode(frame, 0, _FrameSamples, packet, 0, packet.Length)
            Array.Resize(packet, length)
            _PagePackets.Add(packet)
            _Granule += _FrameSamples * 48000L \ _Encoder.SampleRate
            If _PagePackets.Count >= PACKETS_PER_PAGE Then
                WritePage(_PagePackets, 0, _Granule)
                _PagePackets.Clear()
            End If
        End Sub

        Private Sub WriteHeaders()
            Using head As New MemoryStream(), writer As New BinaryWriter(head)
                writer.Write(Encoding.ASCII.GetBytes("OpusHead"))
                writer.Write(CByte(1))
                writer.Write(CByte(_Channels))
                writer.Write(CUShort(_PreSkip))
                writer.Write(CUInt(_Encoder.SampleRate))
                writer.Write(CShort(0))
                writer.Write(CByte(0))
                WritePage({head.ToArray()}, 2, 0)
            End Using
            Dim vendor As Byte() = Encoding.UTF8.GetBytes("Concentus")
            Using tags As New MemoryStream(), writer As New BinaryWriter(tags)
                writer.Write(Encoding.ASCII.GetBytes("OpusTags"))
                writer.Write(vendor.Length)
                writer.Write(vendor)
                writer.Write(0)
                WritePage({tags.ToArray()}, 0, 0)
            End Using
        End Sub

        ''' <summary>headerType: 2 starts the stream, 4 ends it.</summary>
        Private Sub WritePage(packets As IList(Of Byte()), headerType As Byte, granule As Long)
            Dim lacing As New List(Of Byte)
            For Each packet As Byte() In packets
                For segment As Integer = 1 To packet.Length \ 255
                    lacing.Add(255)
                Next
                lacing.Add(CByte(packet.Length Mod 255))
            Next
            Using page As New MemoryStream(), writer As New BinaryWriter(page)
                writer.Write(Encoding.ASCII.GetBytes("OggS"))
                writer.Write(CByte(0))
                writer.Write(headerType)
                writer.Write(granule)
                writer.Write(_Serial)
                writer.Write(_PageSequence)
                writer.Write(0)
                writer.Write(CByte(lacing.Count))
                writer.Write(lacing.ToArray())
                For Each packet As Byte() In packets
                    writer.Write(packet)
                Next
                Dim bytes As Byte() = page.ToArray()
                BitConverter.GetBytes(Crc(bytes)).CopyTo(bytes, 22)
                _Output.Write(bytes, 0, bytes.Length)
            End Using
            _PageSequence += 1
        End Sub

        Private Shared Function Crc(bytes As Byte()) As UInteger
            Dim value As UInteger = 0
            For Each b As Byte In bytes
                value = (value << 8) Xor _CrcTable(CInt((value >> 24) Xor b))
            Next
            Return value
        End Function

        Private Shared Function BuildCrcTable() As UInteger()
            Dim table(255) As UInteger
            For index As Integer = 0 To 255
                Dim value As UInteger = CUInt(index) << 24
                For bit As Integer = 0 To 7
                    value = If((value And &H80000000UI) <> 0, (value << 1) Xor &H4C11DB7UI, value << 1)
                Next
                table(index) = value
            Next
            Return table
        End Function
    End Class
End Namespace
