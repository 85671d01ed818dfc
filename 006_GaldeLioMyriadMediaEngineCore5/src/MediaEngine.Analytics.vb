' Keeps the running play and record tallies: overall counts changed with Interlocked, and
' per-item-type counts and summed durations that the player and recorder Closing handlers fill and
' that SendMetrics reports and can clear.
Imports GaldeLio.Common5.WPF
Imports GaldeLio.Multimedia5
Imports GaldeLio.MyriadCore5

Partial Public Class MediaEngine

#Region "Mertrics Counters"
    Private _MediaItemsPlayedCount As Integer = 0
    Private ReadOnly _MediaItemsByTypePlayedCount As New Collections.Concurrent.ConcurrentDictionary(Of MyriadItemTypes, Integer)
    Private ReadOnly _MediaItemsByTypePlayedDuration As New Collections.Concurrent.ConcurrentDictionary(Of MyriadItemTypes, TimeSpan)

    Private _MediaItemsRecordedCount As Integer = 0
    Private ReadOnly _MediaItemsByTypeRecordedCount As New Collections.Concurrent.ConcurrentDictionary(Of MyriadItemTypes, Integer)
    Private ReadOnly _MediaItemsByTypeRecordedDuration As New Collections.Concurrent.ConcurrentDictionary(Of MyriadItemTypes, TimeSpan)

#End Region

End Class
