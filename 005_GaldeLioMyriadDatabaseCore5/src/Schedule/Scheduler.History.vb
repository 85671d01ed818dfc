Imports System.ComponentModel
Imports System.Data.SqlClient
Imports GaldeLio.MyriadDatabaseCore5.Schedule
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Extensions

Namespace Schedule
Partial Public Class Scheduler
	Implements INotifyPropertyChanged


    ''' <summary>
    ''' Look back for item history
    ''' </summary>
    ''' <remarks></remarks>
	Public Enum HistoryTypeEnum
		''' <summary>
		''' The adjacent-day kinds are numbered 100 above their same-day kinds: 101, 102 and 103
		''' pair with 1, 2 and 3.
		''' </summary>
		MediaItemHistory = 1
		ItemTitleHistory = 2
		ArtistHistory = 3
		AlbumHistory = 6

		MediaItemAdjacentDay = 101
		ItemTitleAdjacentDayHistory = 102
		ArtistAdjacentDay = 103
	End Enum


    ''' <summary>
    ''' As a Structure this is copied on assignment, so changes made to a copy do not reach the
    ''' stored value.
    ''' </summary>
    Private Structure ItemHistoryStruct
        ''' <summary>
        ''' Last time both the Previous and Next time items were played was checked
        ''' </summary>
        ''' <remarks></remarks>
        Public HistoryLastCheckedDateUtc As Date
        Public PreviousPlayUtc As Date
        Public NextPlayUtc As Date
    End Structure


End Class
End Namespace
