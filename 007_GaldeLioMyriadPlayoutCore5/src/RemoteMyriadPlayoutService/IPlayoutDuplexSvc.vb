Imports GaldeLio.MyriadDatabaseCore5.DbCoreShared
Imports System.IO
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.ComponentModel
Imports GaldeLio.MyriadMediaEngineCore5

Namespace RemoteMyriadPlayoutService
''' <summary>
''' CallbackContract requires a duplex binding and a client that implements IPlayoutSvcCallback.
''' Operations declared here without WebGet are reachable only through that binding.
''' HardwareReadLine, OnAirControlGetStatus and QaeGetMode return enums here but strings in the
''' simple contract. Because their return types differ, they cannot move into the base interface.
''' </summary>
<ServiceContract([Namespace]:="http://schemas.galdelio.com/MyriadPlayout/2017/03", CallbackContract:=GetType(IPlayoutSvcCallback))>
Public Interface IPlayoutDuplexSvc
    Inherits IPlayoutSvcBase

#Region "Status Codes / Constants"


    ''' <summary>
    ''' Ok is 0, so a ReturnCodeEnum that was never assigned reads as success.
    ''' </summary>
    Enum ReturnCodeEnum
        'Success codes
        Ok = 0

        'Error codes
        TooManyClients = 103
        ''' <summary>
        ''' These implicit values continue from 103, giving 104 to 107. A fifth member added here
        ''' would take 108 and duplicate CommunicationError.
        ''' </summary>
        AlreadySubscribed
        NotSubscribed
        NotRegistered
        AlreadyRegistered

        CommunicationError = 108
        ConfigurationNotFound = 109
        InvalidRegistrationKey = 110
        InvalidParameter = 111
        InternalError = 114
        TimedOut = 116
        PermissionDenied = 117

        ''' <summary>
        ''' &amp;HFF is 255.
        ''' </summary>
        Cancelled = &HFF
    End Enum

#End Region

#Region " Client Management "

    ''' <summary>
    ''' Registers to receive server callbacks (mandatory)
    ''' </summary>
    ''' <param name="subscriberDescription">Client Description (for logging purposes)</param>
    ''' <param name="yourConnectionReference">Connection reference assigned to the client application</param>
    <OperationContract()>
    Function SubscribeToServiceEvents(ByVal subscriberDescription As String, yourConnectionReference As String) As ReturnCodeEnum

    ''' <summary>
    ''' Unsubscribes from receiving Service Callbacks
    ''' </summary>
    <OperationContract()>
    Function UnSubscribeFromServiceEvents() As ReturnCodeEnum

    ''' <summary>
    ''' Requests QAE Events callbacks
    ''' </summary>
    <OperationContract()>
    Function RequestStartQaeEvents() As ReturnCodeEnum

    ''' <summary>
    ''' Stops QAE Events callbacks
    ''' </summary>
    <OperationContract()>
    Function RequestStopQaeEvents() As ReturnCodeEnum

    ''' <summary>
    ''' Pings the service to maintain the timeout in the Service
    ''' </summary>
    <OperationContract()>
    Function Ping() As ReturnCodeEnum

#End Region

#Region " MediaItems "

    ''' <summary>
    ''' Reads the image for the item - first image - as binary stream
    ''' </summary>
    ''' <param name="mediaId">The MedialItem's Media Id</param>
    ''' <param name="imageType">The image type required</param>
    ''' <returns>MemoryStream for the first image of the item</returns>
    <OperationContract()>
    <Description("Reads the first picture for a media item")>
    Function MediaReadImage(mediaId As Integer, imageType As MediaImage.ImageTypeEnum) As Byte()

#End Region

#Region " Hardware "

    ''' <summary>
    ''' Reads a Line's current state
    ''' </summary>
    ''' <param name="deviceIndex">The index of the device</param>
    ''' <param name="lineIndex">The reference for the line to be read</param>
    <OperationContract()>
    <Description("Reads the current state of a Hardware Line on a Device Connection in the Hardware Manager. Note: deviceIndex is zero-based, lineIndex is 1-based")>
    Function HardwareReadLine(deviceIndex As Integer, lineIndex As Integer) As HardwareLineStateEnum

#End Region

#Region " Qae "

    ''' <summary>
    ''' Gets the current QAE Mode
    ''' </summary>
    <OperationContract>
    <Description("Gets the current QAE Mode as an enum/value")>
    Function QaeGetMode() As QaeModeEnum

#End Region

#Region " On Air Control "

    ''' <summary>
    ''' Gets the Status of the OnAirControl
    ''' </summary>
    <OperationContract()>
    <Description("Gets the current On-Air Control Status")>
    Function OnAirControlGetStatus() As MyriadDatabaseCore5.OnAirControl.StatusEnum

#End Region

End Interface

End Namespace
