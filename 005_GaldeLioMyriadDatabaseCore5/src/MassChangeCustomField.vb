' Holds one custom field for a mass change (whether it is enabled, its field type and its text
' value) and raises PropertyChanged whenever one of these actually changes.
Imports GaldeLio.MyriadMediaEngineCore5
Imports System.ComponentModel
Public Class MassChangeCustomField
    Implements INotifyPropertyChanged
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The name passed must match the property name exactly, or listeners matching by name will not
    ''' react.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    Private _IsEnabled As Boolean
    Public Property IsEnabled As Boolean
        Get
            Return _IsEnabled
        End Get
        Set(value As Boolean)
            If _IsEnabled.Equals(value) = False Then
                _IsEnabled = value
                NotifyPropertyChanged("IsEnabled")
            End If
        End Set
    End Property

    Private _FieldType As MediaCustomFieldType
    Public Property FieldType As MediaCustomFieldType
        Get
            Return _FieldType
        End Get
        Set(value As MediaCustomFieldType)
            ' When nothing is stored yet, the value is always assigned and the event raised, even
            ' if the new value is also Nothing.
            If _FieldType Is Nothing OrElse _FieldType.Equals(value) = False Then
                _FieldType = value
                NotifyPropertyChanged("FieldType")
            End If
        End Set
    End Property

    Private _Value As String
    Public Property Value As String
        Get
            Return _Value
        End Get
        Set(value As String)
            ' Comparison is by string content, so assigning equal text raises no event.
            If _Value Is Nothing OrElse _Value.Equals(value) = False Then
                _Value = value
                NotifyPropertyChanged("Value")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Both values go through the setters, so each raises PropertyChanged, while IsEnabled starts
    ''' as False.
    ''' </summary>
    Public Sub New(type As MediaCustomFieldType, description As String)
        FieldType = type
        Value = description
    End Sub

End Class
