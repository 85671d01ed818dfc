Imports GaldeLio.Common5
Imports System.ComponentModel
''' <summary>
''' Forwards PropertyChanged from each added action as a single event that also carries the action.
''' </summary>
Public Class ProgressClassTracker
    Inherits ProgressClass
    ''' <summary>
    ''' Gives information on a change to the progress action's property
    ''' </summary>
    Public Event ProgressActionItemPropertyChanged(sender As Object, action As ProgressItem, e As Global.System.ComponentModel.PropertyChangedEventArgs)

    Public Sub New()
        MyBase.New
    End Sub
    Public Sub New(ByVal newCaption As String)
        MyBase.New(newCaption)
    End Sub
    Public Sub New(ByVal newCaption As String, ByVal supportsStartedFinished As Boolean)
        MyBase.New(newCaption, supportsStartedFinished)
    End Sub

    ''' <summary>
    ''' Returns an Index that is numerically equivalent to the action in the Actions(x) list or -1 if added or updated
    ''' </summary>
    Public Overrides Function AddAction(ByVal newAction As ProgressItem) As Integer
        Dim myValue = MyBase.AddAction(newAction)
        ' A negative return gets no handler, so changes on that action are not forwarded.
        If myValue >= 0 Then
            AddHandler newAction.PropertyChanged, AddressOf ActionPropertyChangedHandler
        End If
        Return myValue
    End Function

    Private Sub ActionPropertyChangedHandler(ByVal sender As Object, ByVal e As Global.System.ComponentModel.PropertyChangedEventArgs)
        ' This tracker is the sender. The changed action is passed as the action argument.
        RaiseEvent ProgressActionItemPropertyChanged(Me, sender, e)
    End Sub
End Class
