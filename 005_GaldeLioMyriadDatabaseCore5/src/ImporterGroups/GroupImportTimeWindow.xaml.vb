' Shows a dialog for one group's import settings and a converter that turns those settings into
' readable source text. The window keeps one GroupSettings instance behind a property that raises
' change notifications for its bindings. On load it takes the current thread culture and removes
' its control boxes, so the OK and Cancel buttons are how the dialog closes with a DialogResult.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports GaldeLio.Common5
Namespace ImporterGroups
Public Class SettingsToSourceTextConverter
	Implements System.Windows.Data.IValueConverter

	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
		Dim Settings As GroupSettings = TryCast(value, GroupSettings)
		Dim SourceType As GroupSettings.SourceTypeEnum? = Settings?.SourceType

		' A value that is not GroupSettings leaves SourceType as Nothing, which matches no case
		' and falls through to return Nothing.
		Select Case SourceType
			Case 0
				Return Settings.FileSourcePath
			Case 1
				Dim SourcePath As New Uri(Settings.FtpSourcePath)
				Dim SourceText As String = SourcePath.ToString
				Return SourceText.Substring(0, SourceText.LastIndexOf("/"))
			Case 2
				Dim SourcePath As New Uri(Settings.HttpSourcePath)
				Dim SourceText As String = SourcePath.ToString
				Return SourceText.Substring(0, SourceText.LastIndexOf("/"))
		End Select

		Return Nothing

	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
		' UnsetValue means the binding never writes edits back to the settings.
		Return DependencyProperty.UnsetValue
	End Function
End Class

Public Class GroupImportTimeWindow : Inherits System.Windows.Window : Implements INotifyPropertyChanged

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	Protected Friend Sub NotifyPropertyChanged(propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub

	Private _GroupSettings As GroupSettings

	Public Sub New(settings As GroupSettings)
		' This call is required by the designer.
		InitializeComponent()
		' Add any initialization after the InitializeComponent() call.
		GroupSettings = settings
	End Sub


	Public Property GroupSettings As GroupSettings
		Get
			Return _GroupSettings
		End Get
		Set(value As GroupSettings)
			' Notifies when nothing was stored yet or when Equals reports a different value.
			If _GroupSettings Is Nothing OrElse Not _GroupSettings.Equals(value) Then
				_GroupSettings = value
				NotifyPropertyChanged(NameOf(GroupSettings))
			End If
		End Set
	End Property

	Private Sub GroupImportTimeWindow_Loaded(sender As Object, e As RoutedEventArgs) _
  Handles Me.Loaded
		' WPF formats bindings as en-US unless Language is set, so this makes dates and numbers
		' follow the current culture.
		Language = System.Windows.Markup.XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)
		HelperWpf.RemoveWindowControlBoxes(Me)
	End Sub

	Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
		DialogResult = True
	End Sub

	Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
		DialogResult = False
	End Sub
End Class
End Namespace
