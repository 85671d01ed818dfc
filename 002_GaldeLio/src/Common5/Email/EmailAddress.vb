Namespace Common5.Email
Public Class EmailAddress
    Public Property Address As String
    Public Property DisplayName As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Lets MailAddress split an input such as "Name &lt;user@host&gt;" into address and display
    ''' name. Input it rejects is kept whole as the address, with no display name.
    ''' </summary>
    Public Sub New(ByVal address As String)
        Try
            'Pass the email address though the mail address parser
            Dim mailAddress As New Net.Mail.MailAddress(address)
            Me.Address = mailAddress.Address
            Me.DisplayName = mailAddress.DisplayName
        Catch ex As Exception
            'There was a problem parsing the email address, so just use it as it was passed in
            Me.Address = address
        End Try
    End Sub

    ''' <summary>
    ''' Stores both values unchecked, so GetMailAddress may later return Nothing.
    ''' </summary>
    Public Sub New(ByVal address As String, ByVal displayName As String)
        Me.Address = address
        Me.DisplayName = displayName
    End Sub

    Public Function GetXml() As XElement
        Dim xElement As New XElement(XName.Get("emailAddress"))

        ' Blank fields add Nothing, which XElement.Add ignores, so only non-blank children are
        ' written.
        xElement.Add(If(String.IsNullOrWhiteSpace(DisplayName), Nothing, ToXElement(DisplayName, XName.Get("displayName"))))
        xElement.Add(If(String.IsNullOrWhiteSpace(Address), Nothing, ToXElement(Address, XName.Get("address"))))

        Return xElement
    End Function

    Public Function SetXml(ByVal xElement As XElement) As Boolean
        ' An element with no child nodes returns False and leaves both properties unchanged.
        If xElement Is Nothing OrElse xElement.Nodes.Count = 0 Then
            Return False
        End If

        ' The current value is passed as the fallback argument for each child.
        DisplayName = ReadSettingFromXml(xElement, "displayName", DisplayName)
        Address = ReadSettingFromXml(xElement, "address", Address)

        Return True
    End Function

    Public Function GetMailAddress() As Net.Mail.MailAddress
        Try
            ' Returns Nothing when the stored address or display name is rejected by MailAddress.
            Return New Net.Mail.MailAddress(Address, DisplayName)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
End Namespace
