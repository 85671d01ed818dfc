Namespace Common5.Email
Public Class EmailServerDetails
    Public Property ServerAddress As String = ""
    ''' <summary>
    ''' Defaults to port 25. The value is stored as a Short, so it holds ports only up to 32767.
    ''' </summary>
    Public Property ServerPort As Short = 25
    Public Property UseSsl As Boolean = False
    Public Property UseTLS As Boolean = False
    Public Property RequireLogin As Boolean = False
    Public Property UserName As String = ""
    Public Property Password As String = ""
    Public Property Domain As String = ""

    Public Function GetCredentials() As Net.NetworkCredential
        ' Nothing compares as "" in VB, so the three-argument credential is used only when Domain
        ' has text.
        If Domain > "" Then
            'Domain is being used
            Return New Net.NetworkCredential(UserName, Password, Domain)
        Else
            Return New Net.NetworkCredential(UserName, Password)
        End If
    End Function

    Public Function GetXml() As XElement
        Dim xElement As New XElement(XName.Get("serverDetails"))

        ' Writes every field, blank ones included, so the element always has eight children.
        xElement.Add(ToXElement(ServerAddress, XName.Get("serverAddress")))
        xElement.Add(ToXElement(ServerPort, XName.Get("serverPort")))
        xElement.Add(ToXElement(UseSsl, XName.Get("useSsl")))
        xElement.Add(ToXElement(UseTLS, XName.Get("useTls")))
        xElement.Add(ToXElement(RequireLogin, XName.Get("requireLogin")))
        xElement.Add(ToXElement(UserName, XName.Get("userName")))
        xElement.Add(ToXElement(Password, XName.Get("password")))
        xElement.Add(ToXElement(Domain, XName.Get("domain")))

        Return xElement
    End Function

    Public Function SetXml(ByVal xElement As XElement) As Boolean
        ' An element with no child nodes returns False and keeps the current settings.
        If xElement Is Nothing OrElse xElement.Nodes.Count = 0 Then
            Return False
        End If

        ServerAddress = ReadSettingFromXml(xElement, "serverAddress", ServerAddress)
        ' Typed overloads read the port and flags, and each passes its current value as the
        ' fallback.
        ServerPort = ReadSettingFromXml(Of Short)(xElement, "serverPort", ServerPort)
        UseSsl = ReadSettingFromXml(Of Boolean)(xElement, "useSsl", UseSsl)
        UseTLS = ReadSettingFromXml(Of Boolean)(xElement, "useTls", UseTLS)
        RequireLogin = ReadSettingFromXml(Of Boolean)(xElement, "requireLogin", RequireLogin)
        UserName = ReadSettingFromXml(xElement, "userName", UserName)
        Password = ReadSettingFromXml(xElement, "password", Password)
        Domain = ReadSettingFromXml(xElement, "domain", Domain)

        Return True
    End Function
End Class
End Namespace
