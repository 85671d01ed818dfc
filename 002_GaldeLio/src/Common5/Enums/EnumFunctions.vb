Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Common5
''' <summary>
''' Enum helpers: the text to show for a member (its Description attribute) and the extra
''' information members carry in the attributes below.
''' </summary>
Public Module EnumFunctions

    ''' <summary>The place of a member in lists shown to the user (EnumComboItem sorts by it).</summary>
    <AttributeUsage(AttributeTargets.Field)>
    Public Class EnumOrderAttribute
        Inherits Attribute
        Public Property Order As Integer
    End Class

    ''' <summary>The type of the value that goes with a member (e.g. a permission that holds a String).</summary>
    <AttributeUsage(AttributeTargets.Field)>
    Public Class EnumValueTypeAttribute
        Inherits Attribute
        Public Sub New(valueType As Type)
            Me.ValueType = valueType
        End Sub
        Public ReadOnly Property ValueType As Type
    End Class

    Private Function GetMemberAttribute(Of T As Attribute)(value As [Enum]) As T
        If value Is Nothing Then Return Nothing
        Return value.GetType().GetField(value.ToString())?.GetCustomAttribute(Of T)()
    End Function

    ''' <summary>The Description attribute of an enum member, or its name when it has none.</summary>
    Public Function GetEnumDescription(value As [Enum]) As String
        If value Is Nothing Then Return ""
        Return If(GetMemberAttribute(Of DescriptionAttribute)(value)?.Description, value.ToString())
    End Function

    <Extension>
    Public Function EnumDescription(value As [Enum]) As String
        Return GetEnumDescription(value)
    End Function

    ''' <summary>The EnumOrder of a member, or its numeric value when it has none.</summary>
    Public Function GetEnumOrder(value As [Enum]) As Long
        Dim attribute = GetMemberAttribute(Of EnumOrderAttribute)(value)
        Return If(attribute Is Nothing, Convert.ToInt64(value), attribute.Order)
    End Function

    ''' <summary>The type named by the member's EnumValueType attribute, or Nothing.</summary>
    <Extension>
    Public Function EnumValueType(value As [Enum]) As Type
        Return GetMemberAttribute(Of EnumValueTypeAttribute)(value)?.ValueType
    End Function

End Module

''' <summary>An enum member for a combo box: shows its description and sorts by its EnumOrder.</summary>
Public Class EnumComboItem
    Implements IComparable

    Public Sub New(enumValue As [Enum])
        Me.EnumValue = enumValue
    End Sub

    Public ReadOnly Property EnumValue As [Enum]

    Public ReadOnly Property Description As String
        Get
            Return GetEnumDescription(EnumValue)
        End Get
    End Property

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim other = TryCast(obj, EnumComboItem)
        If other Is Nothing Then Return 1
        Return GetEnumOrder(EnumValue).CompareTo(GetEnumOrder(other.EnumValue))
    End Function

    Public Overrides Function ToString() As String
        Return Description
    End Function
End Class
End Namespace
