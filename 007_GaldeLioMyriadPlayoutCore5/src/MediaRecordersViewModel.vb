' Keeps an observable collection of recorder view models and raises PropertyChanged when the
' collection instance is replaced. Clear and Dispose detach each recorder's media recorder and
' database before emptying the collection, and Dispose then drops the collection itself.
Imports System.Collections.ObjectModel ' for recorders
Imports System.ComponentModel
Public Class MediaRecordersViewModel
	Implements INotifyPropertyChanged, IDisposable
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub

	Public Sub New()
		Recorders = New ObservableCollection(Of MediaRecorderViewModel)
	End Sub

	Private _Recorders As ObservableCollection(Of MediaRecorderViewModel)
	Public Property Recorders() As ObservableCollection(Of MediaRecorderViewModel)
		Get
			Return _Recorders
		End Get
		Set(ByVal value As ObservableCollection(Of MediaRecorderViewModel))
			' ObservableCollection keeps reference equality, so only a different instance
			' notifies; assigning Nothing while the field is already Nothing still notifies
			' because the first test short-circuits.
			If (_Recorders Is Nothing OrElse Not _Recorders.Equals(value)) Then
				_Recorders = value
				NotifyPropertyChanged("Recorders")
			End If
		End Set
	End Property

	Public Sub Clear()
		Try
			If Recorders Is Nothing Then Exit Sub
			If Recorders.Count = 0 Then Exit Sub

			DispatchService.Invoke(Sub()
															 SyncLock Recorders
																 With Recorders
																	 For i As Integer = 0 To .Count - 1
																		 Dim recorder = .Item(i)
																		 If recorder IsNot Nothing Then
																			 recorder.MediaRecorder = Nothing
																			 recorder.MyriadDatabase = Nothing
																		 End If
																		 ' A failure nulling one slot is swallowed so the
																		 ' loop still reaches the remaining recorders before
																		 ' the collection is cleared.
																		 Try
																			 .Item(i) = Nothing
																		 Catch ex As Exception

																		 End Try
																	 Next
																 End With
															 End SyncLock
															 Recorders.Clear()
														 End Sub)
		Catch ex As Exception

		End Try
	End Sub

	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				Clear()
				' Replacing the collection with Nothing raises one more Recorders change
				' notification for bound listeners.
				Recorders = Nothing
			End If


		End If
		' Set even when disposing is False, so any later call skips the cleanup.
		Me.disposedValue = True
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
	End Sub
	Private disposedValue As Boolean
End Class
