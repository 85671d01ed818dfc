Imports GaldeLio.Multimedia5

''' <summary>
''' The connection to an external mixing desk that mixer tiles (IViewTileMixer) are given. The
''' host's mixer driver hands in the desk's meter readings through SetMeterLevels; tiles follow
''' them through MeterLevelsChanged.
''' </summary>
Public Class MixerInterface

    Public Event MeterLevelsChanged(ByVal sender As MixerInterface, ByVal programLevel As LevelsStructure, ByVal controlRoomLevel As LevelsStructure)

    Private _ProgramLevel As LevelsStructure
    Public ReadOnly Property ProgramLevel As LevelsStructure
        Get
            Return _ProgramLevel
        End Get
    End Property

    Private _ControlRoomLevel As LevelsStructure
    Public ReadOnly Property ControlRoomLevel As LevelsStructure
        Get
            Return _ControlRoomLevel
        End Get
    End Property

    ''' <summary>
    ''' Takes the desk's current program and control room meter levels and passes them on.
    ''' </summary>
    Public Sub SetMeterLevels(programLevel As LevelsStructure, controlRoomLevel As LevelsStructure)
        _ProgramLevel = programLevel
        _ControlRoomLevel = controlRoomLevel
        RaiseEvent MeterLevelsChanged(Me, programLevel, controlRoomLevel)
    End Sub

End Class
