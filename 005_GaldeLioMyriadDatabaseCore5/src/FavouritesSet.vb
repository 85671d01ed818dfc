Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Xml
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' A favourites set: a titled grid of favourite buttons (FavouriteItemViewModel, FavouriteIndex 1
''' to NUMBER_FAVOURITES), each holding a media item or empty, kept as an XML file:
''' &lt;favouritesSet type title stationId&gt; with a &lt;favourite index&gt; element per filled
''' button holding its media item (data contract XML).
''' </summary>
<DataContract>
Public Class FavouritesSet
    Implements INotifyPropertyChanged

    ''' <summary>How many buttons a set has (a grid of up to 10 x 10).</summary>
    Public Const NUMBER_FAVOURITES As Integer = 100
    ''' <summary>The extension of set files.</summary>
    Public Const FILE_EXTENSION As String = ".xml"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>An empty personal set (for serialisation).</summary>
    Public Sub New()
        Me.New(DbCoreShared.FavouritesTypeEnum.Personal, Nothing, 0)
    End Sub

    ''' <summary>
    ''' A set of the given type for the station: read from the file when it names one that exists,
    ''' otherwise empty (titled after the file when there is one).
    ''' </summary>
    Public Sub New(setType As DbCoreShared.FavouritesTypeEnum, filename As String, stationId As Integer)
        _SetType = setType
        _StationId = stationId
        MakeEmptySlots()
        If Not String.IsNullOrEmpty(filename) Then
            _Filename = filename
            _Title = Path.GetFileNameWithoutExtension(filename)
            If File.Exists(filename) Then LoadFromFile(filename)
        End If
    End Sub

#Region "Properties"

    Private _SetType As DbCoreShared.FavouritesTypeEnum
    <DataMember> Public Property SetType As DbCoreShared.FavouritesTypeEnum
        Get
            Return _SetType
        End Get
        Set(value As DbCoreShared.FavouritesTypeEnum)
            If _SetType <> value Then
                _SetType = value
                NotifyPropertyChanged(NameOf(SetType))
            End If
        End Set
    End Property

    Private _Title As String = ""
    <DataMember> Public Property Title As String
        Get
            Return _Title
        End Get
        Set(value As String)
            If _Title <> value Then
                _Title = If(value, "")
                NotifyPropertyChanged(NameOf(Title))
            End If
        End Set
    End Property

    Private _Filename As String = ""
    ''' <summary>The file the set was read from or last saved to ("" for a new set).</summary>
    <DataMember> Public Property Filename As String
        Get
            Return _Filename
        End Get
        Set(value As String)
            If _Filename <> value Then
                _Filename = If(value, "")
                NotifyPropertyChanged(NameOf(Filename))
            End If
        End Set
    End Property

    Private _StationId As Integer
    ''' <summary>The station whose favourites these are (0 for any).</summary>
    <DataMember> Public Property StationId As Integer
        Get
            Return _StationId
        End Get
        Set(value As Integer)
            If _StationId <> value Then
                _StationId = value
                NotifyPropertyChanged(NameOf(StationId))
            End If
        End Set
    End Property

    Private _FavouritesList As ObservableCollection(Of FavouriteItemViewModel)
    ''' <summary>The buttons in order, FavouriteIndex 1 first; empty ones have no media item.</summary>
    Public ReadOnly Property FavouritesList As ObservableCollection(Of FavouriteItemViewModel)
        Get
            Return _FavouritesList
        End Get
    End Property

    ''' <summary>The filled buttons' media items by index, as the set crosses a connection.</summary>
    <DataMember> Private Property Favourites As Dictionary(Of Integer, MediaItem)
        Get
            Return _FavouritesList.Where(Function(f) f.MediaItem IsNot Nothing).ToDictionary(Function(f) f.FavouriteIndex, Function(f) f.MediaItem)
        End Get
        Set(value As Dictionary(Of Integer, MediaItem))
            If _FavouritesList Is Nothing Then MakeEmptySlots()
            If value Is Nothing Then Return
            For Each pair In value
                SetFavourite(pair.Key, pair.Value)
            Next
        End Set
    End Property

#End Region

#Region "Buttons"

    Private Sub MakeEmptySlots()
        _FavouritesList = New ObservableCollection(Of FavouriteItemViewModel)(
            Enumerable.Range(1, NUMBER_FAVOURITES).Select(Function(i) New FavouriteItemViewModel(i, _SetType)))
    End Sub

    <OnDeserializing>
    Private Sub OnDeserializing(context As StreamingContext)
        ' The data contract serializer makes no constructor call.
        _Title = ""
        _Filename = ""
        MakeEmptySlots()
    End Sub

    ''' <summary>Puts a media item on a button (Nothing empties it); False for an index outside the set.</summary>
    Public Function SetFavourite(favouriteIndex As Integer, mediaItem As MediaItem) As Boolean
        If favouriteIndex < 1 OrElse favouriteIndex > _FavouritesList.Count Then Return False
        _FavouritesList(favouriteIndex - 1).MediaItem = mediaItem
        Return True
    End Function

#End Region

#Region "Files"

    Private Shared _MediaItemSerializer As DataContractSerializer

    ''' <summary>The serializer of the buttons' media items, made when a button is first written or read.</summary>
    Private Shared Function MediaItemSerializer() As DataContractSerializer
        If _MediaItemSerializer Is Nothing Then _MediaItemSerializer = New DataContractSerializer(GetType(MediaItem))
        Return _MediaItemSerializer
    End Function

    ''' <summary>The set as its file's XML.</summary>
    Public Function ToXml() As XElement
        Dim x As New XElement("favouritesSet",
                              New XAttribute("type", _SetType.ToString()),
                              New XAttribute("title", _Title),
                              New XAttribute("stationId", _StationId))
        For Each favourite In _FavouritesList.Where(Function(f) f.MediaItem IsNot Nothing)
            Dim itemX As New XDocument
            Using writer As XmlWriter = itemX.CreateWriter()
                MediaItemSerializer().WriteObject(writer, favourite.MediaItem)
            End Using
            x.Add(New XElement("favourite", New XAttribute("index", favourite.FavouriteIndex), itemX.Root))
        Next
        Return x
    End Function

    ''' <summary>Takes the title, station and buttons from a set file's XML (the type stays the set's own).</summary>
    Public Sub FromXml(x As XElement)
        MakeEmptySlots()
        If x Is Nothing Then Return
        If x.@title IsNot Nothing Then Title = x.@title
        Dim station As Integer
        If Integer.TryParse(x.@stationId, station) Then StationId = station
        For Each favouriteX In x.Elements("favourite")
            ReadFavourite(favouriteX)
        Next
        NotifyPropertyChanged(NameOf(FavouritesList))
    End Sub

    ''' <summary>Puts a &lt;favourite index&gt; element's media item on its button.</summary>
    Private Sub ReadFavourite(favouriteX As XElement)
        Dim index As Integer
        Dim itemX As XElement = favouriteX.Elements.FirstOrDefault()
        If Not Integer.TryParse(favouriteX.@index, index) OrElse itemX Is Nothing Then Return
        Using reader As XmlReader = itemX.CreateReader()
            SetFavourite(index, TryCast(MediaItemSerializer().ReadObject(reader), MediaItem))
        End Using
    End Sub

    ''' <summary>Reads the set from a file; False (the set left empty) when it cannot be read.</summary>
    Public Function LoadFromFile(filename As String) As Boolean
        Try
            Using stream As FileStream = File.Open(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                FromXml(XDocument.Load(stream).Root)
            End Using
            Me.Filename = filename
            If String.IsNullOrEmpty(_Title) Then Title = Path.GetFileNameWithoutExtension(filename)
            Return True
        Catch ex As Exception
            MakeEmptySlots()
            Return False
        End Try
    End Function

    ''' <summary>Saves the set to its own file.</summary>
    Public Function SaveToFile() As BooleanResult
        Return SaveToFile(_Filename)
    End Function

    ''' <summary>Saves the set to a file (its folder made when missing); the set then belongs to that file.</summary>
    Public Function SaveToFile(filename As String) As BooleanResult
        If String.IsNullOrWhiteSpace(filename) Then Return New BooleanResult(False, "The favourites set has no file name")
        Try
            Dim folder As String = Path.GetDirectoryName(filename)
            If Not String.IsNullOrEmpty(folder) Then Directory.CreateDirectory(folder)
            Dim doc As New XDocument(ToXml())
            doc.Save(filename)
            Me.Filename = filename
            Return New BooleanResult(True)
        Catch ex As Exception
            Return New BooleanResult(False, ex)
        End Try
    End Function

    ''' <summary>
    ''' The set files in a folder (Nothing when it does not exist), in file name order when sorted.
    ''' </summary>
    Public Shared Function GetAllSetsFilenames(rootDirectory As String, sorted As Boolean) As ObservableCollection(Of String)
        If String.IsNullOrEmpty(rootDirectory) OrElse Not Directory.Exists(rootDirectory) Then Return Nothing
        Dim files As IEnumerable(Of String) = Directory.EnumerateFiles(rootDirectory, "*" & FILE_EXTENSION)
        If sorted Then files = files.OrderBy(Function(f) Path.GetFileNameWithoutExtension(f), StringComparer.CurrentCultureIgnoreCase)
        Return New ObservableCollection(Of String)(files)
    End Function

    Public Overrides Function ToString() As String
        Return _Title
    End Function

#End Region

End Class
