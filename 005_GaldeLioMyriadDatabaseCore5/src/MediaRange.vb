' Describes a contiguous range of media item ids, with an item type, a sweeper flag and a nested
' settings object that holds the audio normalisation mode and level and optional display colours.
' The id setters keep StartId no greater than EndId by moving the other bound along with them.
' Both classes raise PropertyChanged, so bound views also see those cascaded changes. Members are
' marked for data-contract serialization with default values left out, and the settings also carry
' Json.NET hints so that omitted values come back as their defaults. The constructors apply the
' ids first and the settings last.
Imports GaldeLio.MyriadMediaEngineCore5
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Windows.Media
Imports Newtonsoft.Json

<DataContract()>
Public Class MediaRange
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _StartId As Integer
    ''' <summary>
    ''' EmitDefaultValue False leaves a zero id out of the serialized data.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)> _
    Public Property StartId As Integer
        Get
            Return _StartId
        End Get
        Set(value As Integer)
            If Not _StartId.Equals(value) Then
                _StartId = value
                NotifyPropertyChanged("StartId")
                ' Raising StartId above EndId pulls EndId up through its own setter, which raises
                ' a second notification; for example, a 0..0 range with StartId set to 10 becomes
                ' 10..10.
                If _StartId > EndId Then
                    EndId = _StartId
                End If
            End If
        End Set
    End Property

    Private _EndId As Integer
    <DataMember(EmitDefaultValue:=False)> _
    Public Property EndId As Integer
        Get
            Return _EndId
        End Get
        Set(value As Integer)
            If Not _EndId.Equals(value) Then
                _EndId = value
                NotifyPropertyChanged("EndId")
                ' This mirrors the StartId rule: lowering EndId below StartId pulls StartId down,
                ' so the range collapses instead of inverting.
                If _EndId < StartId Then
                    StartId = _EndId
                End If
            End If
        End Set
    End Property

    Private _ItemType As MediaItemTypes = MediaItemTypes.Song ' Type As MediaItemTypesEnum
    ''' <summary>
    ''' Defaults to Song, and the setter assigns without raising PropertyChanged, unlike the id
    ''' properties; IsSweeper below behaves the same way.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False),
        DefaultValue(MediaItemTypes.Song)>
    Public Property ItemType As MediaItemTypes
        Get
            Return _ItemType
        End Get
        Set(value As MediaItemTypes)
            _ItemType = value
        End Set
    End Property

    Private _IsSweeper As Boolean
    <DataMember(EmitDefaultValue:=False)>
    Public Property IsSweeper As Boolean
        Get
            Return _IsSweeper
        End Get
        Set(value As Boolean)
            _IsSweeper = value
        End Set
    End Property

    Private _Settings As New SettingsClass
    <DataMember>
    Public Property Settings As SettingsClass
        Get
            Return _Settings
        End Get
        Set(value As SettingsClass)
            ' Nothing is ignored, so Settings is never null. Replacing the object raises no
            ' notification, and changes inside it are not forwarded through this class's
            ' PropertyChanged.
            If value IsNot Nothing Then _Settings = value
        End Set
    End Property
    <DataContract()>
    Public Class SettingsClass
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Private _NormaliseMode As MyriadMedia.NormaliseModeEnum = MyriadMedia.NormaliseModeEnum.Peak
        ''' <summary>
        ''' IgnoreAndPopulate makes Json.NET skip Peak when writing and fill in Peak when the value
        ''' is absent on reading.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False),
            DefaultValue(MyriadMedia.NormaliseModeEnum.Peak),
            JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property NormaliseMode As MyriadMedia.NormaliseModeEnum
            Get
                Return _NormaliseMode
            End Get
            Set(value As MyriadMedia.NormaliseModeEnum)
                If Not NormaliseMode.Equals(value) Then
                    ' Verify if Normalise Level set to default 63 (Peak), switch to default 37 (RMS) when New Mode is set to RMS
                    If value = MyriadMedia.NormaliseModeEnum.Peak And NormaliseMode = MyriadMedia.NormaliseModeEnum.RMS And NormaliseLevel = 37.0 Then
                        NormaliseLevel = 63.0F
                    End If
                    If value = MyriadMedia.NormaliseModeEnum.RMS And NormaliseMode = MyriadMedia.NormaliseModeEnum.Peak And NormaliseLevel = 63.0 Then
                        NormaliseLevel = 37.0F
                    End If
                    _NormaliseMode = value
                    NotifyPropertyChanged("NormaliseMode")
                End If
            End Set
        End Property

        Private _NormaliseLevel As Single = 63.0F
        <DataMember(EmitDefaultValue:=False),
        DefaultValue(63.0F),
            JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property NormaliseLevel As Single
            Get
                Return _NormaliseLevel
            End Get
            Set(value As Single)
                If Not NormaliseLevel.Equals(value) Then
                    _NormaliseLevel = value
                    NotifyPropertyChanged("NormaliseLevel")
                End If
            End Set
        End Property

        Private _BackColor As System.Nullable(Of System.Windows.Media.Color)
        <DataMember(EmitDefaultValue:=False),
            JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
        Public Property BackColor As System.Nullable(Of System.Windows.Media.Color)
            Get
                Return _BackColor
            End Get
            Set(value As System.Nullable(Of System.Windows.Media.Color))
                ' While the current colour has no value, every assignment is stored and notified,
                ' even assigning Nothing again; once a value is held, only a different value is.
                If Not _BackColor.HasValue OrElse Not _BackColor.Equals(value) Then
                    _BackColor = value
                    NotifyPropertyChanged("BackColor")
                End If
            End Set
        End Property

        Private _TextColor As System.Nullable(Of System.Windows.Media.Color)
        <DataMember(EmitDefaultValue:=False),
            JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
        Public Property TextColor As System.Nullable(Of System.Windows.Media.Color)
            Get
                Return _TextColor
            End Get
            Set(value As System.Nullable(Of System.Windows.Media.Color))
                ' Uses the same notification rule as BackColor.
                If Not _TextColor.HasValue OrElse Not _TextColor.Equals(value) Then
                    _TextColor = value
                    NotifyPropertyChanged("TextColor")
                End If
            End Set
        End Property

    End Class

    Public Sub New()
    End Sub
    Public Sub New(ByVal newStartId As Integer, ByVal newEndId As Integer, ByVal newItemType As MediaItemTypes)
        Me.New
        ' The ids go through the setters, so an inverted pair collapses: New(5, 3, t) sets StartId
        ' 5, which raises EndId to 5, then EndId 3 lowers StartId, leaving 3..3.
        StartId = newStartId
        EndId = newEndId
        ItemType = newItemType
    End Sub
    Public Sub New(ByVal newStartId As Integer, ByVal newEndId As Integer, ByVal newItemType As MediaItemTypes, ByVal newNormaliseMode As MyriadMedia.NormaliseModeEnum, ByVal newNormaliseLevel As Single)
        Me.New(newStartId:=newStartId, newEndId:=newEndId, newItemType:=newItemType)
        With _Settings
            ' The mode is set before the level, so the explicit level overrides the automatic
            ' 63/37 swap; for example, RMS with level 50 first turns 63 into 37, then the level
            ' becomes 50.
            .NormaliseMode = newNormaliseMode
            .NormaliseLevel = newNormaliseLevel
        End With
    End Sub

End Class
