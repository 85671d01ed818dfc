Imports System.ComponentModel
Imports GaldeLio.Common5.Logging
Imports GaldeLio.MyriadDatabaseCore5

''' <summary>
''' Both properties are plain auto-properties that raise no change themselves. Call
''' NotifyPropertyChanged with the property name after replacing either one.
''' </summary>
Class MediaItemGridViewModel
  Implements INotifyPropertyChanged


#Region "Properties"
  ''' <summary>
  ''' Represents all of the items in the Viewer Database.
  ''' </summary>
  Public Property AllViewModelItems As MediaItemsViewModel


  Public Property MediaItemSize As System.Windows.Size

#End Region

#Region "Interfaces"

  ' This is the event that will be fired from Notify Property Changed.
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' The name must match the property exactly, or bound views will not refresh.
  ''' </summary>
  Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
    ' Check to see if anything is registered to our Event Handler
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub

#End Region

End Class
