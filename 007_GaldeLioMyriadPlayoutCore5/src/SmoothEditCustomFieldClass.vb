' Holds a media custom field type and its string value for binding, and raises PropertyChanged
' only when a setter stores a new value. The constructor that takes a field type assigns through
' the setter, so it raises the event too.
Imports System.ComponentModel
Imports GaldeLio.MyriadMediaEngineCore5

Public Class SmoothEditCustomFieldClass
  Implements INotifyPropertyChanged

#Region "Properties"

  Public Property FieldType As MediaCustomFieldType

    Get
      Return _FieldType
    End Get
    Set(ByVal value As MediaCustomFieldType)
      ' While the backing field is Nothing, any assignment stores and notifies, even another
      ' Nothing. After that, Equals on the old value decides.
      If _FieldType Is Nothing OrElse Not _FieldType.Equals(value) Then
        _FieldType = value
        NotifyPropertyChanged("FieldType")
      End If
    End Set
  End Property
  Private _FieldType As MediaCustomFieldType

  Public Property Value As String
    Get
      Return _Value
    End Get
    Set(ByVal value As String)
      ' Follows the same rule as FieldType, so assigning Nothing over Nothing still raises a Value
      ' change.
      If _Value Is Nothing OrElse Not _Value.Equals(value) Then
        _Value = value
        NotifyPropertyChanged("Value")

      End If
    End Set
  End Property
  Private _Value As String

#End Region

  Public Sub New()

  End Sub

  Public Sub New(ByVal newFieldType As MediaCustomFieldType)
    FieldType = newFieldType
  End Sub

#Region "Interfaces"

  ' This is the event that will be fired from Notify Property Changed.
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
    ' Check to see if anything is registered to our Event Handler
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub

#End Region

End Class
