' Holds an artist's id, name and optional verified value as a data contract that raises
' PropertyChanged only when a setter stores a different value. The constructors assign through the
' property setters, so building an instance also raises change events. HasValue reports whether an
' id or a name was set.
Imports System.ComponentModel
Imports System.Runtime.Serialization

<DataContract()>
Public Class ArtistInfo
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#Region "Properties"
    Private _ArtistId As Integer
    ''' <summary>
    ''' With EmitDefaultValue False, an id of 0 is left out of the serialized data, as are a Nothing
    ''' name and an empty Verified.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property ArtistId As Integer
        Get
            Return _ArtistId
        End Get
        Set(value As Integer)
            If Not _ArtistId.Equals(value) Then
                _ArtistId = value
                NotifyPropertyChanged("ArtistId")
            End If
        End Set
    End Property

    Private _ArtistName As String
    <DataMember(EmitDefaultValue:=False)>
    Public Property ArtistName As String
        Get
            Return _ArtistName
        End Get
        Set(value As String)
            ' While the stored name is Nothing, every call assigns and raises the event, even when
            ' the new value is also Nothing.
            If _ArtistName Is Nothing OrElse Not _ArtistName.Equals(value) Then
                _ArtistName = value
                NotifyPropertyChanged("ArtistName")
            End If
        End Set
    End Property

    Private _Verified As Int32?
    <DataMember(EmitDefaultValue:=False)>
    Public Property Verified() As Int32?
        Get
            Return _Verified
        End Get
        Set(ByVal value As Int32?)
            ' With no stored value, every set raises the event; once a number is held, setting the
            ' same number again does nothing.
            If Not _Verified.HasValue OrElse Not _Verified.Equals(value) Then
                _Verified = value
                NotifyPropertyChanged("Verified")
            End If
        End Set
    End Property

#End Region

#Region "Constructors"
    Public Sub New()
    End Sub
    Public Sub New(ByVal id As Integer, ByVal name As String)
        Me.ArtistId = id
        Me.ArtistName = name
    End Sub
    Public Sub New(ByVal id As Integer, ByVal name As String, ByVal verified As Int32?)
        Me.ArtistId = id
        Me.ArtistName = name
        Me.Verified = verified
    End Sub

    Public Sub New(ByVal copyFromArtist As ArtistInfo)
        ' A Nothing source leaves id 0 and the other fields unset.
        If copyFromArtist Is Nothing Then
            Return
        End If
        With copyFromArtist
            Me.ArtistId = .ArtistId
            Me.ArtistName = .ArtistName
            Me.Verified = .Verified
        End With
    End Sub
#End Region

#Region "SubFunctions"
    Public Function HasValue() As Boolean
        ' True for a non-empty name or a non-zero id, and Or evaluates both sides; for example,
        ' name Nothing with id 5 gives True, and name Nothing with id 0 gives False.
        Return Me.ArtistName > "" Or Not Me.ArtistId.Equals(0)
    End Function
#End Region

End Class
