Partial Public Class ItemAttribute

    ''' <summary>
    ''' The attribute's slot within its item: station, type and index, as MediaAttributes rows are
    ''' keyed. Number and level are what the slot holds.
    ''' </summary>
    Public ReadOnly Property AttributeId As (StationId As Integer, AttributeType As AttributeTypeInfo.AttributesTypeEnum, AttributeIndex As Integer)
        Get
            Return (StationId, AttributeType, AttributeIndex)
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
