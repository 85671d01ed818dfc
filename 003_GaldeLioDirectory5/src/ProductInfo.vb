''' <summary>
''' Describes the application that uses the Directory: its name and id are checked by the
''' DirectoryDatabase constructor, and its P-SQUID and licence name are what a DayCode login is
''' checked against.
''' </summary>
Public Class ProductInfo

    Public Property ProductName As String = ""

    Public Property ProductId As Integer

    Public Property PSquid As String = ""

    Public Property LicenseName As String = ""

End Class
