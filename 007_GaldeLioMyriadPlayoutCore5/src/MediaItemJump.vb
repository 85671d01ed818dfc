' Keeps an ordered list of media jump entries, splits it into fixed-size pages for a WPF view, and
' loads or saves the list as an XML file of jump elements. Any change to the items or the page
' size recomputes the page count and clamps the current page, and that refreshes the page slice,
' the captions and the Prism previous/next commands. Loading clears the list and rebuilds a view
' model from each jump element, while saving writes the current view models back. With watching
' on, each file change restarts a 100 ms one-shot timer, so a burst of writes leads to one reload
' on the application's dispatcher.
Imports GaldeLio.Common5
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Xml.Linq
Imports GaldeLio.Common5.Metrics

Namespace Media.Jump
Public Class MediaItemJumpSet
	Implements INotifyPropertyChanged

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	Protected Friend Sub NotifyPropertyChanged(propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub

	''' <summary>
	''' Used only by LoadFromFile, which reports the set type and the number of jumps loaded.
	''' </summary>
	Private _Metrics As New Common5.Metrics.ObjectWatcher(Me)

	Public Sub New()

	End Sub

	Public Sub New(setType As MyriadDatabaseCore5.DbCoreShared.MediaItemJumpSetTypeEnum)
		Me.SetType = setType
	End Sub

	Private _SetType As MyriadDatabaseCore5.DbCoreShared.MediaItemJumpSetTypeEnum

	Public Property SetType As MyriadDatabaseCore5.DbCoreShared.MediaItemJumpSetTypeEnum
		Get
			Return _SetType
		End Get
		Private Set(value As MyriadDatabaseCore5.DbCoreShared.MediaItemJumpSetTypeEnum)
			If _SetType.Equals(value) = False Then
				_SetType = value
				NotifyPropertyChanged("SetType")
			End If
		End Set
	End Property

	Private WithEvents _Items As New ObservableCollection(Of MediaJumpItemViewModel)

	Public ReadOnly Property Items As ObservableCollection(Of MediaJumpItemViewModel)
		Get
			Return _Items
		End Get
	End Property

	''' <summary>
	''' Fires for every add, remove and clear, so LoadFromFile recomputes paging once for its Clear
	''' and once for each item it adds.
	''' </summary>
	Private Sub _Items_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _Items.CollectionChanged
		UpdatePageCount()
	End Sub

	Public Event OnPageChanging(sender As MediaItemJumpSet, e As MediaItemJumpSet.PageChangingEventArgs)
	Public Event OnPageChanged(sender As MediaItemJumpSet, e As MediaItemJumpSet.PageChangingEventArgs)

#Region "pagination"


	''' <summary>
	''' UpdatePageCount uses at least 1 as the divisor, so a value of 0 or less does not cause a
	''' division by zero there.
	''' </summary>
	Private _MaxItemsPerPage As Integer = 5

	Public Property MaxItemsPerPage As Integer
		Get
			Return _MaxItemsPerPage
		End Get
		Set(value As Integer)
			If _MaxItemsPerPage.Equals(value) = False Then
				_MaxItemsPerPage = value
				NotifyPropertyChanged("MaxItemsPerPage")
				UpdatePageCount()
			End If
		End Set
	End Property

	Private _NumberPages As Integer = 1

	Public Property NumberPages As Integer
		Get
			Return _NumberPages
		End Get
		Private Set(value As Integer)
			If _NumberPages.Equals(value) = False Then
				_NumberPages = value
				NotifyPropertyChanged("NumberPages")
			End If
		End Set
	End Property

	Private Sub UpdatePageCount()
		' Example: 12 items at 5 per page gives 12/5 = 2.4, rounded up to 3 pages. If the items
		' then drop to 8 while on index 2, there are 2 pages and the index is clamped to 1.
		NumberPages = Math.Ceiling(Items.Count / Max(MaxItemsPerPage, 1))
		CurrentPageIndex = ToRange(CurrentPageIndex, 0, NumberPages - 1)
	End Sub

	Private _CurrentPageIndex As Integer = 0
	Public Property CurrentPageIndex As Integer
		Get
			Return _CurrentPageIndex
		End Get
		Set(value As Integer)
			' Out-of-range requests are clamped before comparing, so asking for the page after the
			' last one stays on the last page. An OnPageChanging handler can set Cancel to keep
			' the old page, and OnPageChanged gets the same args object afterwards.
			value = ToRange(value, 0, NumberPages - 1)
			If _CurrentPageIndex.Equals(value) = False Then
				Dim pageChangedEventArgs As New PageChangingEventArgs(_CurrentPageIndex, value)
				RaiseEvent OnPageChanging(Me, pageChangedEventArgs)
				If pageChangedEventArgs.Cancel Then Return
				_CurrentPageIndex = value
				NotifyPropertyChanged("CurrentPageIndex")
				RaiseEvent OnPageChanged(Me, pageChangedEventArgs)
			End If
			' These notifications run even when the index is unchanged or the change was
			' cancelled. This lets UpdatePageCount refresh the slice, captions and commands after
			' the items change on the same page.
			NotifyPropertyChanged("CurrentPageItems")
			NotifyPropertyChanged("PreviousPageCaption")
			NotifyPropertyChanged("NextPageCaption")
			PreviousPageCommand.RaiseCanExecuteChanged()
			NotifyPropertyChanged("IsPreviousPageEnabled")
			NextPageCommand.RaiseCanExecuteChanged()
			NotifyPropertyChanged("IsNextPageEnabled")
		End Set
	End Property

	Public ReadOnly Property CurrentPageItems As ObservableCollection(Of MediaJumpItemViewModel)
		Get
			' Builds a new collection on each read, so the view only sees item changes when
			' CurrentPageItems is notified. Example: index 1 at 5 per page skips 5 and takes 5,
			' giving items 6 to 10.
			Return New ObservableCollection(Of MediaJumpItemViewModel)(_Items.Skip(CurrentPageIndex * MaxItemsPerPage).Take(MaxItemsPerPage).ToList)
		End Get
	End Property

	Private _PreviousPageCommand As New Prism.Commands.DelegateCommand(AddressOf ExecutePreviousPage, AddressOf PreviousPageEnabled)

	Public ReadOnly Property PreviousPageCommand As Prism.Commands.DelegateCommand
		Get
			Return _PreviousPageCommand
		End Get
	End Property

	Public Function PreviousPageEnabled() As Boolean
		Return _CurrentPageIndex > 0
	End Function

	Public ReadOnly Property IsPreviousPageEnabled As Boolean
		Get
			Return PreviousPageEnabled()
		End Get
	End Property

	Private Sub ExecutePreviousPage()
		CurrentPageIndex -= 1
	End Sub

	Public ReadOnly Property PreviousPageCaption As String
		Get
			If _CurrentPageIndex > 0 Then
				' Shows the 1-based range of the page before the current one. Example: index 2 at
				' 5 per page gives "6-10". The first page shows a single space instead.
				Return String.Format("{0}-{1}", ((_CurrentPageIndex - 1) * _MaxItemsPerPage + 1).ToString, (_CurrentPageIndex * _MaxItemsPerPage).ToString)
			Else
				Return " "
			End If
		End Get
	End Property

	Private _NextPageCommand As New Prism.Commands.DelegateCommand(AddressOf ExecuteNextPage, AddressOf NextPageEnabled)

	Public ReadOnly Property NextPageCommand As Prism.Commands.DelegateCommand
		Get
			Return _NextPageCommand
		End Get
	End Property

	Public Function NextPageEnabled() As Boolean
		Return _CurrentPageIndex < _NumberPages - 1
	End Function

	Public ReadOnly Property IsNextPageEnabled As Boolean
		Get
			Return NextPageEnabled()
		End Get
	End Property

	Private Sub ExecuteNextPage()
		CurrentPageIndex += 1
	End Sub

	Public ReadOnly Property NextPageCaption As String
		Get
			If _CurrentPageIndex < _NumberPages - 1 Then
				' The end of the range is capped at the item count. Example: 12 items, index 1, 5
				' per page gives a start of 2*5+1 = 11 and an end of Min(15, 12) = 12, so "11-12".
				Return String.Format("{0}-{1}", ((_CurrentPageIndex + 1) * _MaxItemsPerPage + 1).ToString, Min((_CurrentPageIndex + 2) * _MaxItemsPerPage, _Items.Count).ToString)
			Else
				Return " "
			End If
		End Get
	End Property


#End Region
#Region "load/save"

	''' <summary>
	''' Both page events share one instance. Cancel is read only after OnPageChanging.
	''' </summary>
	Public Class PageChangingEventArgs
		Inherits EventArgs
		Public CurrentPage As Integer
		Public NewPage As Integer
		Public Cancel As Boolean
		Public Sub New(currentPage As Integer, newPage As Integer)
			Me.CurrentPage = currentPage
			Me.NewPage = newPage
		End Sub
	End Class

	Private _Filename As String = ""
	Public ReadOnly Property Filename As String
		Get
			Return _Filename
		End Get
	End Property

	Public Function LoadFromFile(filename As String) As Boolean

		Items.Clear()
		' The name is stored before the existence check. A missing file therefore still leaves an
		' empty list and a name for RefreshFromFile and the file watcher to use.
		_Filename = filename
		If CheckFileExists(filename) = False Then Return False

		Try
			' Opening with write and delete sharing lets another process keep writing the file
			' while it is read.
			Using fs As System.IO.FileStream = System.IO.File.Open(filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read Or IO.FileShare.Write Or IO.FileShare.Delete)
				Dim saxDoc As XDocument = XDocument.Load(fs)
				' Descendants finds jump elements at any depth, not just under the root. A missing
				' mediaId reads as 0.
				Dim xItems = From i In saxDoc.Descendants(XName.Get("jump"))
				For Each entry In xItems
					If entry IsNot Nothing Then
						' Only a temporary holder. Its three values are passed into the view model
						' that is stored.
						Dim newItem As New MediaItemJump
						With newItem
							.Caption = XmlFn.ReadSettingFromXml(entry, "caption", "")
							.MediaId = XmlFn.ReadSettingFromXml(entry, "mediaId", 0)
							.ImageKey = XmlFn.ReadSettingFromXml(entry, "imageKey", "")
						End With
						Items.Add(New MediaJumpItemViewModel(newItem.MediaId, newItem.Caption, newItem.ImageKey))
					End If
				Next
				Dim d As New Dictionary(Of String, Double)
				d("jumpCount") = Items.Count
				_Metrics.TrackEvent("LoadFromFile", GetPropertiesFromPairsArray("setType", Me.SetType.ToString), d)
				Return True
			End Using
		Catch ex As Exception
			' Any parse or IO error returns False and keeps whatever items were added before the
			' failure.
			Return False
		End Try

	End Function

	Public Sub RefreshFromFile()
		' Reloads the name last given to LoadFromFile and ignores the result.
		LoadFromFile(_Filename)
	End Sub

	Public Function SaveToFile(filename As String) As Boolean

		' Watching is paused only when saving over the watched file, so the save does not trigger
		' a reload of itself. Finally turns watching back on even if the save fails. For any other
		' file, setting IsWatchingFile to True again does nothing because it is already on.
		Dim reenableWatch As Boolean = _IsWatchingFile

		Try

			If filename.Equals(_Filename) And _IsWatchingFile = True Then
				IsWatchingFile = False
			End If

			Dim doc As New XElement(XName.Get("jumpSet"))

			' Writes every item, not just the current page, in list order, using the same element
			' names LoadFromFile reads. SaveToFile does not change Filename.
			doc.Add(_Items.Select(Function(j)
									  Dim xj As XElement = New XElement((XName.Get("jump")))
									  xj.Add(XmlFn.ToXElement(j.JumpItem.Caption, XName.Get("caption")))
									  xj.Add(XmlFn.ToXElement(j.JumpItem.MediaId, XName.Get("mediaId")))
									  xj.Add(XmlFn.ToXElement(j.JumpItem.ImageKey, XName.Get("imageKey")))
									  Return xj
								  End Function))

			'Save the document
			doc.Save(filename)

			Return True

		Catch ex As Exception

			ReportError(String.Format("saving the Favourites to '{0}'", filename), ex, False)
			Return False

		Finally

			If reenableWatch Then IsWatchingFile = True

		End Try

	End Function

	Private _IsWatchingFile As Boolean
	Public Property IsWatchingFile As Boolean
		Get
			Return _IsWatchingFile
		End Get
		Set(value As Boolean)
			If _IsWatchingFile.Equals(value) = False Then
				If value Then
					' A watcher whose directory and filter no longer match Filename is dropped so
					' a new one is made for the current file.
					If _FileWatcher IsNot Nothing AndAlso _FileWatcher.Path & "\" & _FileWatcher.Filter <> _Filename Then
						_FileWatcher.EnableRaisingEvents = False
						_FileWatcher = Nothing
					End If
					If _FileWatcher Is Nothing Then
						Try
							_FileWatcher = New IO.FileSystemWatcher(IO.Path.GetDirectoryName(_Filename), IO.Path.GetFileName(_Filename))
						Catch ex As Exception
							' If the watcher cannot be created, the property stays False and no
							' change is raised.
							_IsWatchingFile = False
							Exit Property
						End Try
					End If
					_FileWatcher.EnableRaisingEvents = True
				ElseIf _FileWatcher IsNot Nothing Then
					' Turning off keeps the watcher so that turning on again can reuse it.
					_FileWatcher.EnableRaisingEvents = False
				End If
				_IsWatchingFile = value
				NotifyPropertyChanged("IsWatchingFile")
			End If
		End Set
	End Property

	Private WithEvents _FileWatcher As IO.FileSystemWatcher
	Private ReadOnly _ReloadFileTimerLock As New Object
	''' <summary>
	''' FileSystemWatcher raises several Changed events for one save, on pool threads. Restarting
	''' the shared timer under the lock delays the reload until 100 ms pass with no further change.
	''' </summary>
	Private Sub _FileWatcher_Changed(sender As Object, e As IO.FileSystemEventArgs) Handles _FileWatcher.Changed
		SyncLock _ReloadFileTimerLock
			If _ReloadFileTimer Is Nothing Then
				_ReloadFileTimer = New Timers.Timer(100) With {.AutoReset = False}
			Else
				_ReloadFileTimer.Stop()
			End If
			_ReloadFileTimer.Start()
		End SyncLock
	End Sub

	Private Sub _FileWatcher_Deleted(sender As Object, e As IO.FileSystemEventArgs) Handles _FileWatcher.Deleted
	End Sub

	Private WithEvents _ReloadFileTimer As Timers.Timer
	Private Sub _ReloadFileTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _ReloadFileTimer.Elapsed
		SyncLock _ReloadFileTimerLock
			If _ReloadFileTimer IsNot Nothing Then _ReloadFileTimer.Stop()
			' The timer is cleared under the lock so the next change creates a new one, and the
			' reload itself runs outside the lock.
			_ReloadFileTimer = Nothing
		End SyncLock
		Dim app As Application = Application.Current
		If app IsNot Nothing Then
			' Items raises collection notifications for the bound view, so the reload is queued on
			' the dispatcher thread. Without an application it runs on the timer thread.
			app.Dispatcher.BeginInvoke(New Action(AddressOf RefreshFromFile))
		Else
			RefreshFromFile()
		End If
	End Sub


#End Region

End Class
End Namespace

''' <summary>
''' Holds a media id, caption and image resource key, raises change notification for each, and
''' resolves the key to an image from the application's resources.
''' </summary>
Public Class MediaItemJump
	Implements INotifyPropertyChanged

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	Protected Friend Sub NotifyPropertyChanged(propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub

	Private _MediaId As Integer
	Public Property MediaId As Integer
		Get
			Return _MediaId
		End Get
		Set(value As Integer)
			If _MediaId.Equals(value) = False Then
				_MediaId = value
				NotifyPropertyChanged("MediaId")
			End If
		End Set
	End Property

	Private _Caption As String
	Public Property Caption As String
		Get
			Return _Caption
		End Get
		Set(value As String)
			' While Caption is null, any assignment raises a change, including assigning Nothing
			' again.
			If _Caption Is Nothing OrElse _Caption.Equals(value) = False Then
				_Caption = value
				NotifyPropertyChanged("Caption")
			End If
		End Set
	End Property

	Private _ImageKey As String
	Public Property ImageKey As String
		Get
			Return _ImageKey
		End Get
		Set(value As String)
			If _ImageKey Is Nothing OrElse _ImageKey.Equals(value) = False Then
				_ImageKey = value
				NotifyPropertyChanged("ImageKey")
				' Image and HasImage are derived from the key, so they are notified with it.
				NotifyPropertyChanged("Image")
				NotifyPropertyChanged("HasImage")
			End If
		End Set
	End Property

	Public ReadOnly Property HasImage As Boolean
		Get
			' A key made only of whitespace counts as no image here. Image only rejects null or
			' empty keys, so it still tries to look one up.
			Return Not (String.IsNullOrWhiteSpace(_ImageKey))
		End Get
	End Property

	Public ReadOnly Property Image As System.Windows.Media.Imaging.BitmapImage
		Get
			If String.IsNullOrEmpty(_ImageKey) Then
				Return Nothing
			Else
				Try
					' A missing resource, a resource that is not a BitmapImage, or no current
					' application all throw, and every such case returns Nothing.
					Return Application.Current.FindResource(_ImageKey)
				Catch ex As Exception
					Return Nothing
				End Try
			End If
		End Get
	End Property

	Public Sub New()

	End Sub

	''' <summary>
	''' Copy constructor
	''' </summary>
	''' <param name="copyFromJump"></param>
	Public Sub New(copyFromJump As MediaItemJump)
		' A null source leaves the defaults: MediaId 0, and Caption and ImageKey set to Nothing.
		If copyFromJump IsNot Nothing Then
			With copyFromJump
				MediaId = .MediaId
				Caption = .Caption
				ImageKey = .ImageKey
			End With
		End If
	End Sub

	Public Sub New(mediaId As Integer, caption As String, imageKey As String)
		Me.MediaId = mediaId
		Me.Caption = caption
		Me.ImageKey = imageKey
	End Sub


End Class
