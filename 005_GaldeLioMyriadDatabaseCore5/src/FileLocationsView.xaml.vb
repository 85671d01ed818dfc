' Code-behind for a view that shows file locations, with bindable settings held as dependency
' properties. A double-click in the additional media locations list does no editing here. Instead,
' it passes the selected item to the edit command on the bound SharedSettings object. One
' read-only property reads a registry value that tells whether the local cache options are
' enabled.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GaldeLio.Common5

''' <summary>
''' Interaction logic for FileLocationsView.xaml
''' </summary>
Public Class FileLocationsView
	Implements INotifyPropertyChanged

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	Protected Friend Sub NotifyPropertyChanged(propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub

	Public Shared ReadOnly SharedSettingsProperty As DependencyProperty = DependencyProperty.Register("SharedSettings", GetType(SharedSettings), GetType(FileLocationsView), New PropertyMetadata(Nothing))
	Public Property SharedSettings() As SharedSettings
		Get
			Return GetValue(SharedSettingsProperty)
		End Get
		Set(ByVal value As SharedSettings)
			SetValue(SharedSettingsProperty, value)
		End Set
	End Property

	Private Sub AdditionalMediaLocationsList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles AdditionalMediaLocationsList.MouseDoubleClick
		' Without bound settings, there is no command to run, so the double-click is ignored.
		If SharedSettings Is Nothing Then Exit Sub

		Dim ThisListView As ListView = sender
		' SelectedItem is Nothing when nothing is selected, and the command receives it as it is.
		SharedSettings.EditAlternateMediaLocationCommand.Execute(ThisListView.SelectedItem)
	End Sub


	Public Shared ReadOnly ShowLocalCacheOptionsProperty As DependencyProperty = DependencyProperty.Register("ShowLocalCacheOptions", GetType(Boolean), GetType(FileLocationsView), New PropertyMetadata(False))
	Public Property ShowLocalCacheOptions() As Boolean
		Get
			Return GetValue(ShowLocalCacheOptionsProperty)
		End Get
		Set(ByVal value As Boolean)
			SetValue(ShowLocalCacheOptionsProperty, value)
		End Set
	End Property

	Public ReadOnly Property IsLocalCacheOptionEnabled() As Boolean
		Get
			' The value is read from HKEY_LOCAL_MACHINE on every access, not cached, and raises no
			' change event. A missing value falls back to 0, which gives False.
			Return BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, SharedSettings.SharedHkcuRegistryKeyBase, "ShowLocalCacheOptions", 0) <> 0
		End Get
	End Property

	Public Shared ReadOnly ShowDirectoryNameProperty As DependencyProperty = DependencyProperty.Register("ShowDirectoryName", GetType(Boolean), GetType(FileLocationsView), New PropertyMetadata(False))
	Public Property ShowDirectoryName() As Boolean
		Get
			Return GetValue(ShowDirectoryNameProperty)
		End Get
		Set(ByVal value As Boolean)
			SetValue(ShowDirectoryNameProperty, value)
		End Set
	End Property
End Class
