' Holds one row of a duplicate report that a WPF view can bind to: either a test item with its
' matching media as children in Duplicates, or one of those matches. Only DuplicateCount and
' Duplicates raise change notices; the other properties are plain. DuplicateCount keeps in step
' with Duplicates only when that property is set or UpdateDuplicateCount is called, not when items
' are added to or removed from the collection.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Imports GaldeLio.MyriadMediaEngineCore5

Public Class DuplicateMediaResult :  Implements INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) _
                    Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#Region "Public Properties"
    Public Property TestItem As DuplicateMediaFinder.FindDuplicateTestItem

    Public Property Title As String
    Public Property ArtistNames As String
    Public Property Duration As TimeSpan?
    Public Property MediaId As Integer?
    Public Property ExternalReference As String
    Public Property ItemDescription As String
    Public Property Category As String
    Public Property Parent As DuplicateMediaResult
    Public Property ItemType As MediaItemTypes


    Public Property ContentExists As MediaItem.ContentExistsEnum = MediaItem.ContentExistsEnum.Unknown

    ''' <summary>
    ''' True for any count that has a value, zero included. For example, after Duplicates is set to
    ''' Nothing the count is 0 and this is still True.
    ''' </summary>
    Public ReadOnly Property HasDuplicates As Boolean
        Get
            Return DuplicateCount.HasValue
        End Get
    End Property


    Public Property DuplicateCount As Integer?
        Get
            Return _DuplicateCount
        End Get
        Set(value As Integer?)
            If _DuplicateCount.Equals(value) Then Return

            _DuplicateCount = value

            NotifyPropertyChanged(NameOf(DuplicateCount))
            NotifyPropertyChanged(NameOf(HasDuplicates))

        End Set
    End Property

    Public Property Duplicates As ObservableCollection(Of DuplicateMediaResult)
        Get
            ' Creating the empty collection here neither changes the count nor raises a notice.
            If _Duplicates Is Nothing Then _Duplicates = New ObservableCollection(Of DuplicateMediaResult)
            Return _Duplicates
        End Get
        Set(value As ObservableCollection(Of DuplicateMediaResult))

            ' Only the same instance returns early. A different collection with equal contents is
            ' still taken, since ObservableCollection compares by reference.
            If _Duplicates IsNot Nothing AndAlso
                _Duplicates.Equals(value) Then Return

            _Duplicates = value

            UpdateDuplicateCount()

            NotifyPropertyChanged(NameOf(Duplicates))

            NotifyPropertyChanged(NameOf(HasDuplicates))
            NotifyPropertyChanged(NameOf(DuplicateCount))

        End Set
    End Property


    ''' <summary>
    ''' Call this after adding or removing items in Duplicates, because the count does not follow
    ''' the collection's own changes.
    ''' </summary>
    Public Sub UpdateDuplicateCount()
        DuplicateCount = If(_Duplicates Is Nothing, 0, _Duplicates.Count)
    End Sub

#End Region

#Region "Private Variables"
    Private _DuplicateCount As Integer?
    Private _Duplicates As ObservableCollection(Of DuplicateMediaResult)
#End Region

End Class
