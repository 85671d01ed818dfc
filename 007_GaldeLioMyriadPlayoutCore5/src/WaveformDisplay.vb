Imports GaldeLio.Multimedia5

''' <summary>
''' Draws a media item's waveform from its peak file: the part from CurrentViewStart (media time)
''' lasting CurrentViewLength, across the control's width, each channel's peaks mirrored about the
''' middle in the Foreground brush. UpdateDisplay redraws after the peak file or the view changed.
''' </summary>
Public Class WaveformDisplay
    Inherits Control

    ''' <summary>
    ''' A second Tag: a binding on it (with NotifyOnTargetUpdated) tells the owner when the value it
    ''' follows changes, so the waveform can be redrawn.
    ''' </summary>
    Public Shared ReadOnly Tag2Property As DependencyProperty = DependencyProperty.Register("Tag2", GetType(Object), GetType(WaveformDisplay))

    Public Property Tag2 As Object
        Get
            Return GetValue(Tag2Property)
        End Get
        Set(value As Object)
            SetValue(Tag2Property, value)
        End Set
    End Property

    Public Property PeakFile As PeakFile
    Public Property CurrentViewStart As TimeSpan
    Public Property CurrentViewLength As TimeSpan

    ''' <summary>The peaks drawn last, one per pixel column (maximum of the channels, 0 to 1).</summary>
    Private _Peaks As Double() = {}
    Private _DrawnStart As TimeSpan
    Private _DrawnLength As TimeSpan
    Private _DrawnPeakFile As PeakFile
    Private _DrawnWidth As Integer

    Public Sub New()
        Foreground = Brushes.SteelBlue
    End Sub

    ''' <summary>
    ''' Reads the peaks of the view again when the peak file, the view or the width changed (always
    ''' with force), and redraws.
    ''' </summary>
    Public Sub UpdateDisplay(force As Boolean)
        Dim width = CInt(Math.Max(ActualWidth, 0))
        If force OrElse PeakFile IsNot _DrawnPeakFile OrElse CurrentViewStart <> _DrawnStart OrElse CurrentViewLength <> _DrawnLength OrElse width <> _DrawnWidth Then
            _Peaks = ReadPeaks(width)
            _DrawnPeakFile = PeakFile
            _DrawnStart = CurrentViewStart
            _DrawnLength = CurrentViewLength
            _DrawnWidth = width
        End If
        InvalidateVisual()
    End Sub

    Private Function ReadPeaks(width As Integer) As Double()
        If PeakFile Is Nothing OrElse width = 0 OrElse CurrentViewLength <= TimeSpan.Zero Then Return {}
        Dim header = PeakFile.CurrentHeader
        If header.AudioChannels <= 0 OrElse header.AudioSampleRate <= 0 Then Return {}
        Dim samples As Short() = Nothing
        Dim firstSample = CLng(Math.Max(CurrentViewStart.TotalSeconds, 0) * header.AudioSampleRate)
        Dim numberSamples = CLng(CurrentViewLength.TotalSeconds * header.AudioSampleRate)
        If Not PeakFile.GetSamples(firstSample, numberSamples, samples) OrElse samples.Length = 0 Then Return {}

        Dim frames = samples.Length \ header.AudioChannels
        Dim peaks(width - 1) As Double
        For x = 0 To width - 1
            ' Each column takes the loudest peak of the frames that fall in it.
            Dim fromFrame = CInt(CLng(x) * frames \ width), toFrame = CInt(Math.Max(CLng(x + 1) * frames \ width, fromFrame + 1))
            For frame = fromFrame To Math.Min(toFrame, frames) - 1
                For channel = 0 To header.AudioChannels - 1
                    peaks(x) = Math.Max(peaks(x), Math.Abs(CInt(samples(frame * header.AudioChannels + channel))) / 32768.0)
                Next
            Next
        Next
        Return peaks
    End Function

    Protected Overrides Sub OnRenderSizeChanged(sizeInfo As SizeChangedInfo)
        MyBase.OnRenderSizeChanged(sizeInfo)
        UpdateDisplay(False)
    End Sub

    Protected Overrides Sub OnRender(drawingContext As DrawingContext)
        MyBase.OnRender(drawingContext)
        If Background IsNot Nothing Then drawingContext.DrawRectangle(Background, Nothing, New Rect(RenderSize))
        If _Peaks.Length = 0 Then Return
        Dim middle = ActualHeight / 2
        Dim geometry As New StreamGeometry
        Using context = geometry.Open()
            For x = 0 To _Peaks.Length - 1
                Dim height = Math.Max(_Peaks(x) * middle, 0.5)
                context.BeginFigure(New Point(x + 0.5, middle - height), False, False)
                context.LineTo(New Point(x + 0.5, middle + height), True, False)
            Next
        End Using
        geometry.Freeze()
        drawingContext.DrawGeometry(Nothing, New Pen(Foreground, 1), geometry)
    End Sub

End Class
