Imports System.ComponentModel

Namespace MediaImportWizard
''' <summary>
''' Specifies audio conversion behaviour
''' </summary>
Public Enum ConvertAudioTypeEnum
    ''' <summary>
    ''' Convert to the mediawall compatible file
    ''' </summary>
    <Description("Convert to the MediaWall format")> ConvertToMediaWall

    ''' <summary>
    ''' Do not convert - just leave the source file as it is
    ''' </summary>
    <Description("Leave as it is")> LeaveAsIs

    ''' <summary>
    ''' Convert to a specific audio format no matter what
    ''' </summary>
    <Description("Convert to a specific format")> ConvertSpecific
End Enum
End Namespace
