' Stand-in for the Xceed Extended WPF Toolkit's UpDownBase(Of T): a text box whose text is kept in
' step with a typed, bindable Value (Nothing while the text is empty or does not parse).
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Namespace Xceed.Wpf.Toolkit.Primitives

    Public MustInherit Class UpDownBase(Of T)
        Inherits TextBox

        Public Shared ReadOnly ValueProperty As DependencyProperty =
            DependencyProperty.Register("Value", GetType(T), GetType(UpDownBase(Of T)),
                                        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                                                      AddressOf OnValuePropertyChanged, AddressOf OnCoerceValue))

        Private _SyncingText As Boolean

        Public Property Value As T
            Get
                Return CType(GetValue(ValueProperty), T)
            End Get
            Set(value As T)
                SetValue(ValueProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Keeps a value inside the control's limits; the base keeps any value.
        ''' </summary>
        Protected Overridable Function CoerceValue(value As T) As T
            Return value
        End Function

        Private Shared Function OnCoerceValue(d As DependencyObject, baseValue As Object) As Object
            Return CType(d, UpDownBase(Of T)).CoerceValue(CType(baseValue, T))
        End Function

        ''' <summary>
        ''' Called after Value has changed.
        ''' </summary>
        Protected Overridable Sub OnValueChanged(oldValue As T, newValue As T)
        End Sub

        Private Shared Sub OnValuePropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim control = CType(d, UpDownBase(Of T))
            control.OnValueChanged(CType(e.OldValue, T), CType(e.NewValue, T))
            If control._SyncingText Then Return
            control._SyncingText = True
            control.Text = If(e.NewValue Is Nothing, "", Convert.ToString(e.NewValue, Globalization.CultureInfo.CurrentCulture))
            control._SyncingText = False
        End Sub

        Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
            MyBase.OnTextChanged(e)
            If _SyncingText Then Return
            _SyncingText = True
            Try
                Dim valueType As Type = If(Nullable.GetUnderlyingType(GetType(T)), GetType(T))
                If String.IsNullOrWhiteSpace(Text) Then
                    SetCurrentValue(ValueProperty, Nothing)
                Else
                    SetCurrentValue(ValueProperty, TypeDescriptor.GetConverter(valueType).ConvertFromString(Nothing, Globalization.CultureInfo.CurrentCulture, Text.Trim))
                End If
            Catch ex As Exception
                ' Text that does not parse leaves the last good value in place.
            Finally
                _SyncingText = False
            End Try
        End Sub

    End Class

End Namespace
