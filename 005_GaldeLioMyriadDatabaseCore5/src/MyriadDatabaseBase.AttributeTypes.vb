Imports GaldeLio.Common5
Imports GaldeLio.MyriadMediaEngineCore5

Partial Public MustInherit Class MyriadDatabaseBase

    ''' <summary>
    ''' The name of an attribute type as the AttributeTypes table holds it (its enum description),
    ''' in the plural when asked: "Category" or "Categories", "Era" or "Eras".
    ''' </summary>
    Public Function GetAttributeTypeDescription(attributeType As AttributeTypeInfo.AttributesTypeEnum, plural As Boolean) As String
        Dim description As String = EnumFunctions.GetEnumDescription(attributeType)
        If Not plural OrElse description = "" Then Return description
        If description.EndsWith("y") Then Return description.Substring(0, description.Length - 1) & "ies"
        If description.EndsWith("s") Then Return description
        Return description & "s"
    End Function

End Class
