' Declares play log data access: AddPlayLogAsync writes an item the media engine has played, and
' ReadDisplayItemsAsync returns view-model rows for grids and reports, filtered by a
' ReadDisplayItemsParams. The params class holds the filter options and raises PropertyChanged for
' each option that changes. Its start and end times keep each other in order: moving one past the
' other pushes the other one hour away.
Imports System.ComponentModel
Imports System.Threading.Tasks
Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadMediaEngineCore5.PlayHistory

Public Interface IPlayLog

    ''' <summary>
    ''' Writes the play log item to the database.
    ''' </summary>
    ''' <param name="playLogItem">PlayLogItem created by the Media Engine and populated with the details to be added</param>
    ''' <param name="silentMode">If true then an exception will not be bubbled up to the GUI, however the call may still log or throw if an exception occurs.</param>
    ''' <returns>True if successful, False if unsuccessful or the item was skipped.</returns>
    Function AddPlayLogAsync(playLogItem As PlayLogItem, silentMode As Boolean) As Task(Of Boolean)


    ''' <summary>
    ''' Read a list of play log items used to display grids and reports in a UI
    ''' </summary>
    ''' <param name="params"></param>
    ''' <param name="silentMode"></param>
    ''' <returns></returns>
    Function ReadDisplayItemsAsync(params As ReadDisplayItemsParams, silentMode As Boolean) As Task(Of List(Of PlayLogItemViewModel))


    ''' <summary>
    ''' Filter options for ReadDisplayItemsAsync; each setter stores and notifies only when the
    ''' value differs, so assigning the same value again raises no PropertyChanged.
    ''' </summary>
    Class ReadDisplayItemsParams
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Protected Friend, so derived classes and this assembly can raise the notification;
        ''' listeners match on the name string, so it has to equal the property's name.
        ''' </summary>
        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

#Region "Options"

        'Defaults to today
        Private _StartDateTimeUtc As Date = Date.Today.ToUniversalTime
        ''' <summary>
        ''' The default is local midnight today converted to UTC, fixed when the instance is built;
        ''' in a UTC+1 zone, for example, it is 23:00 UTC of the previous day.
        ''' </summary>
        Public Property StartDateTimeUtc As Date
            Get
                Return _StartDateTimeUtc
            End Get
            Set(value As Date)
                If (_StartDateTimeUtc.Equals(value) = False) Then
                    _StartDateTimeUtc = value
                    NotifyPropertyChanged("StartDateTimeUtc")

                    ' Goes through the EndDateTimeUtc property, not its field, so end's
                    ' notification fires too. Start set to 14:00 with end at 12:00 makes end
                    ' 15:00; end's own check then finds 15:00 is not before 14:00, so the setters
                    ' stop.
                    If _StartDateTimeUtc > _EndDateTimeUtc Then
                        EndDateTimeUtc = _StartDateTimeUtc.AddHours(1)
                    End If

                End If
            End Set
        End Property

        ''' <summary>
        ''' Defaults to one second before tomorrow's local midnight, converted to UTC, so with the
        ''' start default the range spans today's local day; at UTC+1 that is 22:59:59 UTC.
        ''' </summary>
        Private _EndDateTimeUtc As Date = Date.Today.AddDays(1).AddSeconds(-1).ToUniversalTime

        Public Property EndDateTimeUtc As Date
            Get
                Return _EndDateTimeUtc
            End Get
            Set(value As Date)
                If (_EndDateTimeUtc.Equals(value) = False) Then
                    _EndDateTimeUtc = value
                    NotifyPropertyChanged("EndDateTimeUtc")

                    ' Mirrors the start rule: end set to 09:00 with start at 10:00 moves start to
                    ' 08:00, and start's check stops there because 08:00 is not after 09:00.
                    If _EndDateTimeUtc < _StartDateTimeUtc Then
                        StartDateTimeUtc = _EndDateTimeUtc.AddHours(-1)
                    End If

                End If
            End Set
        End Property

        Private _OnAirOnly As Boolean = True
        Public Property OnAirOnly As Boolean
            Get
                Return _OnAirOnly
            End Get
            Set(value As Boolean)
                If (_OnAirOnly.Equals(value) = False) Then
                    _OnAirOnly = value
                    NotifyPropertyChanged("OnAirOnly")
                End If
            End Set
        End Property

        Private _IncludePreviews As Boolean = False
        Public Property IncludePreviews As Boolean
            Get
                Return _IncludePreviews
            End Get
            Set(value As Boolean)
                If (_IncludePreviews.Equals(value) = False) Then
                    _IncludePreviews = value
                    NotifyPropertyChanged("IncludePreviews")
                End If
            End Set
        End Property

        Private _StationId As Integer = 0
        Public Property StationId As Integer
            Get
                Return _StationId
            End Get
            Set(value As Integer)
                If (_StationId.Equals(value) = False) Then
                    _StationId = value
                    NotifyPropertyChanged("StationId")
                End If
            End Set
        End Property

        Private _LocationId As Integer = 0
        Public Property LocationId As Integer
            Get
                Return _LocationId
            End Get
            Set(value As Integer)
                If (_LocationId.Equals(value) = False) Then
                    _LocationId = value
                    NotifyPropertyChanged("LocationId")
                End If
            End Set
        End Property

        ''' <summary>
        ''' No setter here touches this flag, so assigning StartMediaId or EndMediaId leaves it
        ''' False until it is set itself.
        ''' </summary>
        Private _UseMediaIdRange As Boolean
        Public Property UseMediaIdRange As Boolean
            Get
                Return _UseMediaIdRange
            End Get
            Set(value As Boolean)
                If (_UseMediaIdRange.Equals(value) = False) Then
                    _UseMediaIdRange = value
                    NotifyPropertyChanged("UseMediaIdRange")
                End If
            End Set
        End Property

        Private _StartMediaId As Integer = 1
        ''' <summary>
        ''' Starting Media ID of the range to return play log entries for (defaults to 1)
        ''' </summary>
        ''' <returns></returns>
        Public Property StartMediaId As Integer
            Get
                Return _StartMediaId
            End Get
            Set(value As Integer)
                If (_StartMediaId.Equals(value) = False) Then
                    _StartMediaId = value
                    NotifyPropertyChanged("StartMediaId")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Read from DatabaseSettings.MaximumPossibleMediaId when the instance is created, so the
        ''' default range runs from 1 up to that value.
        ''' </summary>
        Private _EndMediaId As Integer = DatabaseSettings.MaximumPossibleMediaId
        ''' <summary>
        ''' Ending Media ID of the range to return play log entries for (defaults to the maximum possible Media ID.)
        ''' </summary>
        ''' <returns></returns>
        Public Property EndMediaId As Integer
            Get
                Return _EndMediaId
            End Get
            Set(value As Integer)
                If (_EndMediaId.Equals(value) = False) Then
                    _EndMediaId = value
                    NotifyPropertyChanged("EndMediaId")
                End If
            End Set
        End Property

        ''' <summary>
        ''' As with the ID range, assigning ItemType does not set this flag.
        ''' </summary>
        Private _UseItemType As Boolean
        Public Property UseItemType As Boolean
            Get
                Return _UseItemType
            End Get
            Set(value As Boolean)
                If (_UseItemType.Equals(value) = False) Then
                    _UseItemType = value
                    NotifyPropertyChanged("UseItemType")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Record, Advert and Mix are Or-ed into one value, so this single property holds several
        ''' item types at once.
        ''' </summary>
        Private _ItemType As MediaItemTypes = MediaItemTypes.Record Or MediaItemTypes.Advert Or MediaItemTypes.Mix
        Public Property ItemType As MediaItemTypes
            Get
                Return _ItemType
            End Get
            Set(value As MediaItemTypes)
                If (_ItemType.Equals(value) = False) Then
                    _ItemType = value
                    NotifyPropertyChanged("ItemType")
                End If
            End Set
        End Property

#End Region

    End Class

End Interface
