' A traffic source exposes three read-only identity strings and an asynchronous read that yields a
' TrafficReport, with silentMode chosen per call.
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.Traffic

Public Interface ISmartInfoTrafficProvider
    ReadOnly Property ProviderReference As String
    ReadOnly Property ProviderLongCaption As String
    ReadOnly Property ProviderShortCaption As String

    Function ReadFromSourceAsync(silentMode As Boolean) As Task(Of TrafficReport)
End Interface
