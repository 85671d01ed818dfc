' Holds the file paths of one image and its small and medium thumbnails, stored through data
' contract serialization with empty members left out. GetLocation and SetLocation pick one of the
' three paths by ImageTypeEnum. GetXml writes all three into an image element, and SetXml reads
' them back from one.
Imports System.Runtime.Serialization

<DataContract()>
Public Class MediaImage

    Public Sub New()
    End Sub

    Public Sub New(ByVal filename As String)
        Location = filename
    End Sub

    <DataMember(EmitDefaultValue:=False)>
    Public Property Location As String

    ''' <summary>
    ''' An enum value outside the three known members returns an empty string rather than Nothing.
    ''' </summary>
    Public Function GetLocation(ByVal picType As ImageTypeEnum) As String
        Select Case picType
            Case ImageTypeEnum.Standard
                Return Location
            Case ImageTypeEnum.SmallThumbNail
                Return SmallThumbnailLocation
            Case ImageTypeEnum.MediumThumbnail
                Return MediumThumbnailLocation
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' For an unknown enum value, no path changes and the result is False, so callers can tell
    ''' whether the value was stored.
    ''' </summary>
    Public Function SetLocation(ByVal picType As ImageTypeEnum, ByVal value As String) As Boolean
        Select Case picType
            Case ImageTypeEnum.Standard
                Location = value
            Case ImageTypeEnum.SmallThumbNail
                SmallThumbnailLocation = value
            Case ImageTypeEnum.MediumThumbnail
                MediumThumbnailLocation = value
            Case Else
                Return False
        End Select
        Return True
    End Function

    <DataMember(EmitDefaultValue:=False)>
    Public Property SmallThumbnailLocation As String

    <DataMember(EmitDefaultValue:=False)>
    Public Property MediumThumbnailLocation As String

    Public Function GetXml(ByVal fieldContents As FieldContentsTypeEnum) As System.Xml.Linq.XElement
        ' DeLocalised keeps only the file name, so a Location of C:\Media\cover.jpg is written as
        ' cover.jpg and the folder is dropped.
        If fieldContents = FieldContentsTypeEnum.DeLocalised Then
            Return <image>
                           <%= XmlFn.ToXElement(System.IO.Path.GetFileName(Location), "location") %>
                           <%= XmlFn.ToXElement(System.IO.Path.GetFileName(SmallThumbnailLocation), "smallThumbnailLocation") %>
                           <%= XmlFn.ToXElement(System.IO.Path.GetFileName(MediumThumbnailLocation), "mediumThumbnailLocation") %>
                       </image>
        Else
            ' Any other content type writes the stored paths from the backing fields unchanged.
            Return <image>
                           <%= XmlFn.ToXElement(_Location, "location") %>
                           <%= XmlFn.ToXElement(_SmallThumbnailLocation, "smallThumbnailLocation") %>
                           <%= XmlFn.ToXElement(_MediumThumbnailLocation, "mediumThumbnailLocation") %>
                       </image>
        End If
    End Function

    Public Function SetXml(ByVal imageX As System.Xml.Linq.XElement) As Boolean
        If imageX Is Nothing Then
            Return False
        ElseIf imageX.Name.LocalName.ToLower <> "image" Then
            Return False
        Else
            ' Each path passes its current value as the default to ReadSettingFromXml.
            Location = XmlFn.ReadSettingFromXml(imageX, "location", Location)
            SmallThumbnailLocation = XmlFn.ReadSettingFromXml(imageX, "smallThumbnailLocation", SmallThumbnailLocation)
            MediumThumbnailLocation = XmlFn.ReadSettingFromXml(imageX, "mediumThumbnailLocation", MediumThumbnailLocation)
            Return True
        End If
    End Function

    Public Enum ImageTypeEnum
        Standard = 0
        SmallThumbNail = 1
        MediumThumbnail = 2
    End Enum
End Class
