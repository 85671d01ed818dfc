' Carries the details of a cued media item: the item, its segment and play settings, list modes,
' external references and volume, each marked as a data member. The player constructor copies
' these from a MediaPlayerBase and its State.
Imports System.Runtime.Serialization

Public Class ItemCuedEventArgs

    <DataMember()>
    Public Property MediaItem As MediaItem
    <DataMember()>
    Public Property PlayRate As Single = 1.0!
    <DataMember()>
    Public Property PreservePitch As Boolean = True

    <DataMember()>
    Public Property PreviewMode As Boolean
    <DataMember()>
    Public Property ListMode As Boolean
    <DataMember()>
    Public Property ListHookMode As Boolean

    <DataMember()>
    Public Property MediaSegmentType As MediaPlayerState.SegmentTypeEnum
    <DataMember()>
    Public Property MediaSegmentToPlay As MediaTiming
    <DataMember()>
    Public Property PlayMode As MediaPlayerState.PlayModeEnum

    <DataMember()>
    Public Property PositionIndex As Integer
    <DataMember()>
    Public Property PlayMediaSource As MediaEngCoreShared.PlayMediaSourceEnum
    <DataMember()>
    Public Property LogReference As Double
    <DataMember()>
    Public Property ExtSchedulerReference As String = ""

    <DataMember()>
    Public Property CurrentVolume As Single

    Public Sub New()
    End Sub

#Region "CONSTRUCTORS"
    Public Sub New(ByVal player As MediaPlayerBase)
        If player Is Nothing Then Return

#Region "Properties"
        With player
            ' The item, segment, play mode, rate and pitch setting come from player.State; the
            ' remaining values are read from the player itself.
            With .State
                MediaItem = .MediaItem
                MediaSegmentToPlay = .MediaSegmentToPlay
                PlayMode = .PlayMode
                PlayRate = .PlayRate
                PreservePitch = .PreservePitch
            End With
            ListMode = .ListMode
            ListHookMode = .ListHookMode
            PreviewMode = .PreviewMode
            MediaSegmentType = .MediaSegmentType
            ExtSchedulerReference = .ExtSchedulerReference
            PlayMediaSource = .PlayMediaSource
            LogReference = .LogReference
            PositionIndex = .PositionIndex
            CurrentVolume = .CurrentVolume
        End With
#End Region

    End Sub
#End Region
End Class
