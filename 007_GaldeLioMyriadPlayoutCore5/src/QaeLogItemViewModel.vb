Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5

Public Class QaeLogItemViewModel : Inherits LogItemViewModel : Implements IDisposable

#Region " Properties "
  Private _QaeItem As QaeBaseItem
  Public Property QaeItem() As QaeBaseItem
    Get
      Return _QaeItem
    End Get
    Set(value As QaeBaseItem)
      ' Setting Nothing while the item is already Nothing still raises a change.
      If _QaeItem Is Nothing OrElse Not _QaeItem.Equals(value) Then
        _QaeItem = value
        NotifyPropertyChanged("QaeItem")
      End If
    End Set
  End Property

#End Region

  ''' <summary>
  ''' A utility function to force set the Playout item and LogItem if not unique 
  ''' values are supplied
  ''' </summary>
  ''' <param name="qItem">PlayoutItem Object</param>
  Public Sub SetQaeAndLogItem(qItem As QaeBaseItem)
    Dim isLogItemChanged As Boolean = False
    Dim isPlayoutItemChanged As Boolean = False
    If qItem Is Nothing Then
      '' Clear existing references
      '' See logitemviewmodel class to replicate here.

      If _LogItem IsNot Nothing Then
        _LogItem = Nothing
        _CategoryAttribute = Nothing
        isLogItemChanged = True
      End If

      If _QaeItem IsNot Nothing Then
        _QaeItem = Nothing
        isPlayoutItemChanged = True
      End If
    Else
      ' If both the current and the incoming log item are Nothing, this branch still counts as
      ' changed and forces a full refresh.
      If _LogItem Is Nothing OrElse Not _LogItem.Equals(qItem.LogItem) Then
        _LogItem = qItem.LogItem
        isLogItemChanged = True
      End If
      If _QaeItem Is Nothing OrElse Not _QaeItem.Equals(qItem) Then
        _QaeItem = qItem
        isPlayoutItemChanged = True
      End If
    End If
    ' A null property name tells WPF bindings that every property changed. That already covers the
    ' playout item, so the second notification is skipped.
    If isLogItemChanged Then
      NotifyPropertyChanged(Nothing)
    ElseIf isPlayoutItemChanged Then
      NotifyPropertyChanged("QaeItem")
    End If
  End Sub

  ''' <summary>
  ''' Friend keeps the parameterless form inside this assembly. Outside code must supply the colours
  ''' dictionary.
  ''' </summary>
  Friend Sub New()
    MyBase.New()
  End Sub

  Public Sub New(colorsDictionary As ObservableDictionary(Of MyriadItemTypes, MyriadItemTypeDetailsClass))
    MyBase.New(colorsDictionary)
  End Sub

#Region "IDisposable Support"
  Private disposedValue As Boolean ' To detect redundant calls

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    ' The log item and category are cleared only while MyriadItemTypesDetails is still set. Any
    ' later call is a no-op because disposedValue is set unconditionally.
    If Not Me.disposedValue Then
      If MyriadItemTypesDetails IsNot Nothing Then
        MyriadItemTypesDetails = Nothing
        _LogItem = Nothing
        _CategoryAttribute = Nothing
      End If
    End If
    Me.disposedValue = True
  End Sub

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Dispose(True)
  End Sub
#End Region

End Class
