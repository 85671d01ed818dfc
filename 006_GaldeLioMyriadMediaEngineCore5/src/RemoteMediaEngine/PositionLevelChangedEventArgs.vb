' Carries the base class's playback position data plus a set of audio levels, marked for
' data-contract serialization.
Imports System.Runtime.Serialization

Namespace RemoteMediaEngine
<DataContract>
Public NotInheritable Class PositionLevelChangedEventArgs
    Inherits SmoothStream5.AudioPlayer.PositionChangedEventArgs

    ''' <summary>
    ''' When Levels holds its default value, it is left out of the serialized output.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property Levels As Multimedia5.LevelsStructure

    Public Sub New(played As TimeSpan, remaining As TimeSpan, overallPercent As Double, newLevels As Multimedia5.LevelsStructure)
        MyBase.New(played, remaining, overallPercent)
        Me.Levels = newLevels
    End Sub

    Public Overrides Function ToString() As String
        ' Levels is not included in this text.
        Return $"played:{PlayedTime.ToString()} remain:{RemainingTime.ToString()} percent:{Percent.ToString()}"
    End Function
End Class

End Namespace
