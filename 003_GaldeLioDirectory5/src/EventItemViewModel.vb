' Wraps an EventItem for display in a list. Its UTC timestamps become local date-time strings in
' the current culture, and its location, notes and status are passed through. EventItem must be
' set before any derived getter is read, because those getters dereference _EventItem directly.
' ActionDescription, ApplicationAreaName and EventName are stored on the view model itself and are
' not derived from the item. Changing EventItem raises only an "EventItem" notification, so
' bindings to the derived text properties are not told to refresh.
Imports System.ComponentModel
Imports System.Globalization

Public Class EventItemViewModel
    Implements INotifyPropertyChanged

    Public Sub New()
    End Sub

    'Thanks to MVVM Light Toolkit for this notation
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _EventItem As EventItem
    Public Property EventItem() As EventItem
        Get
            Return Me._EventItem
        End Get
        Set(value As EventItem)
            If Me._EventItem Is Nothing OrElse Not Me._EventItem.Equals(value) Then
                Me._EventItem = value
                Me.NotifyPropertyChanged("EventItem")
            End If
        End Set
    End Property

    Public ReadOnly Property LocalTimeText() As String
        Get
            ' Date and time are formatted separately with the culture's short-date and long-time
            ' patterns and joined with one space, so seconds are always included.
            Dim dateFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
            ' ToLocalTime treats a value of Kind Unspecified as UTC and leaves a value of Kind
            ' Local unchanged.
            Dim d = _EventItem.EventDateUtc.ToLocalTime
            Return $"{d.ToString(dateFormatInfo.ShortDatePattern)} {d.ToString(dateFormatInfo.LongTimePattern)}"
        End Get
    End Property

    Public ReadOnly Property LocalDateTime1Text() As String
        Get
            ' Comparing a DateTime with Nothing checks against its default value
            ' (DateTime.MinValue), so an unset time yields a Nothing string instead of a formatted
            ' minimum date.
            If _EventItem.DateTime1Utc = Nothing Then Return Nothing
            Dim dateFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
            Dim d = _EventItem.DateTime1Utc.ToLocalTime
            Return $"{d.ToString(dateFormatInfo.ShortDatePattern)} {d.ToString(dateFormatInfo.LongTimePattern)}"
        End Get
    End Property

    Public ReadOnly Property LocalDateTime2Text() As String
        Get
            If _EventItem.DateTime2Utc = Nothing Then Return Nothing
            Dim dateFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
            Dim d = _EventItem.DateTime2Utc.ToLocalTime
            Return $"{d.ToString(dateFormatInfo.ShortDatePattern)} {d.ToString(dateFormatInfo.LongTimePattern)}"
        End Get
    End Property

    Private _ActionDescription As String
    Public Property ActionDescription() As String
        Get
            Return Me._ActionDescription
        End Get
        Set(ByVal value As String)
            ' String.Equals returns False for a Nothing argument, so clearing a held value to
            ' Nothing still stores it and raises a notification.
            If Me._ActionDescription Is Nothing OrElse Not Me._ActionDescription.Equals(value) Then
                Me._ActionDescription = value
                Me.NotifyPropertyChanged("ActionDescription")
            End If
        End Set
    End Property


    Public ReadOnly Property LocationName As String
        Get
            ' ToUpper uses the current culture; a Nothing LocationName throws here.
            Return _EventItem.LocationName.ToUpper
        End Get
    End Property

    Public ReadOnly Property Notes As String
        Get
            Return _EventItem.Notes
        End Get
    End Property

    Private _ApplicationAreaName As String
    Public Property ApplicationAreaName() As String
        Get
            Return Me._ApplicationAreaName
        End Get
        Set(ByVal value As String)
            If Me._ApplicationAreaName Is Nothing OrElse Not Me._ApplicationAreaName.Equals(value) Then
                Me._ApplicationAreaName = value
                Me.NotifyPropertyChanged("ApplicationAreaName")
            End If
        End Set
    End Property

    Private _EventName As String
    Public Property EventName() As String
        Get
            Return Me._EventName
        End Get
        Set(ByVal value As String)
            If Me._EventName Is Nothing OrElse Not Me._EventName.Equals(value) Then
                Me._EventName = value
                Me.NotifyPropertyChanged("EventName")
            End If
        End Set
    End Property

    Public ReadOnly Property StatusText As String
        Get
            ' Enum ToString gives the member name, or the number when the value is not a defined
            ' member.
            Return _EventItem.Status.ToString
        End Get
    End Property

    Public ReadOnly Property Status As EventItem.DirectoryEventStatusEnum
        Get
            Return _EventItem.Status
        End Get
    End Property

End Class
