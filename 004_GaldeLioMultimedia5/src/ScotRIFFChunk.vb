Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' The 424-byte "scot" chunk of a WAV file (Scott Studios broadcast data). The fields keep the
''' chunk's byte layout, so the structure is read straight from the file; the properties decode the
''' text, dates and times.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Ansi)>
Public Structure ScotRIFFChunk
    Public alter As Char
    ''' <summary>Flag bits: bit 0 and bit 4 mark a rotation file rather than audio.</summary>
    Public attrib As Char
    Public artnum As Short
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=43)> Private _Name() As Byte
    ''' <summary>Cart number (4), padding (1) and the length as text (5).</summary>
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=10)> Private _CartAndLength() As Byte
    Public startseconds As Short
    Public starthundredths As Short
    Public endseconds As Short
    Public endhundredths As Short
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)> Private _SDate() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)> Private _KDate() As Byte
    ''' <summary>Start and kill hours, recording type, sample rate, stereo and compression.</summary>
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=7)> Private _Format() As Byte
    ''' <summary>Tenths of a second from the start of the audio to the end-of-message point.</summary>
    Public eomstrt As Integer
    Public eomlen As Short
    ''' <summary>Extra flags, hooks, colours, voice track and dayparting data.</summary>
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=177)> Private _Extended() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=34)> Private _Artist() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=34)> Private _Trivia() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Private _Intro() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1)> Private _End() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Private _Year() As Byte
    ''' <summary>Recording details, levels, triggers and the fill-out to 424 bytes.</summary>
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=82)> Private _Rest() As Byte

    Public ReadOnly Property Name As String
        Get
            Return GetText(_Name)
        End Get
    End Property

    Public ReadOnly Property Artist As String
        Get
            Return GetText(_Artist)
        End Get
    End Property

    Public ReadOnly Property Trivia As String
        Get
            Return GetText(_Trivia)
        End Get
    End Property

    ''' <summary>Talk-up time in seconds, as text.</summary>
    Public ReadOnly Property Intro As String
        Get
            Return GetText(_Intro)
        End Get
    End Property

    ''' <summary>The kind of ending, one character such as "F" (fade) or "C" (cold).</summary>
    Public ReadOnly Property [End] As String
        Get
            Return GetText(_End)
        End Get
    End Property

    Public ReadOnly Property Year As Integer?
        Get
            Dim value As Integer
            If Integer.TryParse(GetText(_Year), value) AndAlso value > 0 Then Return value
            Return Nothing
        End Get
    End Property

    ''' <summary>Start date (MMDDYY); Nothing when unused ("000000").</summary>
    Public ReadOnly Property SDate As Date
        Get
            Return GetDate(_SDate)
        End Get
    End Property

    ''' <summary>Kill date (MMDDYY); Nothing when unused ("999999").</summary>
    Public ReadOnly Property KDate As Date
        Get
            Return GetDate(_KDate)
        End Get
    End Property

    ''' <summary>The cue-in point from the start of the file.</summary>
    Public ReadOnly Property StartTime As TimeSpan
        Get
            Return TimeSpan.FromMilliseconds(startseconds * 1000.0 + starthundredths * 10.0)
        End Get
    End Property

    ''' <summary>The end of the usable audio from the start of the file: the chunk keeps its length
    ''' after the cue-in point.</summary>
    Public ReadOnly Property EndTime As TimeSpan
        Get
            Return StartTime + TimeSpan.FromMilliseconds(endseconds * 1000.0 + endhundredths * 10.0)
        End Get
    End Property

    Private Shared Function GetText(bytes As Byte()) As String
        If bytes Is Nothing Then Return ""
        Return Encoding.GetEncoding(28591).GetString(bytes).Split(ChrW(0))(0).TrimEnd()
    End Function

    Private Shared Function GetDate(bytes As Byte()) As Date
        Dim result As Date
        If Date.TryParseExact(GetText(bytes), "MMddyy", CultureInfo.InvariantCulture, DateTimeStyles.None, result) Then Return result
        Return Nothing
    End Function
End Structure
