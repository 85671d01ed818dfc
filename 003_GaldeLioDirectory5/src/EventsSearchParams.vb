' Carries the filter criteria for searching logged directory events as a data contract whose
' setters notify bound controls. The criteria are a date range, and combo box selections for
' application area, event type, log event, contact and computer. They also include a success
' filter, notes text with a whole-word flag, and a station name. The constructor fills in a range
' covering yesterday and today. Each setter assigns and raises PropertyChanged only when the value
' differs. Reference-type members that are still Nothing always take an assignment and notify. The
' combo box members start as Nothing.
Imports System.ComponentModel
Imports System.Runtime.Serialization

<DataContract()>
Public Class EventsSearchParams
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Sub New()
        ' Builds today's midnight and steps back one day. A search created at 14:30 on day D
        ' starts at 00:00:00 on day D-1.
        StartDate = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0).Subtract(TimeSpan.FromDays(1))
        ' .Date gives today's midnight. Adding one day and taking off one second gives 23:59:59
        ' today as an inclusive end. Both setters notify, but no handler can be attached yet.
        EndDate = Date.Now().Date.AddDays(1).AddSeconds(-1)
    End Sub

    <DataMember()>
    Public Property ApplicationArea As BrComboBoxItem
        Get
            Return _ApplicationArea
        End Get
        Set
            ' While the stored item is Nothing, any assignment, including Nothing, is applied and
            ' notified. After that, BrComboBoxItem.Equals decides whether the value changed.
            If _ApplicationArea Is Nothing OrElse Not _ApplicationArea.Equals(Value) Then
                _ApplicationArea = Value
                NotifyPropertyChanged("ApplicationArea")
            End If
        End Set
    End Property
    Dim _ApplicationArea As BrComboBoxItem

    <DataMember()>
    Public Property StartDate As Date
        Get
            Return _StartDate
        End Get
        Set
            If Not _StartDate.Equals(Value) Then
                _StartDate = Value
                NotifyPropertyChanged("StartDate")
            End If
        End Set
    End Property
    Dim _StartDate As Date

    <DataMember()>
    Public Property EndDate As Date
        Get
            Return _EndDate
        End Get
        Set
            If Not _EndDate.Equals(Value) Then
                _EndDate = Value
                NotifyPropertyChanged("EndDate")
            End If
        End Set
    End Property
    Dim _EndDate As Date

    <DataMember()>
    Public Property EventType As BrComboBoxItem
        Get
            Return _EventType
        End Get
        Set
            If _EventType Is Nothing OrElse Not _EventType.Equals(Value) Then
                _EventType = Value
                NotifyPropertyChanged("EventType")
            End If
        End Set
    End Property
    Dim _EventType As BrComboBoxItem

    <DataMember()>
    Public Property SuccessType As DirectoryEventStatusTypeEnum
        Get
            Return _SuccessType
        End Get
        Set
            If Not _SuccessType.Equals(Value) Then
                _SuccessType = Value
                NotifyPropertyChanged("SuccessType")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Any is -1, so an enum field left at zero would read as Failed. The initializer makes New
    ''' instances start at Any.
    ''' </summary>
    Dim _SuccessType As DirectoryEventStatusTypeEnum = DirectoryEventStatusTypeEnum.Any

    <DataMember()>
    Public Property LogEvent As BrComboBoxItem
        Get
            Return _LogEvent
        End Get
        Set
            If _LogEvent Is Nothing OrElse Not _LogEvent.Equals(Value) Then
                _LogEvent = Value
                NotifyPropertyChanged("LogEvent")
            End If
        End Set
    End Property
    Dim _LogEvent As BrComboBoxItem

    <DataMember()>
    Public Property Contact As BrComboBoxItem
        Get
            Return _Contact
        End Get
        Set
            If _Contact Is Nothing OrElse Not _Contact.Equals(Value) Then
                _Contact = Value
                NotifyPropertyChanged("Contact")
            End If
        End Set
    End Property
    Dim _Contact As BrComboBoxItem

    <DataMember()>
    Public Property Computer As BrComboBoxItem
        Get
            Return _Computer
        End Get
        Set
            If _Computer Is Nothing OrElse Not _Computer.Equals(Value) Then
                _Computer = Value
                NotifyPropertyChanged("Computer")
            End If
        End Set
    End Property
    Dim _Computer As BrComboBoxItem

    <DataMember()>
    Public Property Notes As String
        Get
            Return _Notes
        End Get
        Set
            If _Notes Is Nothing OrElse Not _Notes.Equals(Value) Then
                _Notes = Value
                NotifyPropertyChanged("Notes")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Starting at "" means assigning "" raises nothing. Once Nothing is stored, every later
    ''' assignment notifies.
    ''' </summary>
    Dim _Notes As String = ""

    <DataMember()>
    Public Property NotesIsWholeWord As Boolean
        Get
            Return _NotesIsWholeWord
        End Get
        Set
            If Not _NotesIsWholeWord.Equals(Value) Then
                _NotesIsWholeWord = Value
                NotifyPropertyChanged("NotesIsWholeWord")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Defaults to False.
    ''' </summary>
    Dim _NotesIsWholeWord As Boolean

    <DataMember()>
    Public Property StationName As String
        Get
            Return _StationName
        End Get
        Set
            If _StationName Is Nothing OrElse Not _StationName.Equals(Value) Then
                _StationName = Value
                NotifyPropertyChanged("StationName")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same "" start and Nothing handling as Notes.
    ''' </summary>
    Dim _StationName As String = ""

    ''' <summary>
    ''' The explicit numbers fix Failed at 0 and Success at 1, with Any at -1 outside that pair.
    ''' </summary>
    Enum DirectoryEventStatusTypeEnum
        [Any] = -1
        [Failed] = 0
        [Success] = 1
    End Enum

End Class
