Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

Namespace Splits

    ''' <summary>
    ''' A split played on this computer by the split station's own playout engine: its log holds
    ''' the groups and breaks, so playing one plays that log item, and dumping skips it.
    ''' </summary>
    Public Class LocalSplitPlayer
        Inherits SplitPlayerBase

        ''' <summary>The split station's playout engine</summary>
        Public Property Qae As QnxtAudioEngine

        ''' <summary>
        ''' The engine is kept in Qae, and every later lookup goes through it; the two True
        ''' arguments are fixed for each local player.
        ''' </summary>
        Public Sub New(database As MyriadDatabase, stationId As Integer, settings As StationSettings.SplitSettingsClass, qae As QnxtAudioEngine)
            MyBase.New(database, stationId, settings, True, True)
            Me.Qae = qae
        End Sub

        ''' <summary>
        ''' Finds the first active Group log item whose first Information entry, as an integer,
        ''' equals groupId. Gives Nothing when the engine, its active items or a match is missing.
        ''' </summary>
        Private Function FindGroupItem(groupId As Integer) As QaeBaseItem
            Return Qae?.ActiveItems?.GetAllItems().FirstOrDefault(Function(i) i.LogItem IsNot Nothing AndAlso i.LogItem.ItemType = MyriadItemTypes.Group AndAlso CInt(i.LogItem.Information(1)) = groupId)
        End Function

        ''' <summary>
        ''' Compares each hard break's reference time, converted with ToUniversalTime, to
        ''' breakDateUtc exactly. A Utc-kind time is unchanged by that conversion, while a Local or
        ''' Unspecified one is shifted by this computer's offset.
        ''' </summary>
        Private Function FindBreakItem(breakDateUtc As Date) As QaeBaseItem
            Return Qae?.ActiveItems?.GetAllItems().FirstOrDefault(Function(i) i.LogItem IsNot Nothing AndAlso i.LogItem.ItemType = MyriadItemTypes.SplitHardBreak AndAlso i.LogItem.ReferenceDateTimeUtc.ToUniversalTime = breakDateUtc)
        End Function

        ''' <summary>
        ''' Cues fully and counts it a success when the result is CuedSuccessfully or ranks above it
        ''' in the enum; a missing item is a failure.
        ''' </summary>
        Private Shared Async Function CueAsync(item As QaeBaseItem) As Task(Of Boolean)
            If item Is Nothing Then Return False
            Return Await item.CueAsync(QaeBaseItem.CueLevelEnum.FullyCued) >= QaeBaseItem.CueResultEnum.CuedSuccessfully
        End Function

        ''' <summary>
        ''' Plays only when the item's play command allows it at that moment; otherwise returns
        ''' False without trying.
        ''' </summary>
        Private Shared Function Play(item As QaeBaseItem) As Boolean
            If item Is Nothing OrElse Not item.RequestToPlayCommand.CanExecute() Then Return False
            item.RequestToPlayCommand.Execute()
            Return True
        End Function

        ''' <summary>
        ''' Closes the item at every level, then marks it completed. An item that is not dumpable is
        ''' left untouched and gives False.
        ''' </summary>
        Private Shared Function Dump(item As QaeBaseItem) As Boolean
            If item Is Nothing OrElse Not item.IsDumpable Then Return False
            item.Close(MediaListPlayer.CloseItemLevelEnum.All)
            item.SetItemCompleted()
            Return True
        End Function

        ''' <summary>
        ''' reference is not used by this player; groups are found by id alone.
        ''' </summary>
        Public Overrides Function CueSplitGroupAsync(groupId As Integer, reference As Integer) As Task(Of Boolean)
            Return CueAsync(FindGroupItem(groupId))
        End Function

        Public Overrides Function PlaySplitGroupAsync(groupId As Integer, reference As Integer) As Task(Of Boolean)
            ' Play runs synchronously, so its result is wrapped in a finished task.
            Return Task.FromResult(Play(FindGroupItem(groupId)))
        End Function

        Public Overrides Function DumpSplitGroupAsync(groupId As Integer, reference As Integer) As Task(Of Boolean)
            Return Task.FromResult(Dump(FindGroupItem(groupId)))
        End Function

        Public Overrides Function DumpAllSplitGroupsAsync() As Task(Of Boolean)
            ' ToList before Any makes Dump run on every active Group item instead of stopping at
            ' the first success. The result is True when at least one was dumped, and False when
            ' none was or the engine is missing.
            Dim groups = Qae?.ActiveItems?.GetAllItems().Where(Function(i) i.LogItem?.ItemType = MyriadItemTypes.Group).ToList()
            Return Task.FromResult(groups IsNot Nothing AndAlso groups.Select(Function(g) Dump(g)).ToList().Any(Function(done) done))
        End Function

        ''' <summary>
        ''' Breaks are found by their time, and reference is not used.
        ''' </summary>
        Public Overrides Function CueSplitBreakAsync(breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
            Return CueAsync(FindBreakItem(breakDateUtc))
        End Function

        Public Overrides Function PlaySplitBreakAsync(breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
            Return Task.FromResult(Play(FindBreakItem(breakDateUtc)))
        End Function

        Public Overrides Function DumpSplitBreakAsync(breakDateUtc As Date, reference As Integer) As Task(Of Boolean)
            Return Task.FromResult(Dump(FindBreakItem(breakDateUtc)))
        End Function

        Public Overrides Function DumpAllSplitBreaksAsync() As Task(Of Boolean)
            ' Runs the same as DumpAllSplitGroupsAsync, applied to split hard breaks.
            Dim breaks = Qae?.ActiveItems?.GetAllItems().Where(Function(i) i.LogItem?.ItemType = MyriadItemTypes.SplitHardBreak).ToList()
            Return Task.FromResult(breaks IsNot Nothing AndAlso breaks.Select(Function(b) Dump(b)).ToList().Any(Function(done) done))
        End Function
    End Class

End Namespace
