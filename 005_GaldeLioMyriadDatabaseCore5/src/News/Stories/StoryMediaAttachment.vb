' Holds one media item attached to a story reference, with its position, duration, media id,
' title, artist and whether the media exists, as an object that data bindings and the DataContract
' serializer can both use. Each setter compares the new value with its backing field. It stores
' the value and raises PropertyChanged with the property's name only when they differ, so bound
' views refresh only on real changes. Serialization is opt-in, so only members marked DataMember
' are written or read.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace News.Stories
<DataContract()>
<DebuggerDisplay("StoryRef: {StoryReference}, Pos: {Position}")>
Public Class StoryMediaAttachment
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises the event synchronously on the caller's thread. Protected Friend lets subclasses and
    ''' code in the same assembly force a refresh for any property name.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' StoryReference has no DataMember attribute, so the DataContract serializer neither writes
    ''' nor reads it, and code must set it after deserialization.
    ''' </summary>
    Private _StoryReference As Integer
    Public Property StoryReference() As Integer
        Get
            Return _StoryReference
        End Get
        Set(value As Integer)
            If (Not _StoryReference.Equals(value)) Then
                _StoryReference = value
                NotifyPropertyChanged("StoryReference")
            End If
        End Set
    End Property

    Private _Position As Integer
    ''' <summary>
    ''' EmitDefaultValue False leaves the member out when it holds its default. A Position of 0 is
    ''' not written, and a reader gets 0 back only because the field starts at 0.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property Position() As Integer
        Get
            Return _Position
        End Get
        Set(value As Integer)
            If (Not _Position.Equals(value)) Then
                _Position = value
                NotifyPropertyChanged("Position")
            End If
        End Set
    End Property

    Private _Duration As TimeSpan
    <DataMember(EmitDefaultValue:=False)>
    Public Property Duration() As TimeSpan
        Get
            Return _Duration
        End Get
        Set(value As TimeSpan)
            ' TimeSpan.Equals compares ticks, so assigning 90 seconds over 1.5 minutes is no
            ' change and raises nothing.
            If (Not _Duration.Equals(value)) Then
                _Duration = value
                NotifyPropertyChanged("Duration")
            End If
        End Set
    End Property

    Private _MediaId as Integer
    <DataMember(EmitDefaultValue:=False)>
    Public Property MediaId                   as Integer
        Get
            Return _MediaId
        End Get
        Set(value                             as Integer)
            If (Not _MediaId.Equals(value))   Then
                _MediaId = value
                NotifyPropertyChanged("MediaId")
            End If
        End Set
    End Property

    Private _Title as String
    <DataMember(EmitDefaultValue:=False)>
    Public Property Title                     as String
        Get
            Return _Title
        End Get
        Set(value                             as String)
            ' While the field is still Nothing, any assignment stores and notifies, even an
            ' assignment of Nothing. After that, String.Equals compares ordinally and
            ' case-sensitively, so changing only letter case still notifies.
            If (_Title Is Nothing OrElse Not _Title.Equals(value))   Then
                _Title = value
                NotifyPropertyChanged("Title")
            End If
        End Set
    End Property

    Private _Artist As String
    <DataMember(EmitDefaultValue:=False)>
    Public Property Artist As String
        Get
            Return _Artist
        End Get
        Set(value As String)
            ' Follows the same comparison rule as Title.
            If (_Artist Is Nothing OrElse Not _Artist.Equals(value)) Then
                _Artist = value
                NotifyPropertyChanged("Artist")
            End If
        End Set
    End Property

    Private _MediaExists As Boolean
    <DataMember(EmitDefaultValue:=False)>
    Public Property MediaExists                                                          As Boolean
        Get
            Return _MediaExists
        End Get
        Set(value                                                                        As Boolean)
            If (Not _MediaExists.Equals(value))                                          Then
                _MediaExists = value
                NotifyPropertyChanged("MediaExists")
            End If
        End Set
    End Property

End Class
End Namespace
