' Supplies WPF binding converters for integer negation in both directions and for turning empty
' input back into Nothing. It also has a base class and a type test that map a condition to
' configurable Visibility values. TypeToVisibilityConverter takes the type to test from the
' ConverterParameter and checks whether the bound value is an instance of it.
' SetVisibilityWhenTrue can invert that mapping.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Markup

Public Class NegateIntegerConverter
    Implements IValueConverter


    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) _
        As Object Implements IValueConverter.Convert
        Try
            ' Negation is its own inverse, so both directions share this code. CInt accepts
            ' strings and rounds halves to even, so "7" gives -7 and 2.5 gives -2. Nothing gives
            ' 0, and unconvertible input or Integer.MinValue, whose negation overflows, returns 0.
            Return 0 - CInt(value)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) _
        As Object Implements IValueConverter.ConvertBack
        Try
            Return 0 - CInt(value)
        Catch ex As Exception
            Return 0
        End Try
    End Function
End Class

Public Class NullableValueConverter
  Implements IValueConverter

  Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
    Return value
  End Function

  Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
    ' Empty text, such as a cleared text box, goes back as Nothing so a Nullable source property
    ' receives null.
    If value Is Nothing OrElse String.IsNullOrEmpty(value.ToString()) Then Return Nothing
    Return value
  End Function
End Class

#Region "Visibility Converters"
''' <summary>
''' Holds the two Visibility results and the flag that decides which one a true condition maps to;
''' it does not implement IValueConverter itself.
''' </summary>
Public MustInherit Class VisibiltyConverterBase
  Protected _Visibility As Visibility = Visibility.Visible
  Protected _InVisibility As Visibility = Visibility.Collapsed
  Protected _SetVisibilityWhenTrue As Boolean = True

  '''<Summary>Visibility used to set the 'True' condition (default = Visibility.Visible)</Summary>
  Public Property Visibility As Visibility
    Get
      Return _Visibility
    End Get
    Set(value As Visibility)
      _Visibility = value
    End Set
  End Property
  '''<Summary>Visibility used to set the 'False' condition (default = Visibility.Collapsed)</Summary>
  Public Property InVisibility As Visibility
    Get
      Return _InVisibility
    End Get
    Set(value As Visibility)
      _InVisibility = value
    End Set
  End Property
  '''<Summary>Controls whether the 'True' condition sets the value of the 'Visibility' property (default of true)</Summary>
  Public Property SetVisibilityWhenTrue As Boolean
    Get
      Return _SetVisibilityWhenTrue
    End Get
    Set(value As Boolean)
      _SetVisibilityWhenTrue = value
    End Set
  End Property
End Class
 
Public Class TypeToVisibilityConverter : Inherits VisibiltyConverterBase : Implements IValueConverter

  Public Overridable Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
    Dim targetTypeParam As Type = TryCast(parameter, Type) '<-- The converter parameter holds the 'Type' we want to check for
    ' UnsetValue makes the binding use its FallbackValue or the target's default.
    If targetTypeParam Is Nothing OrElse value Is Nothing Then Return DependencyProperty.UnsetValue
    ' E.g. with parameter Control and a Button value, flag True gives Visibility and flag False
    ' gives InVisibility; a non-matching value gives the reverse.
    Return If(targetTypeParam.IsAssignableFrom(value.GetType) = _SetVisibilityWhenTrue, _Visibility, _InVisibility)
  End Function

  Public Overridable Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
    ' One-way only: DoNothing leaves the source untouched.
    Return Binding.DoNothing
  End Function

End Class
#End Region
