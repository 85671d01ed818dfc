Imports System.Runtime.Serialization

''' <summary>
''' What a station's playout engine is doing: its mode, the hour and show on air, the main (playing)
''' item, and the next timed item with the time left until it. The engine keeps it up to date; the
''' log reads it to time the current hour, and it is sent to remote clients.
''' </summary>
<DataContract>
Public Class QaeState

    ''' <summary>The kind of the next timed item.</summary>
    Public Enum NextTimeItemTypeEnum
        None
        Unknown
        Unassigned
        HourEnd
        AbsoluteTime
        SoftTime
        ACTime
        PreHourHook
    End Enum

    <DataMember> Public Property Mode As DbCoreShared.QaeModeEnum = DbCoreShared.QaeModeEnum.Standby
    <DataMember> Public Property IsStarting As Boolean

    <DataMember> Public Property CurrentHourDateTimeUtc As Date
    <DataMember> Public Property CurrentHourShowReference As String = ""
    <DataMember> Public Property CurrentHourShowTitle As String = ""

    <DataMember> Public Property MainItemSequence As LogItemSequence
    <DataMember> Public Property MainItemEndDateTimeUtc As Date
    <DataMember> Public Property MainItemTimePlayed As TimeSpan
    <DataMember> Public Property MainItemTimeRemaining As TimeSpan

    <DataMember> Public Property NextTimeItemType As NextTimeItemTypeEnum
    <DataMember> Public Property NextTimeItemSequence As LogItemSequence
    <DataMember> Public Property NextTimeItemDateTimeUtc As Date

    ''' <summary>The running time of the items after the main item up to the next timed item.</summary>
    <DataMember> Public Property BaseTimeRemain As TimeSpan
    ''' <summary>The running time of the items after the main item up to the next stop.</summary>
    <DataMember> Public Property BaseTimeToNextStop As TimeSpan

    ''' <summary>True while the engine plays the log: in any mode but Standby and QueryLog.</summary>
    Public ReadOnly Property IsRunning As Boolean
        Get
            Return Mode <> DbCoreShared.QaeModeEnum.Standby AndAlso Mode <> DbCoreShared.QaeModeEnum.QueryLog
        End Get
    End Property

    ''' <summary>
    ''' How late the next timed item will start: the main item's end plus BaseTimeRemain, less the
    ''' item's time. Negative when it will start early.
    ''' </summary>
    Public ReadOnly Property Overrun As TimeSpan
        Get
            Return MainItemEndDateTimeUtc + BaseTimeRemain - NextTimeItemDateTimeUtc
        End Get
    End Property

End Class
