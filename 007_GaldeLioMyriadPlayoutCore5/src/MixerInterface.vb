Imports GaldeLio.Multimedia5

''' <summary>
''' The connection to an external mixing desk that mixer tiles (IViewTileMixer) are given. The
''' host's mixer driver hands in the desk's meter readings through SetMeterLevels; tiles follow
''' them through MeterLevelsChanged.
''' </summary>
Public Class MixerInterface

    Public Event MeterLevelsChanged(ByVal sender As MixerInterface, ByVal programLevel As LevelsStructure, ByVal controlRoomLevel As LevelsStructure)

    ''' <summary>
    ''' Takes the desk's current program and control room meter levels and passes them on.
    ''' </summary>
    Public Sub SetMeterLevels(programLevel As LevelsStructure, controlRoomLevel As LevelsStructure)
        RaiseEvent MeterLevelsChanged(Me, programLevel, controlRoomLevel)
    End Sub

End Class
