''' <summary>
''' An attribute that a station has in use for one item type (a row of the station's active
''' attributes): which kind of attribute, and its number.
''' </summary>
Public Class AttributeType
    Public Property ItemType As MediaItemTypes
    Public Property AttributeType As AttributeTypeInfo.AttributesTypeEnum
    Public Property AttributeNumber As Integer
End Class
