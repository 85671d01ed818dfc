Imports System.Runtime.Serialization
Imports GaldeLio.Common5

''' <summary>
''' One part of a media item that is announced on its own while it plays (a song inside a mix,
''' say): where it starts and ends in the file, and what it is.
''' </summary>
<DataContract()>
Public Class MediaNowPlayingItem
    Inherits MediaTiming

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Takes the title, artist names and type of the given item; the timings are left to the
    ''' caller.
    ''' </summary>
    Public Sub New(mediaItem As MediaItem)
        If mediaItem Is Nothing Then Return
        ItemTitle = mediaItem.ItemTitle
        Artists = mediaItem.Artists.Select(Function(a) a.ArtistName).ToList
        ItemType = mediaItem.ItemType
    End Sub

    <DataMember(EmitDefaultValue:=False)>
    Public Property ItemTitle As String

    <DataMember(EmitDefaultValue:=False)>
    Public Property Artists As New List(Of String)

    <DataMember(EmitDefaultValue:=False)>
    Public Property ItemType As MediaItemTypes

    Public Overrides Function GetXml() As XElement
        Dim result As XElement = MyBase.GetXml()
        If Not String.IsNullOrWhiteSpace(ItemTitle) Then result.Add(<title><%= ItemTitle %></title>)
        If Artists IsNot Nothing Then result.Add(Artists.Select(Function(a) <artist><%= a %></artist>))
        If ItemType <> 0 Then result.Add(<itemType><%= ItemType.ToString %></itemType>)
        Return result
    End Function

    Public Overrides Function SetXml(itemX As XElement) As Boolean
        If Not MyBase.SetXml(itemX) Then Return False
        ItemTitle = XmlFn.ReadSettingFromXml(itemX, "title", If(ItemTitle, ""))
        Dim artistsX = itemX.Elements(XName.Get("artist", "")).ToList
        If artistsX.Count > 0 Then Artists = artistsX.Select(Function(a) a.Value).ToList
        Dim typeX = itemX.Elements(XName.Get("itemType", "")).FirstOrDefault
        If typeX IsNot Nothing Then [Enum].TryParse(typeX.Value, True, ItemType)
        Return True
    End Function

End Class
