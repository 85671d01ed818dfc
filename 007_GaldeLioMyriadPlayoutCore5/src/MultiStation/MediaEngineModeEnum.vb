Imports System.ComponentModel

Namespace MultiStation
''' <summary>
''' Specifies the Media Engine Mode of a station
''' </summary>
Public Enum MediaEngineModeEnum
    ''' <summary>
    ''' Uses the shared Media Engine instance
    ''' </summary>
    <Description("Use shared engine")> SharedEngine

    ''' <summary>
    ''' Maintains and uses a dedicated instance of the media engine
    ''' </summary>
    <Description("Use dedicated engine")> DedicatedEngine
End Enum
End Namespace
