Imports System.ComponentModel

''' <summary>
''' A base for models that tell their bindings when a property changes.
''' </summary>
Public MustInherit Class PropertyNotifier
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>Tells the bindings the property changed (Nothing or "" for every property).</summary>
    Protected Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

End Class
