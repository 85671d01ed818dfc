Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media

Namespace Common5
Public Class SelectDatabaseParams
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' This is only the initial value; the constructor replaces it with the dark blue brush when it
    ''' can.
    ''' </summary>
    Public Property Background As Brush = SystemColors.ControlBrush
    Public Property AllowEditing As Boolean = False
    Private _SelectedDatabase As String = ""
    Public Property SelectedDatabase As String
        Get
            Return _SelectedDatabase
        End Get
        Set(value As String)
            ' Nothing is ignored, so the property never holds Nothing. Assigning the same string
            ' again still raises PropertyChanged.
            If value IsNot Nothing Then
                _SelectedDatabase = value
                NotifyPropertyChanged("SelectedDatabase")
            End If
        End Set
    End Property

    Public Sub New()
        Try
            ' If this brush can't be created, the exception is swallowed and Background stays the
            ' system control brush.
            Me.Background = New SolidColorBrush(___BRGeneral.DARK_BLUE_BACKGROUND_COLOR)
        Catch ex As Exception
        End Try
    End Sub
End Class
End Namespace
