Imports System.ComponentModel
Imports GaldeLio.Common5

Namespace Schedule

    Partial Public Class Scheduler
        Implements INotifyPropertyChanged

        ''' <summary>What to choose items for: the clock, the station and the hour.</summary>
        Public Class ChooseItemsParams

            Public Enum ExpectedUseEnum
                ''' <summary>Items for the station's log.</summary>
                Log
                ''' <summary>Items only to estimate the clock's timing.</summary>
                Timing
                ''' <summary>Items that keep the clock full, headed by an hour start.</summary>
                KeepClockFull
                ''' <summary>A scheduled hour, headed by an hour start that remembers the clock.</summary>
                HourSchedule
                ''' <summary>Items chosen only to follow the clock's statistics over time.</summary>
                LongTermStatsTracking
            End Enum

            Public Property Clock As Clock
            Public Property StationId As Integer
            Public Property AttributesStationId As Integer
            Public Property ExpectedUse As ExpectedUseEnum = ExpectedUseEnum.Log
            ''' <summary>The hour being filled; Date.MinValue takes DateTimeUtcToSeparateFrom.</summary>
            Public Property DestinationDateTimeUtc As Date
            ''' <summary>The time the separation rules are measured from; Date.MinValue takes now.</summary>
            Public Property DateTimeUtcToSeparateFrom As Date
            Public Property ReadItemsProgress As ProgressItem
            Public Property ChooseItemsProgress As ProgressItem
            Public Property ReturnRejectedItems As Boolean
            Public Property ForceAllRulesToBeBreakable As Boolean
            ''' <summary>The year used by items asking for a year when scheduled.</summary>
            Public Property SelectedAskedYear As Short?
            Public Property SilentMode As Boolean

        End Class

        ''' <summary>The working state of one clock being filled.</summary>
        Friend Class ChooseClockItemsParams

            Public Sub New(chooseItemParams As ChooseItemsParams, logItems As LogItems, playoutLog As MyriadLog, schedulePlusMode As Boolean)
                Me.ChooseItemParams = chooseItemParams
                Me.LogItems = logItems
                Me.PlayoutLog = playoutLog
                Me.SchedulePlusMode = schedulePlusMode
            End Sub

            Public ReadOnly Property ChooseItemParams As ChooseItemsParams
            ''' <summary>The items chosen so far, filled in place.</summary>
            Public ReadOnly Property LogItems As LogItems
            Public ReadOnly Property PlayoutLog As MyriadLog
            Public ReadOnly Property SchedulePlusMode As Boolean
            Public Property ScheduleCopyOnly As Boolean
            ''' <summary>The candidate items of each category, most rested first.</summary>
            Public ReadOnly Property AllSongItemsPerCategory As New Dictionary(Of Integer, List(Of CategoryItem))
            Public ReadOnly Property AllLinkItemsPerCategory As New Dictionary(Of Integer, List(Of CategoryItem))
            ''' <summary>Category numbers, each as often as its share of the weighting.</summary>
            Public ReadOnly Property SongSlots As New List(Of Short)
            Public ReadOnly Property LinkSlots As New List(Of Short)

        End Class

    End Class

End Namespace
