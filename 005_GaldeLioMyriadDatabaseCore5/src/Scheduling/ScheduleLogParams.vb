' Holds the scheduling date range, the fixed step list and the song and link category choices that
' a scheduling screen binds to, and raises PropertyChanged when a value really changes. The start
' and end setters snap their input to whole UTC hours, with the start at :00:00 and the end at
' :59:59. Each setter moves the other bound when needed, so after either one runs the start is no
' later than the end. The step properties are SchedulingTask instances created once per params
' object. CategoryDisplayTask turns a station attribute into a task whose caption is the
' attribute's description.
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports System.Collections.ObjectModel
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Scheduling

    ''' <summary>
    ''' All the parameters needed to schedule the log.
    ''' </summary>
    Public Class ScheduleLogParams
        Implements INotifyPropertyChanged
#Region "ScheduleHistoryParams"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Shared by every property setter below; the name passed must match the property name
        ''' exactly, or bound controls will not refresh.
        ''' </summary>
        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        ''' <summary>
        ''' The first hour to schedule
        ''' </summary>
        ''' <value>Selected Date with 0 minutes and seconds and specification Utc</value>
        ''' <returns></returns>
        <DisplayName("Start Date")>
        <Description("The First Hour to Schedule")>
        Public Property StartDateTimeUtc() As DateTime
            Get
                Return _StartDateTimeUtc
            End Get
            Set(ByVal value As DateTime)
                ' Only values with non-zero minutes or seconds are converted and snapped, and
                ' values already on the hour are stored as given. For example, 10:37:12 local time
                ' at UTC+2 becomes 08:37:12 UTC, then 08:00:00 UTC. ToUniversalTime treats a value
                ' of unspecified kind as local time.
                If value.Minute <> 0 OrElse value.Second <> 0 Then
                    value = value.ToUniversalTime
                    ' Date.AddHours(Hour) drops the minutes, seconds and fractions. SpecifyKind
                    ' marks the result as UTC.
                    value = DateTime.SpecifyKind(value.Date.AddHours(value.Hour), DateTimeKind.Utc)
                End If
                ' DateTime.Equals compares ticks only, not Kind, so setting the same instant again
                ' raises no event.
                If Not _StartDateTimeUtc.Equals(value) Then
                    _StartDateTimeUtc = value
                    NotifyPropertyChanged("StartDateTimeUtc")
                    ' Moving the start past the end pulls the end to the last second of the
                    ' start's hour through the property setter, so that change is notified too.
                    ' For example, a start of 14:00:00 gives an end of 14:59:59, which skips
                    ' snapping because it is already at :59:59.
                    If _StartDateTimeUtc > _EndDateTimeUtc Then
                        EndDateTimeUtc = _StartDateTimeUtc.AddHours(1).AddSeconds(-1)
                    End If
                End If
            End Set
        End Property
        ''' <summary>
        ''' Initialised directly rather than through the setter, so the default is local midnight
        ''' converted to UTC and is not snapped.
        ''' </summary>
        Private _StartDateTimeUtc As DateTime = DateTime.Today.ToUniversalTime

        ''' <summary>
        ''' The last hour to schedule
        ''' </summary>
        ''' <value>Selected Date with 59 minutes and seconds and specification Utc</value>
        ''' <returns></returns>
        <DisplayName("End Date")>
        <Description("The Last hour to schedule.")>
        Public Property EndDateTimeUtc() As DateTime
            Get
                Return _EndDateTimeUtc
            End Get
            Set(ByVal value As DateTime)
                ' A value not already at :59:59 is converted to UTC and moved to the last second
                ' of its hour. For example, 10:15:30 UTC gives Date + 11h − 1s = 10:59:59. For
                ' hour 23, adding 24 hours reaches the next midnight, and subtracting the second
                ' brings it back to 23:59:59 of the same day.
                If value.Minute <> 59 OrElse value.Second <> 59 Then
                    value = value.ToUniversalTime
                    value = DateTime.SpecifyKind(value.Date.AddHours(value.Hour + 1).AddSeconds(-1), DateTimeKind.Utc)
                End If
                If Not _EndDateTimeUtc.Equals(value) Then
                    _EndDateTimeUtc = value
                    NotifyPropertyChanged("EndDateTimeUtc")
                    ' An end earlier than the start moves the start to the top of the end's hour.
                    ' The start setter then finds start ≤ end, so the two setters do not keep
                    ' calling each other.
                    If _EndDateTimeUtc < _StartDateTimeUtc Then
                        StartDateTimeUtc = _EndDateTimeUtc.Date.AddHours(_EndDateTimeUtc.Hour)
                    End If
                End If
            End Set
        End Property
        ''' <summary>
        ''' Defaults to the last second of today in local time, converted to UTC without snapping.
        ''' </summary>
        Private _EndDateTimeUtc As DateTime = DateTime.Today.AddDays(1).AddSeconds(-1).ToUniversalTime

#End Region

#Region "New Scheduling Steps"

        ''' <summary>
        ''' Gets or sets the Remove all Steps which needs to be done.
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property RemoveAllItemsTask() As SchedulingTask = New SchedulingTask("Step 1:", "Remove all items including hour templates", True, True)

        ''' <summary>
        ''' Gets or sets Creating Schedule Step.
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property CreateScheduleTask() As SchedulingTask = New SchedulingTask("Step 1:", "Create/Import the Schedule Template", True, False)

        ''' <summary>
        ''' Gets or sets Schedule Songs Step.
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property ScheduleSongsTask() As SchedulingTask = New SchedulingTask("Step 2:", "Schedule Songs from these categories in this order:", True, False)

        ''' <summary>
        ''' Gets or sets Schedule Links Step.
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property ScheduleLinksTask() As SchedulingTask = New SchedulingTask("Step 3:", "Schedule Links from these categories in this order:", True, False)

        ''' <summary>
        ''' Gets or sets Schedule Adverts Step.
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property ScheduleAdvertsTask() As SchedulingTask = New SchedulingTask("Step 4:", "Merge the Advert breaks", True, True)

        ''' <summary>
        ''' Gets or sets the Show Warnings Step.
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property ShowWarningsTask() As SchedulingTask = New SchedulingTask("Step 5:", "Run the Scheduled Log Warnings report", True, True)

        ''' <summary>
        ''' Gets or sets the Show Scheduled Log Step.
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property ShowScheduledLogTask() As SchedulingTask = New SchedulingTask("Step 6:", "Show the Scheduled Log", True, True)

#End Region

#Region "Categories"

        ''' <summary>
        ''' List of the Song Categories which user can select for scheduling.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public Property SongCategories() As ObservableCollection(Of CategoryDisplayTask)
            Get
                ' Created lazily so bindings and callers always receive a collection. This also
                ' happens after the setter has stored Nothing.
                If _SongCategories Is Nothing Then _SongCategories = New ObservableCollection(Of CategoryDisplayTask)
                Return _SongCategories
            End Get
            Set(ByVal newValue As ObservableCollection(Of CategoryDisplayTask))
                ' ObservableCollection does not override Equals, so this is a reference
                ' comparison: the same instance is ignored, while a different instance with
                ' identical items still replaces the old one and notifies. When the stored field
                ' is Nothing, any value is assigned and notified.
                If _SongCategories Is Nothing OrElse Not _SongCategories.Equals(newValue) Then
                    _SongCategories = newValue
                    NotifyPropertyChanged("SongCategories")
                End If
            End Set
        End Property
        Private _SongCategories As ObservableCollection(Of CategoryDisplayTask)

        ''' <summary>
        ''' List of the Link Categories which user can select for scheduling.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public Property LinkCategories() As ObservableCollection(Of CategoryDisplayTask)
            Get
                ' Same lazy creation as SongCategories, so a Nothing assignment comes back as a
                ' new empty collection.
                If _LinkCategories Is Nothing Then _LinkCategories = New ObservableCollection(Of CategoryDisplayTask)
                Return _LinkCategories
            End Get
            Set(ByVal newValue As ObservableCollection(Of CategoryDisplayTask))
                ' Same reference-comparison rule as SongCategories.
                If _LinkCategories Is Nothing OrElse Not _LinkCategories.Equals(newValue) Then
                    _LinkCategories = newValue
                    NotifyPropertyChanged("LinkCategories")
                End If
            End Set
        End Property
        Private _LinkCategories As ObservableCollection(Of CategoryDisplayTask)

#End Region

#Region "CategoryDisplayTask"

        ''' <summary>
        ''' Represents one selectable category as a step row. It has no prefix, is visible and shows
        ''' a checkbox, and keeps the attribute it came from.
        ''' </summary>
        Public Class CategoryDisplayTask
            Inherits SchedulingTask

            Public Sub New(stationAttribute As StationAttribute, isActive As Boolean)
                ' The null-conditional call leaves the caption Nothing when no attribute is given,
                ' instead of throwing.
                MyBase.New(Nothing, stationAttribute?.Description, True, True)
                Me.StationAttribute = stationAttribute
                ' Assigned after the base constructor, so the setter only changes the value, from
                ' its default True, when isActive is False.
                Me.IsActive = isActive
            End Sub

            Public Property StationAttribute As StationAttribute

            ''' <summary>
            ''' Returns the caption, so list controls that display the object directly show the
            ''' attribute's description.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return Me.Caption
            End Function

        End Class

#End Region

#Region "SchedulingTask"

        ''' <summary>
        ''' An individual step when scheduling the log.
        ''' </summary>
        Public Class SchedulingTask
            Implements INotifyPropertyChanged

            Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
            Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
            End Sub

            ''' <summary>
            ''' Leaves both strings Nothing and ShowCheckBox False, while IsActive and IsVisible
            ''' keep their True defaults.
            ''' </summary>
            Public Sub New()

            End Sub

            ''' <summary>
            ''' Each value goes through its setter. No handler can be attached yet during
            ''' construction, so raising the events has no effect.
            ''' </summary>
            Public Sub New(ByVal captionPrefix As String, ByVal caption As String, ByVal isVisible As Boolean, ByVal showCheckbox As Boolean)
                Me.CaptionPrefix = captionPrefix
                Me.Caption = caption
                Me.IsVisible = isVisible
                Me.ShowCheckBox = showCheckbox
            End Sub

            ''' <summary>
            ''' The text which gets displayed before the Caption.
            ''' </summary>
            ''' <returns></returns>
            Public Property CaptionPrefix() As String
                Get
                    Return Me._CaptionPrefix
                End Get
                Set(ByVal newValue As String)
                    ' A Nothing prefix is always replaced and notified, even when the new value is
                    ' also Nothing. Otherwise String.Equals compares ordinally and is
                    ' case-sensitive.
                    If Me._CaptionPrefix Is Nothing OrElse Not Me._CaptionPrefix.Equals(newValue) Then
                        Me._CaptionPrefix = newValue
                        NotifyPropertyChanged("CaptionPrefix")
                    End If
                End Set
            End Property
            Private _CaptionPrefix As String

            ''' <summary>
            ''' The step to perform.
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            Public Property Caption() As String
                Get
                    Return Me._Caption
                End Get
                Set(ByVal newValue As String)
                    ' Follows the same rule as CaptionPrefix: a Nothing caption always takes the
                    ' new value and notifies.
                    If Me._Caption Is Nothing OrElse Not Me._Caption.Equals(newValue) Then
                        Me._Caption = newValue
                        NotifyPropertyChanged("Caption")
                    End If
                End Set
            End Property
            Private _Caption As String

            ''' <summary>
            ''' Determines if this step is visible to the user.
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            Public Property ShowCheckBox() As Boolean
                Get
                    Return Me._ShowCheckBox
                End Get
                Set(ByVal newValue As Boolean)
                    ' Notifies only when the flag actually flips.
                    If Not Me._ShowCheckBox.Equals(newValue) Then
                        Me._ShowCheckBox = newValue
                        NotifyPropertyChanged("ShowCheckBox")
                    End If
                End Set
            End Property
            Private _ShowCheckBox As Boolean

            Public Property IsActive As Boolean
                Get
                    Return Me._IsActive
                End Get
                Set(value As Boolean)
                    If Me._IsActive <> value Then
                        Me._IsActive = value
                        Me.NotifyPropertyChanged("IsActive")
                    End If
                End Set
            End Property
            ''' <summary>
            ''' Defaults to True, so tasks start active unless a constructor or caller clears the
            ''' flag.
            ''' </summary>
            Private _IsActive As Boolean = True

            Public Property IsVisible As Boolean
                Get
                    Return Me._IsVisible
                End Get
                Set(value As Boolean)
                    If Me._IsVisible <> value Then
                        Me._IsVisible = value
                        Me.NotifyPropertyChanged("IsVisible")
                    End If
                End Set
            End Property
            ''' <summary>
            ''' Defaults to True. SchedulingTask and CategoryDisplayTask instances are also created
            ''' with isVisible True by both constructors shown here.
            ''' </summary>
            Private _IsVisible As Boolean = True

            Public Property Progress As ProgressItem
                Get
                    Return Me._Progress
                End Get
                Set(value As ProgressItem)
                    ' Uses ProgressItem's Equals to detect a change. When the field is Nothing,
                    ' any assignment notifies, including assigning Nothing.
                    If Me._Progress Is Nothing OrElse Not Me._Progress.Equals(value) Then
                        Me._Progress = value
                        Me.NotifyPropertyChanged("Progress")
                    End If
                End Set
            End Property
            Private _Progress As ProgressItem

        End Class

#End Region

    End Class

End Namespace
