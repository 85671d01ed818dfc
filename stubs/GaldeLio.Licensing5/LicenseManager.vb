' Stand-in for the GaldeLio.Licensing5 licence system (not available): the base of a product's
' licence manager (such as a station's enabler code). It keeps the licence's name and folder, and
' never obtains a licence: GetValidLicenseAsync always answers False and the licence details stay
' empty.
Imports System.Runtime.CompilerServices
Imports System.Threading.Tasks
Imports GaldeLio.Licensing5.WPF

<Assembly: InternalsVisibleTo("GaldeLio.MyriadDatabaseCore5")>

Namespace GaldeLio.Licensing5

    Public MustInherit Class LicenseManager

        ''' <summary>The name of the kind of licence, for messages.</summary>
        Protected MustOverride ReadOnly Property LicenseTypeString As String

        ''' <summary>The provider that would authenticate the licence.</summary>
        Protected MustOverride Function GetLicenseProvider(licenseParameters As String, licenseFile As String) As AuthenticatedLicenseProvider

        ''' <summary>The evaluation the product allows, if any.</summary>
        Friend Overridable Function GetEvaluationLicense(silentMode As Boolean) As RegistryEvaluationMonitor
            Return Nothing
        End Function

        Public ReadOnly Property LicenseName As String
        Public ReadOnly Property LicenseFolder As String

        ''' <summary>When the licence expires; Nothing while there is none.</summary>
        Public ReadOnly Property ExpiryDateUtc As Date?
        ''' <summary>The licence's authenticated details; Nothing while there is none.</summary>
        Public ReadOnly Property AuthenticationData As String
        Public ReadOnly Property LastAuthenticatedUtc As Date?

        ''' <summary>Names the licence and where it is kept. The encoded details are not read.</summary>
        Protected Sub StartupEncoded(licenseDetails As String, licenseName As String, silentMode As Boolean, licenseFolder As String)
            _LicenseName = licenseName
            _LicenseFolder = licenseFolder
        End Sub

        ''' <summary>Asks for a valid licence for the product; the stand-in never has one.</summary>
        Protected Function GetValidLicenseAsync(productId As Integer, productKeyName As String, forceRenewal As Boolean, silentMode As Boolean) As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function

    End Class

End Namespace
