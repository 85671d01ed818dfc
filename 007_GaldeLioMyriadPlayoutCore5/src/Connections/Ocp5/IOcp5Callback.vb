Namespace Connections.Ocp5
''' <summary>
''' Represents the callback when invoked by the Ocp5 Host
''' </summary>
Public Interface IOcp5Callback
    ''' <summary>
    ''' Provides new log notifications
    ''' </summary>
    Sub NewLogEvents(stationReference As String, events As List(Of MyriadMediaEngineCore5.AppLogItemStruct))

    ''' <summary>
    ''' Notifies when the status of an ocp5 station  is changed
    ''' </summary>
    Sub StatusChanged(stationReference As String, newStatus As MyriadCore5.Ocp.Station.OcpStationStatusEnum)
End Interface
End Namespace
