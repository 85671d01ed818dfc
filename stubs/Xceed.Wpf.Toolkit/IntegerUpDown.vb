' Stand-in for Xceed.Wpf.Toolkit.IntegerUpDown (Xceed Extended WPF Toolkit): a text box holding a
' whole number, or nothing, between Minimum and Maximum, set by typing or with the Up and Down keys.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Xceed.Wpf.Toolkit

    Public Class IntegerUpDown
        Inherits TextBox

        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register(
            "Value", GetType(Integer?), GetType(IntegerUpDown),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnValuePropertyChanged, AddressOf CoerceValueProperty))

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

        Public Property Value As Integer?
            Get
                Return CType(GetValue(ValueProperty), Integer?)
            End Get
            Set(value As Integer?)
                SetValue(ValueProperty, value)
            End Set
        End Property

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

        Private Shared Function CoerceValueProperty(d As DependencyObject, baseValue As Object) As Object
            If baseValue Is Nothing Then Return Nothing
            Dim box = DirectCast(d, IntegerUpDown)
            Return Math.Max(box.Minimum, Math.Min(box.Maximum, CInt(baseValue)))
        End Function

        Private Shared Sub OnValuePropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim box = DirectCast(d, IntegerUpDown)
            Dim text As String = If(e.NewValue Is Nothing, "", e.NewValue.ToString())
            If box.Text <> text Then box.Text = text
            box.RaiseEvent(New RoutedPropertyChangedEventArgs(Of Object)(e.OldValue, e.NewValue, ValueChangedEvent))
        End Sub

        Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
            MyBase.OnTextChanged(e)
            Dim number As Integer
            If String.IsNullOrWhiteSpace(Text) Then
                Value = Nothing
            ElseIf Integer.TryParse(Text, number) Then
                Value = number
            End If
        End Sub

        Protected Overrides Sub OnPreviewKeyDown(e As KeyEventArgs)
            If e.Key = Key.Up OrElse e.Key = Key.Down Then
                Value = If(Value, 0) + If(e.Key = Key.Up, 1, -1)
                e.Handled = True
            End If
            MyBase.OnPreviewKeyDown(e)
        End Sub

    End Class

End Namespace
