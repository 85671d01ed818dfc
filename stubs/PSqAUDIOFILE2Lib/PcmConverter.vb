' Part of the PSq audio COM library stand-ins: converts interleaved 16-bit PCM to another channel
' count and sample rate. The rate change is handed on to NAudio's WDL resampler; one converter per
' stream keeps the resampler's state from block to block.
Imports NAudio.Dsp

<Assembly: Runtime.CompilerServices.InternalsVisibleTo("PSqAUDIOCOMPRESS2Lib")>

Namespace PSqAUDIOFILE2Lib
    Friend Class PcmConverter
        Private ReadOnly _InChannels As Integer
        Private ReadOnly _OutChannels As Integer
        Private ReadOnly _RateRatio As Double
        Private ReadOnly _Resampler As WdlResampler

        Public Sub New(inRate As Integer, inChannels As Integer, outRate As Integer, outChannels As Integer)
            _InChannels = Math.Max(1, inChannels)
            _OutChannels = Math.Max(1, outChannels)
            _RateRatio = outRate / Math.Max(1, inRate)
            If inRate <> outRate Then
                _Resampler = New WdlResampler()
                _Resampler.SetMode(True, 2, False)
                _Resampler.SetFilterParms()
                _Resampler.SetFeedMode(True)
                _Resampler.SetRates(inRate, outRate)
            End If
        End Sub

        ''' <summary>Mono is copied to every output channel; several channels mixed to mono are averaged.</summary>
        Public Function Convert(samples As Short()) As Short()
            Dim frames As Integer = samples.Length \ _InChannels
            Dim mapped(frames * _OutChannels - 1) As Single
            For frame As Integer = 0 To frames - 1
                For channel As Integer = 0 To _OutChannels - 1
                    Dim value As Single
                    If _OutChannels = 1 AndAlso _InChannels > 1 Then
                        For source As Integer = 0 To _InChannels - 1
                            value += samples(frame * _InChannels + source)
                        Next
                        value /= _InChannels
                    Else
                        value = samples(frame * _InChannels + channel Mod _InChannels)
                    End If
                    mapped(frame * _OutChannels + channel) = value / 32768.0F
                Next
            Next
            If _Resampler Is Nothing OrElse frames = 0 Then Return ToShorts(mapped, mapped.Length)

            Dim inBuffer As Single() = Nothing
            Dim inOffset As Integer
            _Resampler.ResamplePrepare(frames, _OutChannels, inBuffer, inOffset)
            Array.Copy(mapped, 0, inBuffer, inOffset, mapped.Length)
            Dim maxFrames As Integer = CInt(Math.Ceiling(frames * _RateRatio)) + 16
            Dim resampled(maxFrames * _OutChannels - 1) As Single
            Dim produced As Integer = _Resampler.ResampleOut(resampled, 0, frames, maxFrames, _OutChannels)
            Return ToShorts(resampled, produced * _OutChannels)
        End Function

        Public Shared Function ToShorts(values As Single(), count As Integer) As Short()
            Dim result(count - 1) As Short
            For index As Integer = 0 To count - 1
                result(index) = CShort(Math.Max(-32768.0F, Math.Min(32767.0F, Math.Round(values(index) * 32768.0F))))
            Next
            Return result
        End Function
    End Class
End Namespace
