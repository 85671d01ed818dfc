Imports System.ServiceModel
Imports System.Runtime.Serialization
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5

Namespace RemoteMyriadPlayoutService
''' <summary>
''' Every operation here is one-way, so the server does not wait for the client and any failure on
''' the client side is not returned to the server. The namespace matches the one on the service
''' contracts.
''' </summary>
<ServiceContract([Namespace]:="http://schemas.galdelio.com/MyriadPlayout/2017/03")>
Public Interface IPlayoutSvcCallback

#Region " Server "
    ''' <summary>
    ''' The Server is Terminating
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub ServerTerminating()
#End Region

#Region " Station "

    ''' <summary>
    ''' A Station Has Been Opened
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub StationOpenedCallback(station As StationInfo)

    ''' <summary>
    ''' A Station has been Closed
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub StationClosedCallback(stationId As Integer)

#End Region

#Region " QAE Events "
    ''' <summary>
    ''' Item Positions Update - as played, inserted, removed or added
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub QaeItemsUpdate(items As QaeItems)

    <DataContract()>
    Class QaeCallbackParams

        ''' <summary>
        ''' The values are implicit, 0 to 4. Inserting a member renumbers every member after it.
        ''' </summary>
        Public Enum CallbackTypeEnum
            ModeChange
            Paused
            Resumed
            SecondaryStarted
            SecondaryCompleted
        End Enum

        <DataMember()> Public Property CallbackType As CallbackTypeEnum

        ''' <summary>
        ''' With EmitDefaultValue False, a QaeMode or Reference of zero is left out of the message
        ''' and arrives as zero. A real zero therefore cannot be told apart from a value that was
        ''' never set.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)> Public Property QaeMode As DbCoreShared.QaeModeEnum

        <DataMember(EmitDefaultValue:=False)> Public Property Reference As Integer

        ''' <summary>
        ''' Leaves CallbackType at ModeChange, the zero member.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(callbackType As CallbackTypeEnum)
            Me.CallbackType = callbackType
        End Sub

    End Class

    ''' <summary>
    ''' Notification sent when an event occurs in QAE
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub QaeEventCallback(params As QaeCallbackParams)

    ''' <summary>
    ''' Item Position Changed
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub QaeItemPositionUpdate(itemReference As Integer, newPosition As QnxtAudioEngine.QaeItemPositionUpdate)

#End Region

#Region " SmartInfo"

    ''' <summary>
    ''' Current Item Information changed
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub SmartInfoCurrentItemUpdate(info As SmartInfo.SmartInfoItem)

    ''' <summary>
    ''' The Weather has changed
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub SmartInfoWeatherUpdate(info As SmartInfo.Weather.WeatherReport)

#End Region

#Region " Database "

    ''' <summary>
    ''' An item has been added, changed or removed from the Log
    ''' </summary>
    ''' <remarks>An jsonValue is provided in the case of Add or Change indicating the Item's new value.
    ''' A jsonValue may also be provided when a Remove is issued, it indicates the original value of the Item
    ''' </remarks>
    <OperationContract(IsOneWay:=True)>
    Sub LogItemChanged(reference As Integer, changeType As ILog.ItemChangeTypeEnum, jsonValue As String)
#End Region

#Region " Current User "
    ''' <summary>
    ''' The current user has been changed
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub CurrentUserChanged(user As MyriadUser)
#End Region


End Interface
End Namespace
