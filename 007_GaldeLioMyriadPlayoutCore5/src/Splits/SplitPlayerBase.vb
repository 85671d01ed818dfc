Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.AdvertBreaks
Imports GaldeLio.MyriadPlayoutCore5.Connections

Namespace Splits

    ''' <summary>
    ''' One output of a station's split manager: something that cues, plays and dumps the station's
    ''' split groups (by group id) and split breaks (by break date) when the manager asks.
    ''' </summary>
    Public MustInherit Class SplitPlayerBase
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub NotifyPropertyChanged(<CallerMemberName> Optional propName As String = "")
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Public ReadOnly Property MyriadDatabase As MyriadDatabase
        Public ReadOnly Property StationId As Integer
        Public ReadOnly Property Settings As StationSettings.SplitSettingsClass
        Public ReadOnly Property IsSplitGroupsEnabled As Boolean
        Public ReadOnly Property IsSplitBreaksEnabled As Boolean

        ''' <summary>The station's on-air control, released when the manager disconnects</summary>
        Public Property OnAir As OnAirControl

        ''' <summary>The station's connections the player keeps informed</summary>
        Public ReadOnly Property ExternalConnections As New List(Of IMyriadConnection)

        ''' <summary>The station's advert breaks loaded by break date, for the break lengths</summary>
        Public Property AdvertBreaks As New Dictionary(Of Date, AdvertBreak)
        Public Property LoadedAdvertBreaksStartDateUtc As Date
        Public Property LoadedAdvertBreaksEndDateUtc As Date

        Protected Sub New(database As MyriadDatabase, stationId As Integer, settings As StationSettings.SplitSettingsClass, isSplitGroupsEnabled As Boolean, isSplitBreaksEnabled As Boolean)
            Me.MyriadDatabase = database
            Me.StationId = stationId
            Me.Settings = settings
            Me.IsSplitGroupsEnabled = isSplitGroupsEnabled
            Me.IsSplitBreaksEnabled = isSplitBreaksEnabled
        End Sub

        Public MustOverride Function CueSplitGroupAsync(groupId As Integer, reference As Integer) As Task(Of Boolean)
        Public MustOverride Function PlaySplitGroupAsync(groupId As Integer, reference As Integer) As Task(Of Boolean)
        Public MustOverride Function DumpSplitGroupAsync(groupId As Integer, reference As Integer) As Task(Of Boolean)
        Public MustOverride Function DumpAllSplitGroupsAsync() As Task(Of Boolean)
        Public MustOverride Function CueSplitBreakAsync(breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
        Public MustOverride Function PlaySplitBreakAsync(breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
        Public MustOverride Function DumpSplitBreakAsync(breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
        Public MustOverride Function DumpAllSplitBreaksAsync() As Task(Of Boolean)

        Public Overrides Function ToString() As String
            Return $"{Me.GetType.Name} (station {StationId})"
        End Function
    End Class

End Namespace
