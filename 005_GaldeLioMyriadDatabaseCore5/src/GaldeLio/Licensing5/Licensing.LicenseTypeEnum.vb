' Licence kinds from none up to site licence, each with a Description attribute holding its
' display text.
Imports GaldeLio.MyriadDatabaseCore5
Imports System.ComponentModel

Namespace Global.GaldeLio.Licensing5

    Public Enum LicenseTypeEnum As Integer
        <Description("No License")>
        None = 0
        <Description("Evaluation License")>
        EvaluationLicense = 1
        <Description("Local License")>
        LocalLicense = 2
        <Description("Site License")>
        SiteLicense = 3
    End Enum

End Namespace
