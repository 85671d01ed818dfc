Public Class AttributeTypeInfo

    ''' <summary>
    ''' No member has the value 0, so a default-constructed instance holds a type that matches
    ''' no named member.
    ''' </summary>
    Public Enum AttributesTypeEnum
        Category = 1
        Type = 2
        Gender = 3
        Era = 4
        Tag = 99
    End Enum

    Public Property AttributeType As AttributesTypeEnum
    Public Property Description As String

    Public Sub New()

    End Sub

    Public Sub New(ByVal type As AttributesTypeEnum, ByVal description As String)
        Me.AttributeType = type
        Me.Description = description
    End Sub

End Class
