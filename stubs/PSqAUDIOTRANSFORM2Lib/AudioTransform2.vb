' Stand-in for the PSq audio transform COM library (PSqAUDIOTRANSFORM2Lib): level conversions and
' in-place processing of interleaved 16-bit sample arrays laid out as ArrayChannels at
' ArrayFrequency.
Namespace PSqAUDIOTRANSFORM2Lib
    Public Class AudioTransform2
        Public Property SmoothTime As Integer
        Public Property SmoothLeftEnabled As Boolean
        Public Property SmoothRightEnabled As Boolean
        Public Property ArrayChannels As Integer = 2
        Public Property ArrayFrequency As Integer = 44100

        ''' <summary>100% is full scale (0 dB).</summary>
        Public Function DBToPercent(decibels As Double) As Single
            Return CSng(100 * Math.Pow(10, decibels / 20))
        End Function

        Public Function PercentToDB(percent As Single) As Single
            Return CSng(20 * Math.Log10(Math.Max(percent, 0.000001F) / 100))
        End Function

        ''' <summary>Second-order high-pass whose corner lies (geometrically) midway in the transition band
        ''' from startFrequency to endFrequency, run on each channel.</summary>
        Public Sub HighPassFilter(ByRef samples As Short(), startFrequency As Integer, endFrequency As Integer)
            Dim channels As Integer = Math.Max(1, ArrayChannels)
            Dim w0 As Double = 2 * Math.PI * Math.Sqrt(CDbl(startFrequency) * endFrequency) / ArrayFrequency
            Dim alpha As Double = Math.Sin(w0) / (2 * Math.Sqrt(0.5))
            Dim a0 As Double = 1 + alpha
            Dim b0 As Double = (1 + Math.Cos(w0)) / 2 / a0, b1 As Double = -(1 + Math.Cos(w0)) / a0, b2 As Double = b0
            Dim a1 As Double = -2 * Math.Cos(w0) / a0, a2 As Double = (1 - alpha) / a0
            For channel As Integer = 0 To channels - 1
                Dim x1, x2, y1, y2 As Double
                For index As Integer = channel To samples.Length - 1 Step channels
                    Dim x0 As Double = samples(index)
                    Dim y0 As Double = b0 * x0 + b1 * x1 + b2 * x2 - a1 * y1 - a2 * y2
                    x2 = x1 : x1 = x0 : y2 = y1 : y1 = y0
                    samples(index) = Clip(y0)
                Next
            Next
        End Sub

        ''' <summary>Removes the leading frames in which no channel reaches thresholdDB, keeping keepFrames of them.</summary>
        Public Sub TrimLeft(ByRef samples As Short(), thresholdDB As Single, keepFrames As Integer)
            Dim channels As Integer = Math.Max(1, ArrayChannels)
            Dim frames As Integer = samples.Length \ channels
            Dim first As Integer = 0
            Do While first < frames AndAlso Not IsAbove(samples, first, thresholdDB)
                first += 1
            Loop
            first = Math.Max(0, first - keepFrames)
            samples = samples.Skip(first * channels).ToArray()
        End Sub

        ''' <summary>Removes the trailing frames in which no channel reaches thresholdDB, keeping keepFrames of them.</summary>
        Public Sub TrimRight(ByRef samples As Short(), thresholdDB As Single, keepFrames As Integer)
            Dim channels As Integer = Math.Max(1, ArrayChannels)
            Dim frames As Integer = samples.Length \ channels
            Dim last As Integer = frames
            Do While last > 0 AndAlso Not IsAbove(samples, last - 1, thresholdDB)
                last -= 1
            Loop
            last = Math.Min(frames, last + keepFrames)
            samples = samples.Take(last * channels).ToArray()
        End Sub

        ''' <summary>Scales every sample by factorPercent (100 leaves it unchanged), clipping at full scale.</summary>
        Public Sub Amplify(ByRef samples As Short(), factorPercent As Single)
            For index As Integer = 0 To samples.Length - 1
                samples(index) = Clip(samples(index) * factorPercent / 100.0)
            Next
        End Sub

        ''' <summary>Mixes second into first, each at its volume in percent. The result has the length of first.</summary>
        Public Function MixArrays(first As Short(), firstVolume As Single, second As Short(), secondVolume As Single) As Short()
            Dim result(first.Length - 1) As Short
            For index As Integer = 0 To first.Length - 1
                Dim value As Double = first(index) * firstVolume / 100.0
                If index < second.Length Then value += second(index) * secondVolume / 100.0
                result(index) = Clip(value)
            Next
            Return result
        End Function

        Public Function DuplicateArray(samples As Short()) As Short()
            Return CType(samples.Clone(), Short())
        End Function

        Private Function IsAbove(samples As Short(), frame As Integer, thresholdDB As Single) As Boolean
            Dim channels As Integer = Math.Max(1, ArrayChannels)
            Dim threshold As Double = 32767 * DBToPercent(thresholdDB) / 100
            For channel As Integer = 0 To channels - 1
                If Math.Abs(CInt(samples(frame * channels + channel))) >= threshold Then Return True
            Next
            Return False
        End Function

        Private Shared Function Clip(value As Double) As Short
            Return CShort(Math.Max(-32768.0, Math.Min(32767.0, Math.Round(value))))
        End Function
    End Class
End Namespace
