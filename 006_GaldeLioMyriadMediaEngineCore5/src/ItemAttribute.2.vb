Partial Public Class ItemAttribute

    ''' <summary>
    ''' The attribute set the attribute belongs to: its station's attribute id, as stations list
    ''' them (StationInfo.AttributeId).
    ''' </summary>
    Public ReadOnly Property AttributeId As Integer
        Get
            Return StationId
        End Get
    End Property

    ''' <summary>
    ''' The type and number in one value, so one comparison finds e.g. category 12 of a station.
    ''' </summary>
    Public ReadOnly Property ItemAttributeNumber As Integer
        Get
            Return ComputeItemAttributeNumber(AttributeType, AttributeNumber)
        End Get
    End Property

    Public Shared Function ComputeItemAttributeNumber(attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer) As Integer
        Return CInt(attributeType) * 100000 + attributeNumber
    End Function

End Class
