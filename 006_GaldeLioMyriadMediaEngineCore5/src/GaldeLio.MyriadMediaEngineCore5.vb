Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

''' <summary>
''' Converts in both directions between a Boolean source and an integer target. Each direction only
''' accepts its own input type.
''' </summary>
Public Class PlayerAssignmentConverter : Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Boolean Then
            ' IIf returns a boxed Integer, so True gives 1 and False gives 0; the late-bound test
            ' on value works because value is known to be Boolean here.
            Return IIf(value, 1, 0)
        Else
            ' UnsetValue tells the WPF binding that no value was produced, so the binding uses its
            ' FallbackValue or the target's default instead of a wrong number.
            Return DependencyProperty.UnsetValue
        End If
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Only a boxed Integer equal to 1 gives True. An Integer 2, a Long 1 or a string "1" all
        ' give False, never an error.
        If TypeOf value Is Integer Then
            Return value = 1
        Else
            Return False
        End If
    End Function
End Class

''' <summary>
''' Every member uses EmitDefaultValue False, so a null Title, zero times, type Other and index 0
''' are not written, and they read back as defaults.
''' </summary>
<DataContract>
Public Class MediaItemMark
    '============== TYPES =============
    Public Enum MarkType

        ''' <summary>
        ''' Other is 0, the default of the enum, so a marker of this type writes no Type element at
        ''' all.
        ''' </summary>
        Other = 0
        Intro = 1
        Hook = 11
        LoopInfo = 21
        NowPlayingItem = 31
        Extro = 101

    End Enum

    <DataMember(EmitDefaultValue:=False)>
    Public Title As String
    <DataMember(EmitDefaultValue:=False)>
    Public StartTime As TimeSpan
    <DataMember(EmitDefaultValue:=False)>
    Public Length As TimeSpan
    <DataMember(EmitDefaultValue:=False, Name:="Type")>
    Public MarkerType As MarkType
    ''' <summary>
    ''' Stored under the wire name "Index" and not under the field name. Renaming the field keeps
    ''' old data readable, but changing Name breaks it.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False, Name:="Index")>
    Public MarkerTypeIndex As Integer
    <DataMember(EmitDefaultValue:=False)>
    Public Flags As Integer


    ''' <summary>
    ''' Color is not serialized directly; MarkerColorSerializer below carries it as text.
    ''' </summary>
    <IgnoreDataMember>
    Public MarkerColor As Color = Colors.Yellow

    ''' <summary>
    ''' Returns Nothing for the default yellow, so with EmitDefaultValue False no Color element is
    ''' written for yellow markers. On reading, a missing element leaves the yellow set in
    ''' OnDeserializingMethod.
    ''' </summary>
    <DataMember(Name:="Color", EmitDefaultValue:=False)>
    Private Property MarkerColorSerializer As String
        Get
            If MarkerColor = Colors.Yellow Then
                Return Nothing
            Else
                ' A WPF Color prints in the invariant culture as #AARRGGBB text, which
                ' ColorConverter.ConvertFromString in the setter can parse back.
                Return MarkerColor.ToString(Globalization.CultureInfo.InvariantCulture)
            End If
        End Get
        Set(value As String)
            ' Text that cannot be parsed throws inside ConvertFromString. The exception is
            ' swallowed, so MarkerColor keeps the yellow set before deserialization starts.
            Try
                MarkerColor = ColorConverter.ConvertFromString(value)
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' DataContractSerializer builds objects without running constructors or field initializers.
    ''' Without this reset, a marker read with no Color element would get an all-zero Color instead
    ''' of yellow.
    ''' </summary>
    <OnDeserializing>
    Private Sub OnDeserializingMethod(context As StreamingContext)
        MarkerColor = Colors.Yellow
    End Sub

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Sets only the type. MarkerTypeIndex stays 0, and 0 is not written when serialized.
    ''' </summary>
    Public Sub New(markerType As MarkType)
        MyBase.New()
        Me.MarkerType = markerType
    End Sub
    Public Sub New(markerType As MarkType, markerTypeIndex As Integer)
        MyBase.New()
        Me.MarkerType = markerType
        Me.MarkerTypeIndex = markerTypeIndex
    End Sub

End Class

''' <summary>
''' Each setter raises PropertyChanged only when the stored value really changes. The HasXxxOverride
''' flags control whether durations go into the XML produced by Xml.
''' </summary>
<DataContract>
Public Class MediaCopyright : Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Protected Friend lets subclasses and code in the same assembly raise a notification without
    ''' setting a property.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    <DataMember(EmitDefaultValue:=False)>
    Public Property StartOffset As TimeSpan
        Get
            Return _StartOffset
        End Get
        Set(value As TimeSpan)
            ' TimeSpan is a value type, so Equals compares tick counts; setting the same offset
            ' again raises no event.
            If Not _StartOffset.Equals(value) Then
                _StartOffset = value
                NotifyPropertyChanged(NameOf(StartOffset))
            End If
        End Set
    End Property
    Dim _StartOffset As TimeSpan
    <DataMember(EmitDefaultValue:=False)>
    Public Property CopyrightTitle As String
        Get
            Return _CopyrightTitle
        End Get
        Set(value As String)
            ' While the stored string is Nothing, every assignment raises PropertyChanged, even
            ' assigning Nothing again. After that, String.Equals is ordinal, so changing "abc" to
            ' "ABC" still notifies. The same pattern repeats for each string property below.
            If _CopyrightTitle Is Nothing OrElse Not _CopyrightTitle.Equals(value) Then
                _CopyrightTitle = value
                NotifyPropertyChanged(NameOf(CopyrightTitle))
            End If
        End Set
    End Property
    Dim _CopyrightTitle As String = Nothing
    <DataMember(EmitDefaultValue:=False)>
    Public Property Performer As String
        Get
            Return _Performer
        End Get
        Set(value As String)
            If _Performer Is Nothing OrElse Not _Performer.Equals(value) Then
                _Performer = value
                NotifyPropertyChanged(NameOf(Performer))
            End If
        End Set
    End Property
    Dim _Performer As String = Nothing
    <DataMember(EmitDefaultValue:=False)>
    Public Property RecordingNumber As String
        Get
            Return _RecordingNumber
        End Get
        Set(value As String)
            If _RecordingNumber Is Nothing OrElse Not _RecordingNumber.Equals(value) Then
                _RecordingNumber = value
                NotifyPropertyChanged(NameOf(RecordingNumber))
            End If
        End Set
    End Property
    Dim _RecordingNumber As String = Nothing
    <DataMember(EmitDefaultValue:=False)>
    Public Property RecordLabel As String
        Get
            Return _RecordLabel
        End Get
        Set(value As String)
            If _RecordLabel Is Nothing OrElse Not _RecordLabel.Equals(value) Then
                _RecordLabel = value
                NotifyPropertyChanged(NameOf(RecordLabel))
            End If
        End Set
    End Property
    Dim _RecordLabel As String = Nothing
    <DataMember(EmitDefaultValue:=False)>
    Public Property ISRC As String
        Get
            Return _ISRC
        End Get
        Set(value As String)
            If _ISRC Is Nothing OrElse Not _ISRC.Equals(value) Then
                _ISRC = value
                NotifyPropertyChanged(NameOf(ISRC))
            End If
        End Set
    End Property
    Dim _ISRC As String = Nothing
    <DataMember(EmitDefaultValue:=False)>
    Public Property License As String
        Get
            Return _License
        End Get
        Set(value As String)
            If _License Is Nothing OrElse Not _License.Equals(value) Then
                _License = value
                NotifyPropertyChanged(NameOf(License))
            End If
        End Set
    End Property
    Dim _License As String = Nothing
    <DataMember(EmitDefaultValue:=False)>
    Public Property Composer As String
        Get
            Return _Composer
        End Get
        Set(value As String)
            If _Composer Is Nothing OrElse Not _Composer.Equals(value) Then
                _Composer = value
                NotifyPropertyChanged(NameOf(Composer))
            End If
        End Set
    End Property
    Dim _Composer As String = Nothing
    <DataMember(EmitDefaultValue:=False)>
    Public Property Lyricist As String
        Get
            Return _Lyricist
        End Get
        Set(value As String)
            If _Lyricist Is Nothing OrElse Not _Lyricist.Equals(value) Then
                _Lyricist = value
                NotifyPropertyChanged(NameOf(Lyricist))
            End If
        End Set
    End Property
    Dim _Lyricist As String = Nothing
    <DataMember(EmitDefaultValue:=False)>
    Public Property Publisher As String
        Get
            Return _Publisher
        End Get
        Set(value As String)
            If _Publisher Is Nothing OrElse Not _Publisher.Equals(value) Then
                _Publisher = value
                NotifyPropertyChanged(NameOf(Publisher))
            End If
        End Set
    End Property
    Dim _Publisher As String = Nothing
    <DataMember(EmitDefaultValue:=False)>
    Public Property Promoter As String
        Get
            Return _Promoter
        End Get
        Set(value As String)
            If _Promoter Is Nothing OrElse Not _Promoter.Equals(value) Then
                _Promoter = value
                NotifyPropertyChanged(NameOf(Promoter))
            End If
        End Set
    End Property
    Dim _Promoter As String = Nothing
    <DataMember(EmitDefaultValue:=False)>
    Public Property Address As String
        Get
            Return _Address
        End Get
        Set(value As String)
            If _Address Is Nothing OrElse Not _Address.Equals(value) Then
                _Address = value
                NotifyPropertyChanged(NameOf(Address))
            End If
        End Set
    End Property
    Dim _Address As String = Nothing
    <DataMember(EmitDefaultValue:=False)>
    Public Property PRS As String
        Get
            Return _PRS
        End Get
        Set(value As String)
            If _PRS Is Nothing OrElse Not _PRS.Equals(value) Then
                _PRS = value
                NotifyPropertyChanged(NameOf(PRS))
            End If
        End Set
    End Property
    Dim _PRS As String = Nothing

    ''' <summary>
    ''' Has no DataMember, so a DataContract round trip keeps TotalDuration but brings this flag
    ''' back as False. Only SetXml or a direct set turns it on.
    ''' </summary>
    Public Property HasTotalDurationOverride As Boolean
        Get
            Return _HasTotalDuration
        End Get
        Set(value As Boolean)
            If Not _HasTotalDuration.Equals(value) Then
                _HasTotalDuration = value
                NotifyPropertyChanged(NameOf(HasTotalDurationOverride))
            End If
        End Set
    End Property
    Dim _HasTotalDuration As Boolean
    <DataMember(EmitDefaultValue:=False)>
    Public Property TotalDuration As TimeSpan
        Get
            Return _TotalDuration
        End Get
        Set(value As TimeSpan)
            If Not _TotalDuration.Equals(value) Then
                _TotalDuration = value
                NotifyPropertyChanged(NameOf(TotalDuration))
            End If
        End Set
    End Property
    Dim _TotalDuration As TimeSpan

    ''' <summary>
    ''' Like HasTotalDurationOverride, it is not serialized, and it decides whether the Xml property
    ''' writes musicDuration.
    ''' </summary>
    Public Property HasMusicDurationOverride As Boolean
        Get
            Return _HasMusicDurationOverride
        End Get
        Set(value As Boolean)
            If Not _HasMusicDurationOverride.Equals(value) Then
                _HasMusicDurationOverride = value
                NotifyPropertyChanged(NameOf(HasMusicDurationOverride))
            End If
        End Set
    End Property
    Dim _HasMusicDurationOverride As Boolean
    <DataMember(EmitDefaultValue:=False)>
    Public Property MusicDuration As TimeSpan
        Get
            Return _MusicDuration
        End Get
        Set(value As TimeSpan)
            If Not _MusicDuration.Equals(value) Then
                _MusicDuration = value
                NotifyPropertyChanged(NameOf(MusicDuration))
            End If
        End Set
    End Property
    Dim _MusicDuration As TimeSpan

    ''' <summary>
    ''' The four Custom fields are written to XML as "custom" elements told apart by an index
    ''' attribute from 1 to 4.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property Custom1 As String
        Get
            Return _Custom1
        End Get
        Set(value As String)
            If _Custom1 Is Nothing OrElse Not _Custom1.Equals(value) Then
                _Custom1 = value
                NotifyPropertyChanged(NameOf(Custom1))
            End If
        End Set
    End Property
    Dim _Custom1 As String = Nothing
    <DataMember(EmitDefaultValue:=False)>
    Public Property Custom2 As String
        Get
            Return _Custom2
        End Get
        Set(value As String)
            If _Custom2 Is Nothing OrElse Not _Custom2.Equals(value) Then
                _Custom2 = value
                NotifyPropertyChanged(NameOf(Custom2))
            End If
        End Set
    End Property
    Dim _Custom2 As String = Nothing
    <DataMember(EmitDefaultValue:=False)>
    Public Property Custom3 As String
        Get
            Return _Custom3
        End Get
        Set(value As String)
            If _Custom3 Is Nothing OrElse Not _Custom3.Equals(value) Then
                _Custom3 = value
                NotifyPropertyChanged(NameOf(Custom3))
            End If
        End Set
    End Property
    Dim _Custom3 As String = Nothing
    <DataMember(EmitDefaultValue:=False)>
    Public Property Custom4 As String
        Get
            Return _Custom4
        End Get
        Set(value As String)
            If _Custom4 Is Nothing OrElse Not _Custom4.Equals(value) Then
                _Custom4 = value
                NotifyPropertyChanged(NameOf(Custom4))
            End If
        End Set
    End Property
    Dim _Custom4 As String = Nothing

    <OnDeserialized>
    Friend Sub OnDeserializedMethod(ByVal context As StreamingContext)

    End Sub

    ''' <summary>
    ''' A VB string comparison treats Nothing as "", so Nothing and "" both count as empty, and any
    ''' non-empty string is greater than "". The durations count even when their override flags are
    ''' False. StartOffset is never checked, so a record with only StartOffset set of 00:00:05
    ''' returns False.
    ''' </summary>
    Public Function HasContent() As Boolean
        If _CopyrightTitle > "" Then Return True
        If _Performer > "" Then Return True
        If _Composer > "" Then Return True
        If _Lyricist > "" Then Return True
        If _Promoter > "" Then Return True
        If _Publisher > "" Then Return True
        If _ISRC > "" Then Return True
        If _RecordingNumber > "" Then Return True
        If _RecordLabel > "" Then Return True
        If _PRS > "" Then Return True
        If _License > "" Then Return True
        If _Address > "" Then Return True
        If _MusicDuration <> TimeSpan.Zero Then Return True
        If _TotalDuration <> TimeSpan.Zero Then Return True
        If _Custom1 > "" Then Return True
        If _Custom2 > "" Then Return True
        If _Custom3 > "" Then Return True
        If _Custom4 > "" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' IgnoreDataMember keeps this computed XElement out of the DataContract. Each call builds a
    ''' new tree in the order shown, in no namespace.
    ''' </summary>
    <IgnoreDataMember>
    Public ReadOnly Property Xml As XElement
        Get
            Dim xEl = New XElement(XName.Get("copyright", ""))
            xEl.Add(ToXElement(_StartOffset, "startOffset"))
            xEl.Add(ToXElement(_CopyrightTitle, "copyrightTitle"))
            xEl.Add(ToXElement(_Performer, "performer"))
            xEl.Add(ToXElement(_Composer, "composer"))
            xEl.Add(ToXElement(_Lyricist, "lyricist"))
            xEl.Add(ToXElement(_Promoter, "promoter"))
            xEl.Add(ToXElement(_Publisher, "publisher"))
            xEl.Add(ToXElement(_ISRC, "isrc"))
            xEl.Add(ToXElement(_RecordingNumber, "recordingNumber"))
            xEl.Add(ToXElement(_RecordLabel, "recordLabel"))
            xEl.Add(ToXElement(_PRS, "prs"))
            xEl.Add(ToXElement(_License, "license"))
            xEl.Add(ToXElement(_Address, "address"))
            ' XContainer.Add ignores Nothing, so with the flag False no musicDuration child is
            ' added even when MusicDuration is non-zero.
            xEl.Add(If(_HasMusicDurationOverride = False, Nothing, ToXElement(_MusicDuration, "musicDuration")))
            xEl.Add(If(_HasTotalDuration = False, Nothing, ToXElement(_TotalDuration, "totalDuration")))
            ' All four custom values share the element name "custom" and differ only by the index
            ' attribute that SetXml reads back.
            xEl.Add(ToXElement(_Custom1, "custom", New XAttribute("index", "1")))
            xEl.Add(ToXElement(_Custom2, "custom", New XAttribute("index", "2")))
            xEl.Add(ToXElement(_Custom3, "custom", New XAttribute("index", "3")))
            xEl.Add(ToXElement(_Custom4, "custom", New XAttribute("index", "4")))
            Return xEl
        End Get
    End Property

    Public Function SetXml(copyrightX As XElement)
        If copyrightX Is Nothing Then Return False
        If copyrightX.Name.LocalName.ToLower <> "copyright" Then Return False
        StartOffset = ReadSettingFromXml(Of TimeSpan)(copyrightX, "startOffset", StartOffset)
        CopyrightTitle = ReadSettingFromXml(copyrightX, "copyrightTitle", CopyrightTitle)
        Performer = ReadSettingFromXml(copyrightX, "performer", Performer)
        Composer = ReadSettingFromXml(copyrightX, "composer", Composer)
        Lyricist = ReadSettingFromXml(copyrightX, "lyricist", Lyricist)
        Promoter = ReadSettingFromXml(copyrightX, "promoter", Promoter)
        Publisher = ReadSettingFromXml(copyrightX, "publisher", Publisher)
        ISRC = ReadSettingFromXml(copyrightX, "isrc", ISRC)
        RecordingNumber = ReadSettingFromXml(copyrightX, "recordingNumber", RecordingNumber)
        RecordLabel = ReadSettingFromXml(copyrightX, "recordLabel", RecordLabel)
        PRS = ReadSettingFromXml(copyrightX, "prs", PRS)
        License = ReadSettingFromXml(copyrightX, "license", License)
        Address = ReadSettingFromXml(copyrightX, "address", Address)
        Dim tempMusicDuration As TimeSpan = ReadSettingFromXml(Of TimeSpan)(copyrightX, "musicDuration", Me.MusicDuration)
        ' Only a positive result turns the override on, and nothing here ever turns it off. A
        ' duration of 00:03:30 sets HasMusicDurationOverride True and MusicDuration to 3:30. A
        ' zero or negative result changes neither, and a current positive value read back also
        ' sets the flag.
        If tempMusicDuration > TimeSpan.Zero Then
            HasMusicDurationOverride = True
            MusicDuration = tempMusicDuration
        End If
        Dim tempTotalDuration As TimeSpan = ReadSettingFromXml(Of TimeSpan)(copyrightX, "totalDuration", Me.TotalDuration)
        If tempTotalDuration > TimeSpan.Zero Then
            HasTotalDurationOverride = True
            TotalDuration = tempTotalDuration
        End If
        ' ToList takes a snapshot of the child elements first. The index is parsed with Val and
        ' CInt, so "2abc" gives 2, "2.6" rounds to 3, and "x" gives 0, which matches no case.
        ' Indexes outside 1 to 4 are skipped, and a later element with the same index overwrites
        ' an earlier one. Value joins all descendant text.
        For Each customX In copyrightX.Elements(XName.Get("custom", "")).ToList
            Dim indexAtt = customX.Attributes("index").FirstOrDefault
            If indexAtt IsNot Nothing Then
                Select Case CInt(Val(indexAtt.Value))
                    Case 1 : Custom1 = customX.Value
                    Case 2 : Custom2 = customX.Value
                    Case 3 : Custom3 = customX.Value
                    Case 4 : Custom4 = customX.Value
                End Select
            End If
        Next
        Return True
    End Function

End Class

''' <summary>
''' Pairs a field kind with its display text. The enum starts at 1, and each member's Description
''' attribute holds a readable label; CustomField6 is labelled "Language".
''' </summary>
Public Class MediaCustomFieldType
    Public Enum FieldDefaultTypesEnum
        <ComponentModel.Description("Amazon ASIN")> Amazon = 1
        <ComponentModel.Description("iTunes ID")> iTunes = 2
        <ComponentModel.Description("Traffic reference")> TrafficRef = 3
        <ComponentModel.Description("Other store reference")> OtherStore = 4
        <ComponentModel.Description("Item webpage URL")> URL = 5
        <ComponentModel.Description("Language")> CustomField6 = 6
    End Enum

    Public Property FieldType As FieldDefaultTypesEnum
    Public Property Description As String
    ''' <summary>
    ''' Leaves FieldType at 0, which matches no member of the enum, and Description at Nothing until
    ''' they are set.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(type As FieldDefaultTypesEnum, description As String)
        FieldType = type
        Me.Description = description
    End Sub
End Class
