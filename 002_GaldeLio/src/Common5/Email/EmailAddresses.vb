Imports System.Collections.ObjectModel

Namespace Common5.Email
Public Class EmailAddresses
    Inherits ObservableCollection(Of EmailAddress)

    Public Function GetXml() As XElement
        Dim xElement As New XElement(XName.Get("emailAddresses"))

        ' Each item writes its own emailAddress child. An empty collection gives an empty element,
        ' which SetXml then rejects.
        xElement.Add(From e In Items Select item = e.GetXml())

        Return xElement
    End Function

    Public Function SetXml(ByVal xElement As XElement) As Boolean
        If xElement Is Nothing OrElse xElement.Nodes.Count = 0 Then
            Return False
        End If

        ' Appends to the existing items without clearing them. Children with no nodes fail
        ' EmailAddress.SetXml and are skipped.
        For Each xi In xElement.Elements(XName.Get("emailAddress")).ToList
            Dim emailAddress As New EmailAddress
            If emailAddress.SetXml(xi) Then
                Items.Add(emailAddress)
            End If
        Next

        Return True
    End Function

    Public Function GetMailAddressCollection() As Net.Mail.MailAddressCollection
        ' Addresses that MailAddress can't parse give Nothing and are dropped, so the result can
        ' hold fewer entries than Items.
        Dim addresses As List(Of Net.Mail.MailAddress) = (From ea In Items Let ma = ea.GetMailAddress Where ma IsNot Nothing Select ma).ToList

        Dim mailAddressCollection As New Net.Mail.MailAddressCollection

        addresses.ForEach(AddressOf mailAddressCollection.Add)

        Return mailAddressCollection
    End Function
End Class
End Namespace
