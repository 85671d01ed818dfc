Imports GaldeLio.Multimedia5

''' <summary>
''' Monitors one meter bus of an external mixer. The mixer's levels are handed in through
''' SetLevels by whoever holds the mixer interface (the monitor tile).
''' </summary>
Public Class AudioMonitorExternalMixer
    Inherits AudioMonitorBase

    Public Sub New(settings As AudioMonitorSettings)
        MyBase.New(settings)
    End Sub

    Protected Overrides Function DoStartup() As Boolean
        IsConnected = True
        ConnectionCaption = Settings.Source.ToString
        Return True
    End Function

    ''' <summary>
    ''' The mixer is not closed here: it belongs to the host.
    ''' </summary>
    Protected Overrides Sub DoShutdown()
        UpdateLevels(New LevelsStructure, Date.UtcNow)
    End Sub

    ''' <summary>
    ''' Takes the current levels of the monitored bus. Ignored while the monitor is not running.
    ''' </summary>
    Public Sub SetLevels(levels As LevelsStructure)
        If IsRunning Then UpdateLevels(levels, Date.UtcNow)
    End Sub

End Class
