Imports System.Runtime.CompilerServices

''' <summary>
''' The shorter forms of the log's calls that the playout's pad makes for its user: errors are
''' shown, and an hour the user adds is noted in the log's history.
''' </summary>
Public Module ILogExtensions

    ''' <summary>The start item of the hour (Nothing when the log has no such hour).</summary>
    <Extension>
    Public Function ReadHourStartItem(log As ILog, hourDateTime As Date) As ILog.HourStartItem
        Return log.ReadHourStartItem(hourDateTime, False)
    End Function

    ''' <summary>Adds the hour with its items, noting it in the log's history with the notes given.</summary>
    <Extension>
    Public Function AddHour(log As ILog, hourDateTime As Date, logItems As LogItems, updateTiming As Boolean, actionLogNotes As String) As Boolean
        Return log.AddHour(hourDateTime, logItems, updateTiming, actionLogNotes, True, False)
    End Function

End Module
