Imports System.Collections.ObjectModel

''' <summary>
''' ObservableCollection(LogItem)
''' </summary>
Public Class LogItems
  Inherits ObservableCollection(Of LogItem)
  Implements IDisposable

#Region "Reference Functions"
  ''' <summary>
  ''' Returns the index number of the item for the Log Reference; returns -1 if not found.
  ''' </summary>
  Public Function IndexOfLogReference(logReference As Integer) As Integer
    ' Snapshots the items and takes the first item whose Reference matches, so when references
    ' repeat, the lowest position wins.
    Dim result = (From logItem In Items.ToList Where logItem.Reference = logReference Select logItem).FirstOrDefault
    If result Is Nothing Then Return -1
    Return IndexOf(result)
  End Function

  ''' <summary>
  ''' Returns the index number of the item with the Reference value; returns -1 if not found.
  ''' </summary>
  Public Function IndexOfReference(reference As Integer) As Integer
    ' Gives the same result as IndexOfLogReference.
    Dim result = (From l In Items.ToList Where l.Reference = reference).FirstOrDefault
    If result Is Nothing Then Return (-1)
    Return IndexOf(result)
  End Function
#End Region

#Region "SequenceFunctions"
  ''' <summary>
  ''' Returns the index number of the item with the specified ItemSequence value; returns -1 if not found.
  ''' </summary>
  Public Function IndexOfItemSequence(itemSequence As LogItemSequence) As Integer
    Return IndexOfItemSequence(itemSequence.SequenceBase, itemSequence.SequenceIndex)
  End Function

  ''' <summary>
  ''' Returns the index number of the item with the specified ItemSequence value; returns -1 if not found.
  ''' </summary>
  Public Function IndexOfItemSequence(sequenceBase As Integer, sequenceIndex As Integer) As Integer
    ' An item matches only when both SequenceBase and SequenceIndex are equal; Reference is not
    ' compared.
    Dim l = (From i In Items.ToList Where i.SequenceBase = sequenceBase And i.SequenceIndex = sequenceIndex).FirstOrDefault
    If l Is Nothing Then Return (-1)
    Return IndexOf(l)
  End Function

  ''' <summary>
  ''' Checks if the collection contains that ItemSequence for the given LogItem
  ''' </summary>
  Public Function ContainsItemSequence(itemSequence As LogItemSequence) As Boolean
    Return ContainsItemSequence(itemSequence.SequenceBase, itemSequence.SequenceIndex)
  End Function

  ''' <summary>
  ''' Checks if the collection contains that ItemSequence for the given LogItem
  ''' </summary>
  Public Function ContainsItemSequence(sequenceBase As Integer, sequenceIndex As Integer) As Boolean
    ' Reference is ignored here, so two items with different references but the same base and
    ' index both count.
    Dim l = (From i In Items.ToList Where i.SequenceBase = sequenceBase And i.SequenceIndex = sequenceIndex)
    Return l.Any
  End Function

  Public Function ContainsReference(reference As Integer) As Boolean
    Dim l = (From i In Items.ToList Where i.Reference = reference)
    Return l.Any
  End Function

  ''' <summary>
  ''' Return the LogItem for the given Reference
  ''' </summary>
  Public Function ItemByReference(reference As Integer) As LogItem
    ' Returns Nothing when no item has that reference.
    Dim l = (From lv In Items.ToList Where lv.Reference = reference)
    Return l.FirstOrDefault
  End Function
#End Region

#Region "Constructor"
  ''' <summary>
  ''' Create a new empty instance of LogItems
  ''' </summary>
  Public Sub New()
    MyBase.New()
  End Sub

  ''' <summary>
  ''' Create the collection, and add the list of log items to it
  ''' </summary>
  Public Sub New(itemsList As List(Of LogItem))
    MyBase.New()
    ' A Nothing list leaves the collection empty instead of throwing.
    If itemsList Is Nothing Then Return
    For Each item As LogItem In itemsList
      Add(item)
    Next
  End Sub
#End Region

#Region "Functions"
  ''' <summary>
  ''' Each Add raises its own CollectionChanged event, so bound views update once per item.
  ''' </summary>
  Public Sub AddItems(items As LogItems)
    If items Is Nothing Then Return
    For Each item As LogItem In items
      Add(item)
    Next
  End Sub

  Public Sub AddItems(items As IEnumerable(Of LogItem))
    If items Is Nothing Then Return
    For Each item As LogItem In items
      Add(item)
    Next
  End Sub

  ''' <summary>
  ''' The items in the form legacy (v4) clients read, separated by commas.
  ''' </summary>
  Public Function GetLegacySerialisation() As String
    Return DbCoreShared.GetLogItemsLegacySerialisation(Items.ToList)
  End Function

  Public Sub InsertItems(index As Integer, items As LogItems)
    If items Is Nothing Then Return
    ' Inserting from the last item back to the first at the same index keeps the source order.
    ' Inserting A, B, C at 2 puts C at 2, then B at 2, then A at 2, giving A, B, C at positions 2
    ' to 4.
    For n = items.Count - 1 To 0 Step -1
      Insert(index, items(n))
    Next
  End Sub
#End Region

#Region "IDisposable Functions"
  Private disposedValue As Boolean

  ' This code is added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

#End Region

#Region "IDisposable Support"
  ''' <summary>
  ''' Disposes of the collection if it's not yet been disposed.
  ''' </summary>
  Protected Overridable Sub Dispose(disposing As Boolean)
    ' Calling Dispose again does nothing. Items are cleared only on an explicit Dispose, not from
    ' a finalizer path.
    If Not Me.disposedValue Then
      If disposing Then
        Clear()
      End If
      Me.disposedValue = True
    End If
  End Sub
#End Region

End Class
