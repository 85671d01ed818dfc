Imports System.Runtime.Serialization
Imports System.Xml
Imports GaldeLio.Common5

''' <summary>
''' How one station may schedule a media item: whether scheduling is inhibited, and in which hours
''' of each day (DayHourRestrictions 1 = Monday to 7 = Sunday) it may be placed.
''' </summary>
<DataContract()>
Public Class MediaItemScheduling

    ''' <summary>
    ''' The kind of scheduling row the database stores (column SchedulingItemType); the numbers are
    ''' stored, so they must not be reassigned.
    ''' </summary>
    Public Enum SchedulingItemTypeEnum
        None = 0
        General = 1
        DayHourRestrictions = 2
        MaxHoursWeek = 3
        RestrictionHour = 4
        Hour = 5
    End Enum

    Public Sub New()
        Me.New(0)
    End Sub

    Public Sub New(stationId As Integer)
        Me.StationId = stationId
        DayHourRestrictions = NewDayHourRestrictions()
    End Sub

    <DataMember()>
    Public Property StationId As Integer

    <DataMember(EmitDefaultValue:=False)>
    Public Property SchedulingInhibited As Boolean

    Private _DayHourRestrictions As Dictionary(Of Integer, DayHourRestriction)
    ''' <summary>
    ''' Keyed 1 (Monday) to 7 (Sunday). The data contract reader runs no constructor, so a missing
    ''' dictionary is made on first read.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property DayHourRestrictions As Dictionary(Of Integer, DayHourRestriction)
        Get
            If _DayHourRestrictions Is Nothing Then _DayHourRestrictions = NewDayHourRestrictions()
            Return _DayHourRestrictions
        End Get
        Set(value As Dictionary(Of Integer, DayHourRestriction))
            _DayHourRestrictions = value
        End Set
    End Property

    Private Shared Function NewDayHourRestrictions() As Dictionary(Of Integer, DayHourRestriction)
        Dim result As New Dictionary(Of Integer, DayHourRestriction)
        For day As Integer = 1 To 7
            result.Add(day, New DayHourRestriction With {.DayOfWeek = day})
        Next
        Return result
    End Function

    Public Function CheckHourRestrictionsIsSetToDefaults() As Boolean
        Return DayHourRestrictions.Values.All(Function(d) d Is Nothing OrElse d.CheckIsSetToDefaults())
    End Function

    ''' <summary>
    ''' True when nothing here differs from a new entry, so it need not be stored.
    ''' </summary>
    Public Function CheckIsSetToDefaults() As Boolean
        Return Not SchedulingInhibited AndAlso CheckHourRestrictionsIsSetToDefaults()
    End Function

    Public Function GetXml() As XElement
        Return <stationScheduling stationId=<%= ModGeneral.ToInvariantString(StationId) %>>
                   <%= If(SchedulingInhibited, <inhibited><%= XmlConvert.ToString(SchedulingInhibited) %></inhibited>, Nothing) %>
                   <%= DayHourRestrictions.Where(Function(d) d.Value IsNot Nothing AndAlso Not d.Value.CheckIsSetToDefaults()).
                       Select(Function(d) <day index=<%= ModGeneral.ToInvariantString(d.Key) %>><%= ModGeneral.ToInvariantString(d.Value.GetDayHourRestrictionValue) %></day>) %>
               </stationScheduling>
    End Function

    ''' <summary>
    ''' Reads an element written by GetXml; False when there is none or it names no station.
    ''' </summary>
    Public Function SetXml(schedulingX As XElement) As Boolean
        Dim stationIdX = schedulingX?.Attribute("stationId")
        If stationIdX Is Nothing Then Return False
        StationId = CInt(Val(stationIdX.Value))
        SchedulingInhibited = XmlFn.ReadSettingFromXml(Of Boolean)(schedulingX, "inhibited", False)
        For Each dayX In schedulingX.Elements(XName.Get("day", ""))
            Dim day As Integer = CInt(Val(dayX.@index))
            If DayHourRestrictions.ContainsKey(day) Then DayHourRestrictions(day).SetDayHourRestrictionValue(CInt(Val(dayX.Value)))
        Next
        Return True
    End Function

End Class
