' Supplies XAML with an array of members for an enum type, each pairing a value with its
' Description attribute text or, without one, its name. The constructor checks the type once,
' ProvideValue enumerates the values, and GetDescription looks up each value's field attribute.
' The non-negative subclass drops values below zero and does not re-sort what Enum.GetValues
' returns.
Imports System.ComponentModel
Imports System.Windows.Markup

Namespace SmoothStream5
Public Class EnumerationExtension
  Inherits MarkupExtension

  Public Sub New(newEnumType As Type)
    If newEnumType Is Nothing Then Throw New ArgumentNullException(NameOf(newEnumType))
    Me.EnumType = newEnumType
  End Sub

  Public Property EnumType As Type
    Private Set(value As Type)
      If Not _enumType = value Then
        ' A Nullable(Of enum) passes the check through its underlying type, but the nullable type
        ' itself is what gets stored.
        Dim underlyingType As Type = If(Nullable.GetUnderlyingType(value), value)

        If Not underlyingType.IsEnum Then Throw New ArgumentException("Type must be an Enum.")

        _enumType = value
      End If
    End Set
    Get
      Return _enumType
    End Get
  End Property

  Public Overrides Function ProvideValue(serviceProvider As System.IServiceProvider) As Object
    Dim enumValues As IEnumerable(Of Object) = [Enum].GetValues(EnumType).Cast(Of Object)()
    ' Boxed enum values sort through their IComparable implementation, so members come out in
    ' numeric order.
    Return enumValues.OrderBy(Function(enumValue) enumValue).Select(Function(enumValue) New _
      EnumerationMember With {.Value = enumValue, .Description = GetDescription(enumValue)}).ToArray()
  End Function

  Protected Function GetDescription(enumValue As System.Object) As String
    ' Looks up the field whose name is the value's text and returns the first
    ' DescriptionAttribute's text, falling back to that name when there is none.
    Return If(TryCast(EnumType.GetField(enumValue.ToString()).GetCustomAttributes(GetType(DescriptionAttribute), _
      False).FirstOrDefault(), DescriptionAttribute) Is Nothing, enumValue.ToString(),
        DirectCast(TryCast(EnumType.GetField(enumValue.ToString()).GetCustomAttributes(GetType(DescriptionAttribute), _
          False).FirstOrDefault(), DescriptionAttribute), DescriptionAttribute).Description)
  End Function

  Public Class EnumerationMember
    Public Sub New()
    End Sub

    Public Sub New(enumValue As System.Object)
      Me.Value = enumValue
      Me.Description = GetEnumDescription(Me.Value)
    End Sub

    Public Property Description As String
    Public Property Value As Object
  End Class

  Private _enumType As Type
End Class

Public Class EnumerationExtensionNonNegative
  Inherits EnumerationExtension
  Public Sub New(newEnumType As System.Type)
    MyBase.New(newEnumType)
  End Sub

  Public Overrides Function ProvideValue(serviceProvider As System.IServiceProvider) As Object
    Dim enumValues As IEnumerable(Of Object) = [Enum].GetValues(Me.EnumType).Cast(Of Object)()
    ' The boxed value is compared late-bound against zero, so negative members are left out; for
    ' OpenMediaResultsEnum only Ok would remain.
    Return enumValues.Where(Function(enumValue) enumValue >= 0).Select(Function(enumValue) New _
      EnumerationMember With {.Value = enumValue, .Description = GetDescription(enumValue)}).ToArray()
  End Function
End Class
End Namespace
