Option Explicit On
Option Infer On

Imports System.Windows.Markup
Imports System.Reflection
Imports System.ComponentModel

''' <summary>
''' Markup extension that hands XAML an array of EnumerationMember entries, one per enum value, each
''' paired with its DescriptionAttribute text or its name.
''' </summary>
Public Class EnumerationExtension
    Inherits MarkupExtension

    Private _enumType As Type
    Sub New(ByVal newEnumType As Type)
        If newEnumType Is Nothing Then
            Throw New ArgumentNullException("newEnumType")
        End If

        Me.EnumType = newEnumType
    End Sub

    Public Property EnumType() As Type
        Get
            Return _enumType
        End Get
        Private Set(ByVal value As Type)
            ' A Nullable enum type is unwrapped first, so MyEnum and Nullable(Of MyEnum) are both
            ' accepted and the underlying enum is stored; any other type throws.
            If Not _enumType = value Then
                Dim enumType__1 = If(Nullable.GetUnderlyingType(value), value)

                If Not enumType__1.IsEnum Then
                    Throw New ArgumentException("Type must be an Enum.")
                End If

                _enumType = enumType__1
            End If
        End Set
    End Property

    Public Overrides Function ProvideValue(ByVal serviceProvider As IServiceProvider) As Object
        Dim enumValues = [Enum].GetValues(EnumType).Cast(Of Object)()
        ' Boxed enum values sort through their IComparable implementation, that is by underlying
        ' value, so members -1, 0 and 2 come out in that order.
        Return enumValues.OrderBy(Function(enumValue) enumValue).[Select](Function(enumValue) New EnumerationMember() With { _
            .Value = enumValue, _
            .Description = GetDescription(enumValue) _
        }).ToArray()
    End Function

    Protected Function GetDescription(ByVal enumValue As Object) As String
        ' Finds the enum field named by the value's ToString text and reads its
        ' DescriptionAttribute; without one the member name itself is returned.
        Dim attribute = TryCast(Me.EnumType.GetField(enumValue.ToString()).GetCustomAttributes(GetType(DescriptionAttribute), False).FirstOrDefault(), DescriptionAttribute)
        If attribute Is Nothing Then
            Return enumValue.ToString()
        End If
        Return attribute.Description
    End Function

    Public Class EnumerationMember
        Public Property Description() As String
            Get
                Return m_Description
            End Get
            Set(ByVal value As String)
                m_Description = value
            End Set
        End Property
        Private m_Description As String
        Public Property Value() As Object
            Get
                Return m_Value
            End Get
            Set(ByVal value As Object)
                m_Value = value
            End Set
        End Property
        Private m_Value As Object

        ''' <summary>
        ''' This constructor takes its description from EnumFunctions.GetEnumDescription, whereas
        ''' ProvideValue uses the parameterless constructor plus GetDescription.
        ''' </summary>
        Public Sub New(ByVal enumValue As Object)
            Me.Value = enumValue
            Me.Description = EnumFunctions.GetEnumDescription(DirectCast(Me.Value, [Enum]))
        End Sub
        Public Sub New()
        End Sub
    End Class

End Class

Public Class EnumerationExtensionNonNegative
    Inherits EnumerationExtension

    Sub New(ByVal newEnumType As Type)
        MyBase.New(newEnumType)
    End Sub

    Public Overrides Function ProvideValue(ByVal serviceProvider As IServiceProvider) As Object
        Dim enumValues = [Enum].GetValues(EnumType).Cast(Of Object)()
        ' Option Strict is off in this file, so the comparison with 0 is late-bound on the boxed
        ' value; only members of 0 or more are kept, and the result keeps Enum.GetValues order
        ' instead of being re-sorted.
        Return enumValues.Where(Function(enumValue) enumValue >= 0).[Select](Function(enumValue) New EnumerationMember() With { _
            .Value = enumValue, _
            .Description = GetDescription(enumValue) _
        }).ToArray()

    End Function
End Class
