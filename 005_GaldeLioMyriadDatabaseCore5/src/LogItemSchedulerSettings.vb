Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' What a clock or log item asks of the scheduler: the years the chosen media must come from, the
''' attributes it must have and those it must not have. Stored as JSON in the SchedulerSettings
''' column of the Log and clock tables.
''' </summary>
Public Class LogItemSchedulerSettings

    ''' <summary>
    ''' Earliest year, or Nothing for any. A negative year marks a setting still to be chosen.
    ''' </summary>
    Public Property StartYear As Short?

    Public Property EndYear As Short?

    Public Property ItemAttributes As New List(Of ItemAttribute)

    Public Property PreventedAttributes As New List(Of ItemAttribute)

    Public Function ShouldSerializeItemAttributes() As Boolean
        Return ItemAttributes IsNot Nothing AndAlso ItemAttributes.Count > 0
    End Function

    Public Function ShouldSerializePreventedAttributes() As Boolean
        Return PreventedAttributes IsNot Nothing AndAlso PreventedAttributes.Count > 0
    End Function

    ''' <summary>
    ''' True when anything is set, so the settings need storing.
    ''' </summary>
    Public Function HasSettings() As Boolean
        Return StartYear.HasValue OrElse EndYear.HasValue OrElse ShouldSerializeItemAttributes() OrElse ShouldSerializePreventedAttributes()
    End Function

    ''' <summary>
    ''' The attributes of the type in the list: All gives every one, RegularAttributes every one
    ''' that is not a tag.
    ''' </summary>
    Private Shared Function OfType(list As List(Of ItemAttribute), attributeType As AttributeTypeInfo.AttributesTypeEnum) As List(Of ItemAttribute)
        If list Is Nothing Then Return New List(Of ItemAttribute)
        Select Case attributeType
            Case AttributeTypeInfo.AttributesTypeEnum.All
                Return list.ToList
            Case AttributeTypeInfo.AttributesTypeEnum.RegularAttributes
                Return list.Where(Function(a) a.AttributeType <> AttributeTypeInfo.AttributesTypeEnum.Tag).ToList
            Case Else
                Return list.Where(Function(a) a.AttributeType = attributeType).ToList
        End Select
    End Function

    Public Function GetScheduledAttributes(attributeType As AttributeTypeInfo.AttributesTypeEnum) As List(Of ItemAttribute)
        Return OfType(ItemAttributes, attributeType)
    End Function

    Public Function GetPreventedAttributes(attributeType As AttributeTypeInfo.AttributesTypeEnum) As List(Of ItemAttribute)
        Return OfType(PreventedAttributes, attributeType)
    End Function

    ''' <summary>
    ''' The number of the first scheduled attribute of the type, or 0 when there is none.
    ''' </summary>
    Public Function GetFirstScheduledAttribute(attributeType As AttributeTypeInfo.AttributesTypeEnum) As Integer
        Dim first = GetScheduledAttributes(attributeType).FirstOrDefault
        Return If(first Is Nothing, 0, first.AttributeNumber)
    End Function

    Public Function HasScheduledAttribute(attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer) As Boolean
        Return GetScheduledAttributes(attributeType).Any(Function(a) a.AttributeNumber = attributeNumber)
    End Function

    Public Sub AddItemAttributes(attributes As IEnumerable(Of ItemAttribute))
        If attributes Is Nothing Then Return
        If ItemAttributes Is Nothing Then ItemAttributes = New List(Of ItemAttribute)
        ItemAttributes.AddRange(attributes)
    End Sub

    Public Sub RemoveScheduledAttribute(stationId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer)
        ItemAttributes?.RemoveAll(Function(a) a.StationId = stationId AndAlso a.AttributeType = attributeType AndAlso a.AttributeNumber = attributeNumber)
    End Sub

    Public Sub RemoveAllScheduledAttributesByType(stationId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum)
        ItemAttributes?.RemoveAll(Function(a) a.StationId = stationId AndAlso a.AttributeType = attributeType)
    End Sub

End Class
