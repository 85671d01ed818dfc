Imports GaldeLio.MyriadMediaEngineCore5

Namespace Schedule

    ''' <summary>A run of one attribute: its number and how many items in a row (or since) had it.</summary>
    Public Class AdjacentItemAttributeInfo
        Public Property AttributeNumber As Integer
        Public Property Count As Integer
        ''' <summary>The station attribute the entry stands for.</summary>
        Public Property TempInfo As Object

        Public Sub IncrementCount()
            Count += 1
        End Sub
    End Class

    ''' <summary>
    ''' What the scheduler knows of the items before (or after) the one being chosen: the current
    ''' run of each attribute type, how many items ago each attribute last played (-1: not yet) and
    ''' the runs of each tag.
    ''' </summary>
    Public Class AdjacentItemsInfo

        Public ReadOnly Property AttributeInARow As New Dictionary(Of AttributeTypeInfo.AttributesTypeEnum, AdjacentItemAttributeInfo)
        Public ReadOnly Property AttributeSeparation As New Dictionary(Of AttributeTypeInfo.AttributesTypeEnum, Dictionary(Of Integer, AdjacentItemAttributeInfo))
        Public ReadOnly Property TagsInARow As New Dictionary(Of Integer, AdjacentItemAttributeInfo)

        ''' <summary>Records the attribute of the latest item: the same number extends the run, another starts one.</summary>
        Public Sub SetAttributeNumber(attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer)
            Dim run As AdjacentItemAttributeInfo = Nothing
            If Not AttributeInARow.TryGetValue(attributeType, run) Then
                run = New AdjacentItemAttributeInfo
                AttributeInARow.Add(attributeType, run)
            End If
            If attributeNumber > 0 AndAlso run.AttributeNumber = attributeNumber Then
                run.IncrementCount()
            Else
                run.AttributeNumber = attributeNumber
                run.Count = If(attributeNumber > 0, 1, 0)
            End If
        End Sub

        ''' <summary>Records the tags of the latest item: each tag it has extends its run, the others restart at 0.</summary>
        Public Sub SetTagsInARow(tags As List(Of Integer))
            For Each tag In TagsInARow
                If tags IsNot Nothing AndAlso tags.Contains(tag.Key) Then
                    tag.Value.IncrementCount()
                Else
                    tag.Value.Count = 0
                End If
            Next
        End Sub

        ''' <summary>Forgets every run and separation, keeping the attributes known.</summary>
        Public Sub ClearInformation()
            For Each run In AttributeInARow.Values
                run.AttributeNumber = 0
                run.Count = 0
            Next
            For Each separations In AttributeSeparation.Values
                For Each separation In separations.Values
                    separation.Count = -1
                Next
            Next
            For Each tag In TagsInARow.Values
                tag.Count = 0
            Next
        End Sub

    End Class

End Namespace
