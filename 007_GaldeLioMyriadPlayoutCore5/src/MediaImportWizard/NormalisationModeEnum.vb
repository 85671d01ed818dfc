Imports System.ComponentModel

Namespace MediaImportWizard
''' <summary>
''' Specifies Normalisation Mode Override to be applied during the import process
''' </summary>
Public Enum NormalisationModeEnum
    ''' <summary>
    ''' Uses the Media Range specified in the Studio Settings -> Playout section
    ''' </summary>
    <Description("Use the Media Range setting")> MediaRange = -1

    ''' <summary>
    ''' Performs normalisation to the peak level
    ''' </summary>
    <Description("Use Peak normalisation")> Peak = 0

    ''' <summary>
    ''' Performs normalisation based on the RMS level
    ''' </summary>
    <Description("Use RMS normalisation")> RMS = 1
End Enum
End Namespace
