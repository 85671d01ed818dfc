' Stand-in for Xceed.Wpf.Toolkit.IntegerUpDown (Xceed Extended WPF Toolkit): a text box holding a
' whole number, or nothing, between Minimum and Maximum, set by typing or with the Up and Down keys.
' Its Value is UpDownBase(Of Integer?)'s, as in the toolkit.
Imports System.Windows
Imports System.Windows.Input
Imports Xceed.Wpf.Toolkit.Primitives

Namespace Xceed.Wpf.Toolkit

    Public Class IntegerUpDown
        Inherits UpDownBase(Of Integer?)

        Public Shared ReadOnly MinimumProperty As DependencyProperty = DependencyProperty.Register(
            "Minimum", GetType(Integer), GetType(IntegerUpDown), New PropertyMetadata(Integer.MinValue))

        Public Shared ReadOnly MaximumProperty As DependencyProperty = DependencyProperty.Register(
            "Maximum", GetType(Integer), GetType(IntegerUpDown), New PropertyMetadata(Integer.MaxValue))

        Public Shared ReadOnly ValueChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent(
            "ValueChanged", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Object)), GetType(IntegerUpDown))

        Public Custom Event ValueChanged As RoutedPropertyChangedEventHandler(Of Object)
            AddHandler(value As RoutedPropertyChangedEventHandler(Of Object))
                [AddHandler](ValueChangedEvent, value)
            End AddHandler
            RemoveHandler(value As RoutedPropertyChangedEventHandler(Of Object))
                [RemoveHandler](ValueChangedEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
                [RaiseEvent](e)
            End RaiseEvent
        End Event

        Public Property Minimum As Integer
            Get
                Return CInt(GetValue(MinimumProperty))
            End Get
            Set(value As Integer)
                SetValue(MinimumProperty, value)
            End Set
        End Property

        Public Property Maximum As Integer
            Get
                Return CInt(GetValue(MaximumProperty))
            End Get
            Set(value As Integer)
                SetValue(MaximumProperty, value)
            End Set
        End Property

        Protected Overrides Function CoerceValue(value As Integer?) As Integer?
            If Not value.HasValue Then Return value
            Return Math.Max(Minimum, Math.Min(Maximum, value.Value))
        End Function

        Protected Overrides Sub OnValueChanged(oldValue As Integer?, newValue As Integer?)
            [RaiseEvent](New RoutedPropertyChangedEventArgs(Of Object)(oldValue, newValue, ValueChangedEvent))
        End Sub

        Protected Overrides Sub OnPreviewKeyDown(e As KeyEventArgs)
            If e.Key = Key.Up OrElse e.Key = Key.Down Then
                ' The value always steps by 1, since this stub has no Increment property as the
                ' toolkit does. An empty value counts as 0, so Up gives 1 and Down gives -1.
                Value = If(Value, 0) + If(e.Key = Key.Up, 1, -1)
                e.Handled = True
            End If
            MyBase.OnPreviewKeyDown(e)
        End Sub

    End Class

End Namespace
