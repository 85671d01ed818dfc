' Takes a snapshot of a media player's playback state as a flat set of properties marked
' DataMember for serialization. ReadFromPlayer copies each value from a MediaPlayerBase, and the
' constructor that takes a player calls it. The parameterless constructor leaves the defaults, so
' the properties can be filled later.
Imports System.Runtime.Serialization

Public Class MediaPlayerSummaryState

#Region "Properties"

    <DataMember> Public Property Reference As Integer
    <DataMember> Public Property DeviceContentType As MediaItem.ContentTypesEnum
    <DataMember> Public Property Settings As PlayerSettings
    <DataMember> Public Property PreviewMode As Boolean
    ''' <summary>
    ''' Filled from the player's IsFadeOutClosing, and IsFadingOutNotified from
    ''' IsFadeOutClosingNotified, so the names do not match the source.
    ''' </summary>
    <DataMember> Public Property IsFadingOut As Boolean
    <DataMember> Public Property IsFadingOutNotified As Boolean
    <DataMember> Public Property FadingOutNotifyLevel As Single
    <DataMember> Public Property FirstPlayStartDate As Date
    <DataMember> Public Property ListMode As Boolean
    <DataMember> Public Property ListHookMode As Boolean
    <DataMember> Public Property MediaSegmentType As MediaPlayerState.SegmentTypeEnum
    <DataMember> Public Property ForceOverlayCaption As String
    <DataMember> Public Property PositionIndex As Integer
    <DataMember> Public Property LogReference As Double
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so a snapshot that never read a player still
    ''' holds a non-null value here.
    ''' </summary>
    <DataMember> Public Property ExtSchedulerReference As String = ""
    <DataMember> Public Property CurrentVolume As Single
    <DataMember> Public Property DefaultVolume As Single
    <DataMember> Public Property State As MediaPlayerState

#End Region

#Region "Methods"

    Sub ReadFromPlayer(mediaPlayer As MediaPlayerBase)

        ' With no player, every property keeps its default, so the caller gets an empty snapshot
        ' rather than an exception.
        If mediaPlayer Is Nothing Then Exit Sub

        With mediaPlayer

            Reference = .Reference
            CurrentVolume = .CurrentVolume
            DefaultVolume = .DefaultVolume
            State = .State

            Settings = .Settings

            DeviceContentType = .DeviceContentType

            PreviewMode = .PreviewMode

            IsFadingOut = .IsFadeOutClosing
            IsFadingOutNotified = .IsFadeOutClosingNotified
            FadingOutNotifyLevel = .FadingOutNotifyLevel

            FirstPlayStartDate = .FirstPlayStartDate

            ListMode = .ListMode
            ListHookMode = .ListHookMode

            MediaSegmentType = .MediaSegmentType

            ForceOverlayCaption = .ForceOverlayCaption

            PositionIndex = .PositionIndex


            LogReference = .LogReference

            ExtSchedulerReference = .ExtSchedulerReference


        End With

    End Sub

#End Region

    ''' <summary>
    ''' Leaves all properties at their defaults; fill them afterwards with ReadFromPlayer.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Passing Nothing gives the same result as New().
    ''' </summary>
    Public Sub New(player As MediaPlayerBase)
        ReadFromPlayer(player)
    End Sub

End Class
