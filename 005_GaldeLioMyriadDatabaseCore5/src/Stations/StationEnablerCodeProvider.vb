Imports GaldeLio.Licensing5.WPF

Namespace Stations

''' <summary>
''' Authenticates one station's enabler code: the licence system's provider for that station.
''' </summary>
Friend Class StationEnablerCodeProvider
    Inherits AuthenticatedLicenseProvider

    Public Sub New(licenseParameters As String, licenseFile As String, stationId As Integer)
        MyBase.New(licenseParameters, licenseFile)
        Me.StationId = stationId
    End Sub

    ''' <summary>The station whose enabler code this provider authenticates.</summary>
    Public ReadOnly Property StationId As Integer

End Class

End Namespace
