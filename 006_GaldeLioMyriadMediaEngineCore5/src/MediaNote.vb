Imports System.Runtime.Serialization
Imports System.Xml
Imports GaldeLio.Common5

''' <summary>
''' A note on a media item. It may be limited to a range of dates and, within each day, to a range
''' of times; outside those it does not apply.
''' </summary>
<DataContract()>
Public Class MediaNote
    Inherits ItemNote

    Public Sub New()
    End Sub

    Public Sub New(notes As String, noteType As NoteType.NotesTypeEnum)
        MyBase.New(notes, noteType)
    End Sub

    <DataMember(EmitDefaultValue:=False)>
    Public Property HasDateRange As Boolean
    <DataMember(EmitDefaultValue:=False)>
    Public Property StartDateTime As Date
    <DataMember(EmitDefaultValue:=False)>
    Public Property EndDateTime As Date

    <DataMember(EmitDefaultValue:=False)>
    Public Property HasTimeRange As Boolean
    <DataMember(EmitDefaultValue:=False)>
    Public Property StartTime As TimeSpan
    <DataMember(EmitDefaultValue:=False)>
    Public Property EndTime As TimeSpan

    ''' <summary>
    ''' True when now (local time) falls inside the date range and the daily time range, where
    ''' those are set. A time range whose end is before its start runs over midnight.
    ''' </summary>
    Public Function IsValidNow() As Boolean
        Dim now As Date = Date.Now
        If HasDateRange AndAlso (now < StartDateTime OrElse now > EndDateTime) Then Return False
        If HasTimeRange Then
            Dim timeOfDay As TimeSpan = now.TimeOfDay
            If StartTime <= EndTime Then
                Return timeOfDay >= StartTime AndAlso timeOfDay <= EndTime
            Else
                Return timeOfDay >= StartTime OrElse timeOfDay <= EndTime
            End If
        End If
        Return True
    End Function

    Public ReadOnly Property Xml As XElement
        Get
            Return <note type=<%= NoteType.ToString %>>
                       <text><%= Notes %></text>
                       <%= If(HasDateRange, <startDateTime><%= XmlConvert.ToString(StartDateTime, XmlDateTimeSerializationMode.Utc) %></startDateTime>, Nothing) %>
                       <%= If(HasDateRange, <endDateTime><%= XmlConvert.ToString(EndDateTime, XmlDateTimeSerializationMode.Utc) %></endDateTime>, Nothing) %>
                       <%= If(HasTimeRange, <startTime><%= StartTime.ToString("c") %></startTime>, Nothing) %>
                       <%= If(HasTimeRange, <endTime><%= EndTime.ToString("c") %></endTime>, Nothing) %>
                   </note>
        End Get
    End Property

    ''' <summary>
    ''' Reads a note element written by Xml; False when there is no element or it has no text.
    ''' </summary>
    Public Function SetXml(noteX As XElement) As Boolean
        If noteX Is Nothing Then Return False
        Dim readType As NoteType.NotesTypeEnum
        If [Enum].TryParse(noteX.@type, True, readType) Then NoteType = readType
        Notes = XmlFn.ReadSettingFromXml(noteX, "text", "")
        Dim startX = noteX.Element("startDateTime")
        HasDateRange = startX IsNot Nothing
        If HasDateRange Then
            StartDateTime = XmlConvert.ToDateTime(startX.Value, XmlDateTimeSerializationMode.Local)
            EndDateTime = XmlConvert.ToDateTime(If(noteX.Element("endDateTime")?.Value, startX.Value), XmlDateTimeSerializationMode.Local)
        End If
        HasTimeRange = noteX.Element("startTime") IsNot Nothing
        If HasTimeRange Then
            StartTime = XmlFn.ReadSettingFromXml(Of TimeSpan)(noteX, "startTime", TimeSpan.Zero)
            EndTime = XmlFn.ReadSettingFromXml(Of TimeSpan)(noteX, "endTime", TimeSpan.FromDays(1).Subtract(TimeSpan.FromSeconds(1)))
        End If
        Return Notes > ""
    End Function

End Class
