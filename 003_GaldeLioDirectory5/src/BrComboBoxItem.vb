Option Explicit On
Option Strict On
Option Infer On

Imports System.ComponentModel

Public Class BrComboBoxItem
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged under the given name; each setter below calls it only after the
    ''' stored value really changed, so bindings refresh once per actual change.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Sub New()
    End Sub

    Public Property IndentLevel() As Integer
        Get
            Return _IndentLevel
        End Get
        Set(ByVal value As Integer)
            If Not _IndentLevel.Equals(value) Then
                _IndentLevel = value
                NotifyPropertyChanged("IndentLevel")
            End If
        End Set
    End Property
    Private _IndentLevel As Integer

    Public Property Key() As Integer
        Get
            Return _Key
        End Get
        Set(ByVal value As Integer)
            If Not _Key.Equals(value) Then
                _Key = value
                NotifyPropertyChanged("Key")
            End If
        End Set
    End Property
    Private _Key As Integer

    Public Property Value() As String
        Get
            Return _Value
        End Get
        Set(ByVal value As String)
            ' String.Equals is an ordinal, case-sensitive test here; while the field is Nothing
            ' any assignment counts as a change and notifies.
            If _Value Is Nothing OrElse Not _Value.Equals(value) Then
                _Value = value
                NotifyPropertyChanged("Value")
            End If
        End Set
    End Property
    Private _Value As String

    ''' <summary>
    ''' Overloads rather than overrides Object.Equals, so it applies only where the argument is
    ''' statically a BrComboBoxItem; collection lookups such as List.IndexOf still compare
    ''' references.
    ''' </summary>
    Public Function Equals(ByVal obj As BrComboBoxItem) As Boolean
        If obj Is Nothing Then
            Return False
        Else
            ' Equal only when keys match and values compare case-sensitively equal, e.g. key 3
            ' "Admin" against key 3 "admin" gives False; two Nothing values count as equal.
            Return (obj.Key = Me.Key AndAlso _
                    String.Compare(obj.Value, Me.Value, False) = 0)
        End If
    End Function

End Class
