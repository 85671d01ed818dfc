' Keeps a bindable list of favourites-set files found in one folder and keeps it in step with the
' disk. Setting BaseDirectory creates the folder and replaces a FileSystemWatcher on its *.xml
' files. ReloadSets rebuilds the whole list from a directory scan, while the watcher handlers add,
' remove or rename single items on the UI dispatcher. SetType and IsEditable are copied into every
' item created here, and IsEditable also gates AddSetCommand. AddNewSet only writes a new file and
' raises NewSetAddedEvent; it does not add to Items, and nothing in the constructors calls
' ReloadSets.
Imports System.IO
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization
Imports System.Windows
Imports Prism.Commands
Imports GaldeLio.MyriadDatabaseCore5

<DataContract(Name:="favouritesSetList")>
Public Class FavouritesSetList
    Implements INotifyPropertyChanged
    Implements IDisposable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub


    ''' <summary>
    ''' Being WithEvents, the CollectionChanged handler follows whatever collection this field
    ''' holds, so a collection assigned through Items still drives HasItems.
    ''' </summary>
    Private WithEvents _Items As New ObservableCollection(Of FavouritesSetListItem)

    <DataMember(Name:="items")>
    Public Property Items As ObservableCollection(Of FavouritesSetListItem)
        Get
            ' Recreated on demand so Items never returns Nothing, including when the field
            ' initializer did not run, as under DataContract deserialization.
            If _Items Is Nothing Then _Items = New ObservableCollection(Of FavouritesSetListItem)
            Return _Items
        End Get
        Set(value As ObservableCollection(Of FavouritesSetListItem))
            ' ObservableCollection does not override Equals, so this is a reference check and
            ' assigning the same instance does nothing. The old collection is cleared before the
            ' swap, so anyone still holding it sees it emptied.
            If _Items Is Nothing OrElse Not _Items.Equals(value) Then
                ' This SHOULD get picked up by the calling DataGrid and update it.
                If _Items IsNot Nothing Then _Items.Clear()
                _Items = value
                NotifyPropertyChanged("Items")
            End If
        End Set
    End Property

    ''' <summary>
    ''' HasItems has no setter of its own, so every add, remove or clear re-announces it here.
    ''' </summary>
    Private Sub _Items_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _Items.CollectionChanged
        NotifyPropertyChanged("HasItems")
    End Sub

    Public ReadOnly Property HasItems As Boolean
        Get
            Return Items.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Matches full paths case-insensitively and returns the first match, e.g. "C:\Favs\A.XML"
    ''' finds an item stored as "c:\favs\a.xml". A blank name or no match gives -1.
    ''' </summary>
    Public Function IndexOf(filename As String) As Integer
        If String.IsNullOrWhiteSpace(filename) Then Return -1
        Dim targetItem As FavouritesSetListItem = (From itm In Items Where itm.Filename.Equals(filename, StringComparison.InvariantCultureIgnoreCase) Select itm).FirstOrDefault
        If targetItem Is Nothing Then Return -1
        Return Items.IndexOf(targetItem)
    End Function

    ' FilesystemWatcher support

    Private _BaseDirectory As String = ""

    Public Property BaseDirectory As String
        Get
            Return _BaseDirectory
        End Get
        Set(value As String)
            ' The old watcher is disposed before anything else, so a change of folder never leaves
            ' two watchers running.
            If _BaseDirectory Is Nothing OrElse Not _BaseDirectory.Equals(value) Then
                Me._DirectoryWatcher?.Dispose()
                Me._DirectoryWatcher = Nothing
                _BaseDirectory = value
                ' Any non-empty string sorts after "", so "" or Nothing leaves the list with no
                ' watcher at all.
                If _BaseDirectory > "" Then
                    Try
                        ' Creating an existing folder does nothing. The folder must exist before
                        ' the watcher is built on it. A failure is only reported: BaseDirectory
                        ' keeps the new value and has no watcher.
                        System.IO.Directory.CreateDirectory(_BaseDirectory)
                        _DirectoryWatcher = New System.IO.FileSystemWatcher(_BaseDirectory, "*.xml")
                        With _DirectoryWatcher
                            ' File-name and directory-name changes cover create, delete and
                            ' rename. LastWrite only feeds the Changed handler, which is empty.
                            .NotifyFilter = System.IO.NotifyFilters.FileName Or System.IO.NotifyFilters.DirectoryName Or System.IO.NotifyFilters.LastWrite
                            .EnableRaisingEvents = True
                        End With
                    Catch ex As Exception
                        ReportError($"creating the User Preferences Folder '{_BaseDirectory}'", ex, False)
                    End Try
                End If
                NotifyPropertyChanged("BaseDirectory")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Clears the list, makes sure the folder exists, then adds one item per file returned by
    ''' FavouritesSet.GetAllSetsFilenames. Each item uses the current SetType and IsEditable. It
    ''' returns the item count, or 0 when the folder cannot be created.
    ''' </summary>
    Public Function ReloadSets() As Integer
        Dim xtraInfo As String = $"BaseDirectory={_BaseDirectory}"
        EnterMethod(xtraInfo)
        If Items IsNot Nothing Then Items.Clear()
        Dim rootDirectory As String = _BaseDirectory
        If Not SharedMethods.CreateDirectory(rootDirectory, False) Then
            xtraInfo = $"failed to create favourites directory {rootDirectory}"
            ExitMethod(xtraInfo)
            Return 0
        End If
        Dim filenames As ObservableCollection(Of String) = FavouritesSet.GetAllSetsFilenames(rootDirectory, True)
        If filenames IsNot Nothing Then
            For Each filename In filenames
                Me.Items.Add(New FavouritesSetListItem(filename, _SetType, _IsEditable))
            Next
        End If
        xtraInfo = $"Returning :{Items.Count} items"
        ExitMethod(xtraInfo)
        Return If(Items Is Nothing, 0, Items.Count)
    End Function

    Private _SetType As DbCoreShared.FavouritesTypeEnum = DbCoreShared.FavouritesTypeEnum.Undefined

    <DataMember(Name:="setType")>
    Public Property SetType As DbCoreShared.FavouritesTypeEnum
        Get
            Return _SetType
        End Get
        Private Set(value As DbCoreShared.FavouritesTypeEnum)
            ' Only the constructors assign this, so every item built later shares the type given
            ' at construction.
            If Not _SetType.Equals(value) Then
                _SetType = value
                NotifyPropertyChanged("SetType")
            End If
        End Set
    End Property

    Private _IsEditable As Boolean = False

    <DataMember(Name:="isEditable")>
    Public Property IsEditable As Boolean
        Get
            Return _IsEditable
        End Get
        Set(value As Boolean)
            ' Items are updated before the change test, so assigning an unchanged value still
            ' pushes it to every existing item.
            For Each flsi In Items
                flsi.IsEditable = value
            Next
            If Not _IsEditable.Equals(value) Then
                _IsEditable = value
                NotifyPropertyChanged("IsEditable")
                ' AddSetCommand reads _IsEditable, so a bound button is re-enabled or disabled as
                ' editability changes.
                _AddSetCommand?.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

#Region "Commands"

    Public Event NewSetAddedEvent(sender As FavouritesSetList, newSet As FavouritesSet)

    Private _AddSetCommand As New DelegateCommand(AddressOf AddNewSet, AddressOf CanExecuteAddNewSet)
    Public ReadOnly Property AddSetCommand As DelegateCommand
        Get
            Return _AddSetCommand
        End Get
    End Property

    ''' <summary>
    ''' Fun starts here...
    ''' </summary>
    Public Sub AddNewSet()
        ' With no folder set, adding does nothing and shows no message.
        If _BaseDirectory = "" Then Return
        Dim newFilename As String = ""
        Try
            ' An empty folder gets a fixed first name chosen by SetType, e.g. "My First Favourites
            ' Set.xml" for user favourites.
            If Directory.EnumerateFiles(_BaseDirectory, "*.xml").Count = 0 Then
                ' Special early first file
                Select Case _SetType
                    Case DbCoreShared.FavouritesTypeEnum.UserFavourites
                        newFilename = "My First Favourites Set"
                    Case DbCoreShared.FavouritesTypeEnum.SharedFavourites
                        newFilename = "First Shared Favourites Set"
                End Select
                newFilename = _BaseDirectory & "\" & newFilename & ".xml"
            Else
                ' Takes the lowest free number, so with "Untitled Set 1.xml" and "Untitled Set
                ' 3.xml" present the new file is "Untitled Set 2.xml".
                For i As Integer = 1 To 1000
                    Dim nextTitle As String = $"{_BaseDirectory}\Untitled Set {i.ToString}.xml"
                    If Not File.Exists(nextTitle) Then
                        newFilename = nextTitle
                        Exit For
                    End If
                Next
            End If
            ' Only reached when all 1000 numbered names are taken.
            If newFilename = "" Then
                MessageBox.Show($"No more Sets can be created in the folder '{_BaseDirectory}'", "Add New Set", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
            End If
            ' The title is the bare file name, e.g. "Untitled Set 2". Filename is set and the
            ' event raised only when saving succeeds; a Nothing save result makes the test False.
            Dim result As FavouritesSet = New FavouritesSet(_SetType, Nothing, 0)
            With result
                .Title = Path.GetFileNameWithoutExtension(newFilename)
                If .SaveToFile(newFilename)?.Result Then
                    .Filename = newFilename
                    RaiseEvent NewSetAddedEvent(Me, result)
                End If
            End With
        Catch ex As Exception
            ' Errors from the folder scan and from saving both end here and are reported, not
            ' rethrown.
            ReportError($"looking for Favourites Set Files in {_BaseDirectory}", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Exit gate handler.
    ''' </summary>
    ''' <returns></returns>
    Private Function CanExecuteAddNewSet() As Boolean
        Return _IsEditable
    End Function

    ''' <summary>
    ''' Handles clauses attach to the instance held here, so disposing and replacing it in
    ''' BaseDirectory also moves the event wiring.
    ''' </summary>
    Private WithEvents _DirectoryWatcher As FileSystemWatcher

    Friend ReadOnly Property DirectoryWatcher As FileSystemWatcher
        Get
            Return _DirectoryWatcher
        End Get
    End Property

#Region "File Change Management"

    ''' <summary>
    ''' Content edits don't change which sets exist, so they are ignored.
    ''' </summary>
    Private Sub _DirectoryWatcher_Changed(sender As Object, e As FileSystemEventArgs) Handles _DirectoryWatcher.Changed
    End Sub

    Private Sub _DirectoryWatcher_Created(sender As Object, e As FileSystemEventArgs) Handles _DirectoryWatcher.Created
        ' Watcher events arrive on a worker thread, so the bound collection is only read and
        ' changed through the UI dispatcher. A path already in the list is skipped, so an item
        ' added elsewhere is not duplicated.
        Application.Current.Dispatcher.Invoke(New Action(Sub()
                                                             If IndexOf(e.FullPath) < 0 Then Items.Add(New FavouritesSetListItem(e.FullPath, SetType, IsEditable))
                                                         End Sub))
    End Sub

    ''' <summary>
    ''' Invoke runs synchronously, so the watcher thread waits until the UI thread has removed the
    ''' item. A path not in the list is ignored.
    ''' </summary>
    Private Sub _DirectoryWatcher_Deleted(sender As Object, e As FileSystemEventArgs) Handles _DirectoryWatcher.Deleted
        Application.Current.Dispatcher.Invoke(New Action(Sub()
                                                             Dim index As Integer = IndexOf(e.FullPath)
                                                             If index >= 0 Then Items.RemoveAt(index)
                                                         End Sub))
    End Sub

    ''' <summary>
    ''' A known old path is renamed in place, so the item keeps its position. If the old path is not
    ''' listed, the whole list is rebuilt from disk instead.
    ''' </summary>
    Private Sub _DirectoryWatcher_Renamed(sender As Object, e As RenamedEventArgs) Handles _DirectoryWatcher.Renamed
        Application.Current.Dispatcher.Invoke(New Action(Sub()
                                                             Dim index As Integer = IndexOf(e.OldFullPath)
                                                             If index >= 0 Then
                                                                 Items(index).Filename = e.FullPath
                                                             Else
                                                                 ReloadSets()
                                                             End If
                                                         End Sub))
    End Sub

#End Region

#End Region

    Public Sub New()
    End Sub

    ''' <summary>
    ''' SetType and IsEditable are set before the folder. Since _BaseDirectory already starts as "",
    ''' the BaseDirectory assignment changes nothing, and no watcher is created.
    ''' </summary>
    Public Sub New(setType As DbCoreShared.FavouritesTypeEnum, isEditable As Boolean)
        Me.New
        Me.SetType = setType
        Me.IsEditable = isEditable
        BaseDirectory = ""
    End Sub

    ''' <summary>
    ''' The folder is set last, so the watcher starts only once type and editability are known. The
    ''' list stays empty until ReloadSets is called.
    ''' </summary>
    Public Sub New(baseDirectory As String, setType As DbCoreShared.FavouritesTypeEnum, isEditable As Boolean)
        Me.New
        Me.SetType = setType
        Me.IsEditable = isEditable
        Me.BaseDirectory = baseDirectory
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Repeated Dispose calls do nothing after the first.
        If Not Me.disposedValue Then
            If disposing Then
                ' The watcher is released and the items are cleared here.
                Me._DirectoryWatcher?.Dispose()
                Me._DirectoryWatcher = Nothing
                ' Clearing raises CollectionChanged, so bindings are told that HasItems is now
                ' False.
                Me._Items.Clear()
            End If
            Me.disposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
