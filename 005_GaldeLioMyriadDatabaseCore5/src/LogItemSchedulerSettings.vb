Imports GaldeLio.MyriadMediaEngineCore5

''' <summary>
''' What the scheduler must choose for a log or clock item: the attributes the item must have
''' (ItemAttributes), those it must not have (PreventedAttributes) and the release years it must
''' fall in (a negative start year asks for the year when the hour is scheduled). Kept as JSON in
''' the log's SchedulerSettings column and in a clock line's settings.
''' </summary>
Public Class LogItemSchedulerSettings

    Public Property ItemAttributes As New List(Of ItemAttribute)
    Public Property PreventedAttributes As New List(Of ItemAttribute)
    Public Property StartYear As Short?
    Public Property EndYear As Short?

    ''' <summary>True when anything is set, so that there is something to store.</summary>
    Public ReadOnly Property HasSettings As Boolean
        Get
            Return ShouldSerializeItemAttributes() OrElse ShouldSerializePreventedAttributes() OrElse StartYear.HasValue OrElse EndYear.HasValue
        End Get
    End Property

    Public Function ShouldSerializeItemAttributes() As Boolean
        Return ItemAttributes IsNot Nothing AndAlso ItemAttributes.Count > 0
    End Function

    Public Function ShouldSerializePreventedAttributes() As Boolean
        Return PreventedAttributes IsNot Nothing AndAlso PreventedAttributes.Count > 0
    End Function

    ''' <summary>The numbers of the required attributes of a type, in order.</summary>
    Public Function GetScheduledAttributes(attributeType As AttributeTypeInfo.AttributesTypeEnum) As List(Of Integer)
        If ItemAttributes Is Nothing Then Return New List(Of Integer)
        Return ItemAttributes.Where(Function(a) a.AttributeType = attributeType).Select(Function(a) a.AttributeNumber).ToList
    End Function

    ''' <summary>The numbers of the prevented attributes of a type, in order.</summary>
    Public Function GetPreventedAttributes(attributeType As AttributeTypeInfo.AttributesTypeEnum) As List(Of Integer)
        If PreventedAttributes Is Nothing Then Return New List(Of Integer)
        Return PreventedAttributes.Where(Function(a) a.AttributeType = attributeType).Select(Function(a) a.AttributeNumber).ToList
    End Function

    ''' <summary>The first required attribute number of a type, 0 when there is none.</summary>
    Public Function GetFirstScheduledAttribute(attributeType As AttributeTypeInfo.AttributesTypeEnum) As Integer
        Return GetScheduledAttributes(attributeType).FirstOrDefault(Function(n) n > 0)
    End Function

    Public Function HasScheduledAttribute(attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer) As Boolean
        Return GetScheduledAttributes(attributeType).Contains(attributeNumber)
    End Function

    Public Sub RemoveScheduledAttribute(stationId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer)
        ItemAttributes?.RemoveAll(Function(a) a.StationId = stationId AndAlso a.AttributeType = attributeType AndAlso a.AttributeNumber = attributeNumber)
    End Sub

    Public Sub RemoveAllScheduledAttributesByType(stationId As Integer, attributeType As AttributeTypeInfo.AttributesTypeEnum)
        ItemAttributes?.RemoveAll(Function(a) a.StationId = stationId AndAlso a.AttributeType = attributeType)
    End Sub

    ''' <summary>Adds the attributes not already required.</summary>
    Public Sub AddItemAttributes(attributes As List(Of ItemAttribute))
        If attributes Is Nothing Then Return
        If ItemAttributes Is Nothing Then ItemAttributes = New List(Of ItemAttribute)
        For Each attribute In attributes
            If Not ItemAttributes.Any(Function(a) a.StationId = attribute.StationId AndAlso a.AttributeType = attribute.AttributeType AndAlso a.AttributeNumber = attribute.AttributeNumber) Then
                ItemAttributes.Add(attribute)
            End If
        Next
    End Sub

End Class
