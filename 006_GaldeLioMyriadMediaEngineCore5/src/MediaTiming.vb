Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GaldeLio.Common5
Imports Newtonsoft.Json

''' <summary>
''' A span of a media item (its playable length, intro, hook, extro or a segment), in time from the
''' start of the file. Middle is an optional point inside the span. The MediaId members name items
''' that the player syncs to each point (0 for none).
''' </summary>
<DataContract()>
Public Class MediaTiming
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Sub New()
    End Sub

    Public Sub New(start As TimeSpan, [end] As TimeSpan)
        _Start = start
        _End = [end]
    End Sub

    Private _Start As TimeSpan
    <DataMember(EmitDefaultValue:=False)>
    Public Property Start As TimeSpan
        Get
            Return _Start
        End Get
        Set(value As TimeSpan)
            If Not _Start.Equals(value) Then
                _Start = value
                NotifyPropertyChanged("Start")
                NotifyPropertyChanged("Length")
            End If
        End Set
    End Property

    Private _Middle As TimeSpan
    <DataMember(EmitDefaultValue:=False)>
    Public Property Middle As TimeSpan
        Get
            Return _Middle
        End Get
        Set(value As TimeSpan)
            If Not _Middle.Equals(value) Then
                _Middle = value
                NotifyPropertyChanged("Middle")
            End If
        End Set
    End Property

    Private _End As TimeSpan
    <DataMember(EmitDefaultValue:=False)>
    Public Property [End] As TimeSpan
        Get
            Return _End
        End Get
        Set(value As TimeSpan)
            If Not _End.Equals(value) Then
                _End = value
                NotifyPropertyChanged("End")
                NotifyPropertyChanged("Length")
            End If
        End Set
    End Property

    <DataMember(EmitDefaultValue:=False)>
    Public Property StartMediaId As Integer
    <DataMember(EmitDefaultValue:=False)>
    Public Property MiddleMediaId As Integer
    <DataMember(EmitDefaultValue:=False)>
    Public Property EndMediaId As Integer

    ''' <summary>
    ''' End less Start; negative when the end lies before the start.
    ''' </summary>
    <JsonIgnore()>
    Public ReadOnly Property Length As TimeSpan
        Get
            Return _End - _Start
        End Get
    End Property

    <JsonIgnore()>
    Public ReadOnly Property HasLength As Boolean
        Get
            Return _End > _Start
        End Get
    End Property

    ''' <summary>
    ''' False while every point and sync id is still zero, so the timing need not be stored.
    ''' </summary>
    Public Function HasSettings() As Boolean
        Return _Start <> TimeSpan.Zero OrElse _Middle <> TimeSpan.Zero OrElse _End <> TimeSpan.Zero OrElse
            StartMediaId <> 0 OrElse MiddleMediaId <> 0 OrElse EndMediaId <> 0
    End Function

    Public Sub SetStartAndEnd(newStart As TimeSpan, newEnd As TimeSpan)
        Start = newStart
        [End] = newEnd
    End Sub

    ''' <summary>
    ''' Takes the start and end of another timing (none when it is Nothing).
    ''' </summary>
    Public Sub SetStartAndEnd(other As MediaTiming)
        If other Is Nothing Then Return
        SetStartAndEnd(other.Start, other.End)
    End Sub

    ''' <summary>
    ''' The timing as child elements of a timing element; zero values are left out.
    ''' </summary>
    Public Overridable Function GetXml() As XElement
        Return <timing>
                   <%= If(_Start = TimeSpan.Zero, Nothing, GetStartXml()) %>
                   <%= If(_Middle = TimeSpan.Zero, Nothing, <middle><%= _Middle.ToString("c") %></middle>) %>
                   <%= If(_End = TimeSpan.Zero, Nothing, <end><%= _End.ToString("c") %></end>) %>
                   <%= If(StartMediaId = 0, Nothing, <startMediaId><%= ModGeneral.ToInvariantString(StartMediaId) %></startMediaId>) %>
                   <%= If(MiddleMediaId = 0, Nothing, <middleMediaId><%= ModGeneral.ToInvariantString(MiddleMediaId) %></middleMediaId>) %>
                   <%= If(EndMediaId = 0, Nothing, <endMediaId><%= ModGeneral.ToInvariantString(EndMediaId) %></endMediaId>) %>
               </timing>
    End Function

    Public Function GetStartXml() As XElement
        Return <start><%= _Start.ToString("c") %></start>
    End Function

    ''' <summary>
    ''' Reads the children GetXml writes; a missing child keeps its current value. Returns False
    ''' when there is no element.
    ''' </summary>
    Public Overridable Function SetXml(timingX As XElement) As Boolean
        If timingX Is Nothing Then Return False
        Start = XmlFn.ReadSettingFromXml(Of TimeSpan)(timingX, "start", _Start)
        Middle = XmlFn.ReadSettingFromXml(Of TimeSpan)(timingX, "middle", _Middle)
        [End] = XmlFn.ReadSettingFromXml(Of TimeSpan)(timingX, "end", _End)
        StartMediaId = XmlFn.ReadSettingFromXml(Of Integer)(timingX, "startMediaId", StartMediaId)
        MiddleMediaId = XmlFn.ReadSettingFromXml(Of Integer)(timingX, "middleMediaId", MiddleMediaId)
        EndMediaId = XmlFn.ReadSettingFromXml(Of Integer)(timingX, "endMediaId", EndMediaId)
        Return True
    End Function

    Public Overrides Function ToString() As String
        Return $"{_Start:c} - {_End:c}"
    End Function

End Class
