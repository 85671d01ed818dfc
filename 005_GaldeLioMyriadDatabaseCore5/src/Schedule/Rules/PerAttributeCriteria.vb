Namespace Schedule.Rules

    ''' <summary>
    ''' How one attribute (a category, type, gender, era or tag number) may be scheduled: its share
    ''' of the hour (Weighting), how many may play in a row, how many items of the type must pass
    ''' before it plays again (Separation) and which attributes it may not follow.
    ''' </summary>
    Public Class PerAttributeCriteria

        Public Sub New()
        End Sub

        ''' <summary>Criteria taking a clock's weighting for the category.</summary>
        Public Sub New(weighting As AttributeWeighting)
            If weighting IsNot Nothing Then
                AttributeNumber = weighting.ItemCategory
                Me.Weighting = weighting.Weighting
            End If
        End Sub

        Public Property AttributeNumber As Integer
        Public Property Weighting As Integer
        Public ReadOnly Property MaxAllowedWeighting As Integer = 100
        ''' <summary>0 means no minimum.</summary>
        Public Property MinInRow As Integer
        ''' <summary>0 means no maximum.</summary>
        Public Property MaxInRow As Integer
        ''' <summary>Items of the same type that must pass before the attribute plays again; below 0 none.</summary>
        Public Property Separation As Integer
        ''' <summary>Percentage of the category's items searched for one that passes the rules; 0 searches them all.</summary>
        Public Property SearchDepth As Integer
        Public Property AttributeIsAllowed As Boolean
        ''' <summary>Attribute numbers that this attribute may not follow.</summary>
        Public Property PreventFollowBy As New List(Of Integer)
        ''' <summary>Set together with <see cref="AttributesLevel"/> when the attribute is chosen by order and level rather than by weighting.</summary>
        Public Property AttributesOrder As Boolean
        Public Property AttributesLevel As Boolean
        ''' <summary>Whether items at the default or an unrelated level may be chosen from this attribute.</summary>
        Public Property DefaultOrUnrelatedLevels As New LevelsCriteria

        Public Class LevelsCriteria
            Public Property CanInclude As Boolean = True
        End Class

    End Class

End Namespace
