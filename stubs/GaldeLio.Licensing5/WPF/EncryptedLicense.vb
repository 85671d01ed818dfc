' Stand-in for the GaldeLio.Licensing5 licence system (not available): the licence type the
' install form hands back. The stand-in never makes one.
Imports System.ComponentModel

Namespace GaldeLio.Licensing5.WPF

    Public MustInherit Class EncryptedLicense
        Inherits License
    End Class

End Namespace
