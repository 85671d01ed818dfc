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
''' There is no callback contract, so every call is plain request and response, and web HTTP clients
''' can use the contract. HardwareReadLine, OnAirControlGetStatus and QaeGetMode return strings here
''' but enums in the duplex contract, so they stay out of the base interface. MediaReadImageStream
''' returns a Stream with a bare body style, so the image bytes are sent as the raw response body
''' and the JSON response format does not apply to them.
''' </summary>
<ServiceContract([Namespace]:="http://schemas.galdelio.com/MyriadPlayout/2017/03")>
Public Interface IPlayoutSimpleSvc
    Inherits IPlayoutSvcBase

#Region " MediaItems "

    ''' <summary>
    ''' Reads the image for the item - first image - as binary stream
    ''' </summary>
    ''' <param name="mediaId">The MedialItem's Media Id</param>
    ''' <param name="imageType">The image type required</param>
    ''' <returns>MemoryStream for the first image of the item</returns>
    <OperationContract()>
    <WebGet(UriTemplate:="Media/ReadImage?mediaId={mediaId}&imageType={imageType}", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)>
    <Description("Reads the first image for a media item")>
    Function MediaReadImageStream(mediaId As Integer, imageType As MediaImage.ImageTypeEnum) As Stream

#End Region

#Region " Hardware "

    ''' <summary>
    ''' Reads a Line's current state
    ''' </summary>
    ''' <param name="deviceIndex">The index of the device</param>
    ''' <param name="lineIndex">The reference for the line to be read</param>
    <OperationContract()>
    <WebGet(UriTemplate:="Hardware/ReadLine?device={deviceIndex}&line={lineIndex}", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Reads the current state of a Hardware Line on a Device Connection in the Hardware Manager. Note: deviceIndex is zero-based, lineIndex is 1-based")>
    Function HardwareReadLine(deviceIndex As Integer, lineIndex As Integer) As String

#End Region

#Region " On Air Control "

    ''' <summary>
    ''' Gets the Status of the OnAirControl
    ''' </summary>
    <OperationContract()>
    <WebGet(UriTemplate:="OnAirControl/GetStatus", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Gets the current On-Air Control Status")>
    Function OnAirControlGetStatus() As String

#End Region

#Region " Qae "

    ''' <summary>
    ''' Gets the current QAE Mode
    ''' </summary>
    <OperationContract>
    <WebGet(UriTemplate:="Qae/GetMode", ResponseFormat:=WebMessageFormat.Json)>
    <Description("Gets the current QAE Mode")>
    Function QaeGetMode() As String

#End Region

End Interface

End Namespace
