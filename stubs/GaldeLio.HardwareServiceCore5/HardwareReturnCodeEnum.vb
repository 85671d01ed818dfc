' Stand-in for GaldeLio.HardwareServiceCore5.HardwareReturnCodeEnum (hardware server client): the
' result of a call to the hardware server, described for error messages.
Imports System.ComponentModel

Namespace GaldeLio.HardwareServiceCore5
    Public Enum HardwareReturnCodeEnum
        <Description("Success")> Success = 0
        <Description("The Hardware Server could not be found at that address")> ServerNotFound = 1
        <Description("Not connected to the Hardware Server")> NotConnected = 2
        <Description("The device is not available")> DeviceUnavailable = 3
        <Description("The line does not exist on the device")> InvalidLine = 4
        <Description("The line cannot be set")> LineNotSettable = 5
    End Enum
End Namespace
