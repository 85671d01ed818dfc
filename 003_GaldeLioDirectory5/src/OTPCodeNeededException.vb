''' <summary>
''' Distinct SecurityException subtype callers can catch separately; both constructors only forward
''' message and inner exception.
''' </summary>
Public Class OTPCodeNeededException
    Inherits Security.SecurityException


    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerEx As Exception)
        MyBase.New(message, innerEx)
    End Sub

End Class
