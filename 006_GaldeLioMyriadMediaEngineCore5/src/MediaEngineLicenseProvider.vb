' Configures the inherited EncryptedLicenseProvider for one product by passing it a fixed XML
' parameter block and a per-user license file path. The constructor is the only place this class
' hands anything over.
Imports GaldeLio.Licensing5.WPF

Public Class MediaEngineLicenseProvider
    Inherits EncryptedLicenseProvider

    ''' <summary>
    ''' XML passed unchanged to the base constructor. It holds the product name, an RSA public key
    ''' (modulus and exponent only), design-time and runtime signatures, a key strength setting and
    ''' Base32 text encoding.
    ''' </summary>
    Private Const LICENSE_PARAMETERS = "<EncryptedLicenseParameters>" &
         "  <ProductName>GaldeLio.MyriadMediaEngineCore5</ProductName>" &
         "  <RSAKeyValue>" &
         "    <Modulus>l9GeYU2n9b3sK+AQ/W5SLpIdNVrHJhUyuo0Ri3qamcrQZXdAQnypX5/EZI5Ac5zn3z45Vp6uiNWG7hw68JCcM22hSIr4RTERX5uNYDICpsFMuaFAX2g00t2q0Lzb515xdXVguNek1aLb0g+tS7ju/jO8A/d1BysPAuj9eyYfKq0=</Modulus>" &
         "    <Exponent>AQAB</Exponent>" &
         "  </RSAKeyValue>" &
         "  <DesignSignature>b/c9r5iGgz9Velm4mrJF+JDTQ21ebpqzZYYLlvsXJnpTC5L9GoymhYNgfZEAid24r4a1VXlsDFEoUNO3GK4YDFoN3o+wgtGz2MuUZcX1leTuNS69Kf2XELMX08GIzK2Z/uGlUSbg3sxz1S0mRP/+9VWOGbakNcjItOTcfHgaDA8=</DesignSignature>" &
         "  <RuntimeSignature>gVjbi8cJkkt5I+HvKPdNNxpxvuC4sdfAoOEUgCP2BHHVT0P8tvYoqensdfycWQsgnSvBKRi9jptXyjM83CXkogOA+dsyik9er6Kl/WUFsOaOSxs8klcnZXrt9DR644DoaQjMLWeNoJuGVAh9Jemrj2RkmMuYLdgqIs7zTX0KOJg=</RuntimeSignature>" &
         "  <KeyStrength>7</KeyStrength>" &
         "  <TextEncoding>Base32</TextEncoding>" &
         "</EncryptedLicenseParameters>"

    ''' <summary>
    ''' Set once, when the type is first used, under the current user's local application data
    ''' folder, so each Windows user gets a separate license file.
    ''' </summary>
    Private Shared _LicenseFile As String =
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) &
        "\GaldeLio\DeveloperLicenses\GaldeLio.MyriadMediaEngineCore5.lic"

    Public Sub New()
        ' Every instance receives identical arguments, because both values are constant or shared.
        MyBase.New(LICENSE_PARAMETERS, _LicenseFile)
    End Sub

End Class
