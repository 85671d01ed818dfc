' Lets the user edit one additional media location, a Media Id range plus a folder path, as a
' dialog. Setting OriginalMediaLocation builds a separate working copy in MediaLocation, and the
' browse command and the form's edits change only that copy. On OK, the copy is checked for a
' valid range, for overlap with the other entries in AllLocations and for a non-blank path. Only
' if every check passes are its values written back onto the original object and the dialog closed
' with a True result. Cancel leaves the original untouched.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Metrics

''' <summary>
''' Interaction logic for AdditionalMediaLocationWindow.xaml
''' </summary>
Public Class AdditionalMediaLocationWindow
    Implements INotifyPropertyChanged

	Private ReadOnly _WindowWatcher As New WindowWatcher(Me)

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	Public Property AllLocations As ObservableCollection(Of SharedSettings.FileLocationsClass.AdditionalMediaLocation)

	''' <summary>
	''' Raises PropertyChanged so bindings on this window refresh the named property.
	''' </summary>
	Protected Friend Sub NotifyPropertyChanged(propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub

	Private _OriginalMediaLocation As SharedSettings.FileLocationsClass.AdditionalMediaLocation
	Public Property OriginalMediaLocation() As SharedSettings.FileLocationsClass.AdditionalMediaLocation
		Get
			Return _OriginalMediaLocation
		End Get
		Set(ByVal value As SharedSettings.FileLocationsClass.AdditionalMediaLocation)
			' When no original is set yet, any value is accepted, including Nothing; otherwise an
			' equal value is ignored and no working copy is rebuilt.
			If _OriginalMediaLocation Is Nothing OrElse Not _OriginalMediaLocation.Equals(value) Then
				_OriginalMediaLocation = value
				NotifyPropertyChanged("OriginalMediaLocation")
				If _OriginalMediaLocation Is Nothing Then
					MediaLocation = Nothing
				Else
					' A field-by-field copy keeps edits away from the caller's object until OK is
					' pressed, so Cancel needs no undo.
					Dim NewMediaLocation As New SharedSettings.FileLocationsClass.AdditionalMediaLocation
					NewMediaLocation.StartMediaId = _OriginalMediaLocation.StartMediaId
					NewMediaLocation.EndMediaId = _OriginalMediaLocation.EndMediaId
					NewMediaLocation.Path = _OriginalMediaLocation.Path
					MediaLocation = NewMediaLocation
				End If
			End If
		End Set
	End Property

	Private _MediaLocation As SharedSettings.FileLocationsClass.AdditionalMediaLocation
	Public Property MediaLocation() As SharedSettings.FileLocationsClass.AdditionalMediaLocation
		Get
			Return _MediaLocation
		End Get
		Private Set(ByVal value As SharedSettings.FileLocationsClass.AdditionalMediaLocation)
			' The setter is private, so the working copy can only be replaced through
			' OriginalMediaLocation.
			If _MediaLocation Is Nothing OrElse Not _MediaLocation.Equals(value) Then
				_MediaLocation = value
				NotifyPropertyChanged("MediaLocation")
			End If
		End Set
	End Property

	Public Property SelectMediaLocationCommand As New Prism.Commands.DelegateCommand(AddressOf SelectMediaLocation)

	Private Sub SelectMediaLocation()
		' Opens the folder browser at the current working path and reads MediaLocation, so
		' OriginalMediaLocation must be set first.
		Dim BrowseFolder As String = BrowseForFolder.ShowDialog(Me, "Select Location", _MediaLocation.Path)

		' Only a non-empty result is applied, and a trailing backslash is stripped, so C:\Media\
		' is stored as C:\Media.
		If BrowseFolder > "" Then
			If CStr(BrowseFolder.Last) = "\" Then BrowseFolder = BrowseFolder.Remove(BrowseFolder.Count - 1)
			_MediaLocation.Path = BrowseFolder
		End If
	End Sub

	Private Sub OkButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles OkButton.Click
		' Called before any validation, so it runs even when a check below rejects the input and
		' the dialog stays open.
		_WindowWatcher.UserClickedOk()

		'Check that the start and end Media Ids are less than greater than 0; if less than 0, then complain.
		'If the start Media Id is bigger than the end Media Id, then complain.
		If _MediaLocation.StartMediaId <= 0 Or _MediaLocation.StartMediaId > _MediaLocation.EndMediaId Then
			StartMediaIdTextbox.Focus()
			MessageBox.Show("You must enter a valid 'From' Media Id, and it must be less than the end of the range.", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
			Exit Sub
		End If
		If _MediaLocation.EndMediaId <= 0 Or _MediaLocation.EndMediaId < _MediaLocation.StartMediaId Then
			EndMediaIdTextbox.Focus()
			MessageBox.Show("You must enter a valid 'to' Media Id, and it must be more than the start of the range.", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
			Exit Sub
		End If

		'Check to see if AllLocations contains any duplicated ranges!
		If AllLocations IsNot Nothing AndAlso (From l In AllLocations Where l IsNot OriginalMediaLocation AndAlso (IsInRange(_MediaLocation.StartMediaId, l.StartMediaId, l.EndMediaId) Or IsInRange(_MediaLocation.EndMediaId, l.StartMediaId, l.EndMediaId) Or IsInRange(l.StartMediaId, _MediaLocation.StartMediaId, _MediaLocation.EndMediaId))).ToList.Count > 0 Then
			StartMediaIdTextbox.Focus()
			MessageBox.Show("You cannot have overlapping Media Id ranges!", Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
			Exit Sub
		End If

		If String.IsNullOrWhiteSpace(_MediaLocation.Path) Then
			SelectLocationButton.Focus()
			MessageBox.Show("You must select a valid Path for the media files", Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
			Exit Sub
		End If

		'Great!  Move the properties from the working copy to the original.
		With _OriginalMediaLocation
			.StartMediaId = _MediaLocation.StartMediaId
			.EndMediaId = _MediaLocation.EndMediaId
			.Path = _MediaLocation.Path
		End With

		' Setting DialogResult closes a window shown with ShowDialog and returns True to its
		' caller.
		DialogResult = True
	End Sub

	Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CancelButton.Click
		_WindowWatcher.UserClickedCancel()
	End Sub
End Class
