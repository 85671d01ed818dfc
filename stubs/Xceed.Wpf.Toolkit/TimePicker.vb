' Stand-in for the Xceed Extended WPF Toolkit's TimePicker (not served on NuGet): a box showing Value
' in its Format (or FormatString when Custom), read back when it loses the focus, above a list of the
' times of day (PART_TimeListItems, one TimeItem each half hour) that sets the time of Value.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls

Namespace Xceed.Wpf.Toolkit

    Public Class TimePicker
        Inherits Control

        Public Shared ReadOnly ValueProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Value), GetType(DateTime?), GetType(TimePicker),
                New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, Sub(d, e) DirectCast(d, TimePicker).ShowValue()))

        Public Shared ReadOnly FormatProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(Format), GetType(DateTimeFormat), GetType(TimePicker),
                New PropertyMetadata(DateTimeFormat.ShortTime, Sub(d, e) DirectCast(d, TimePicker).ShowTimes()))

        Public Shared ReadOnly FormatStringProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(FormatString), GetType(String), GetType(TimePicker),
                New PropertyMetadata("", Sub(d, e) DirectCast(d, TimePicker).ShowTimes()))

        Private _TextBox As TextBox
        Private _TimeList As ListBox

        Public Sub New()
            ' In this stub the time list is part of the template and always visible. Xceed's
            ' TimePicker shows its list in a drop-down popup instead.
            Dim panel As New FrameworkElementFactory(GetType(DockPanel))
            Dim text As New FrameworkElementFactory(GetType(TextBox), "PART_TextBox")
            text.SetValue(DockPanel.DockProperty, Dock.Top)
            Dim list As New FrameworkElementFactory(GetType(ListBox), "PART_TimeListItems")
            list.SetValue(MaxHeightProperty, 120.0)
            panel.AppendChild(text)
            panel.AppendChild(list)
            Template = New ControlTemplate(GetType(TimePicker)) With {.VisualTree = panel}
        End Sub

        Public Property Value As DateTime?
            Get
                Return CType(GetValue(ValueProperty), DateTime?)
            End Get
            Set(value As DateTime?)
                SetValue(ValueProperty, value)
            End Set
        End Property

        Public Property Format As DateTimeFormat
            Get
                Return CType(GetValue(FormatProperty), DateTimeFormat)
            End Get
            Set(value As DateTimeFormat)
                SetValue(FormatProperty, value)
            End Set
        End Property

        Public Property FormatString As String
            Get
                Return CStr(GetValue(FormatStringProperty))
            End Get
            Set(value As String)
                SetValue(FormatStringProperty, value)
            End Set
        End Property

        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            _TextBox = DirectCast(GetTemplateChild("PART_TextBox"), TextBox)
            _TimeList = DirectCast(GetTemplateChild("PART_TimeListItems"), ListBox)
            AddHandler _TextBox.LostFocus, AddressOf TextBoxLostFocus
            AddHandler _TimeList.SelectionChanged, AddressOf TimeListSelectionChanged
            ShowTimes()
        End Sub

        Private ReadOnly Property DisplayFormat As String
            Get
                Select Case Format
                    Case DateTimeFormat.Custom
                        Return FormatString
                    Case DateTimeFormat.LongTime
                        Return CultureInfo.CurrentCulture.DateTimeFormat.LongTimePattern
                    Case Else
                        Return CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern
                End Select
            End Get
        End Property

        ' The list is filled again only when the format changes, so it keeps its selection otherwise.
        Private Sub ShowTimes()
            If _TimeList Is Nothing Then Return
            ' This stub always lists 48 half-hour steps. Xceed's TimePicker builds its list from
            ' its StartTime, EndTime and TimeInterval properties.
            _TimeList.ItemsSource = Enumerable.Range(0, 48).Select(
                Function(halfHour) New TimeItem(Date.Today.AddMinutes(halfHour * 30).ToString(DisplayFormat), TimeSpan.FromMinutes(halfHour * 30))).ToList()
            ShowValue()
        End Sub

        Private Sub ShowValue()
            If _TextBox IsNot Nothing Then _TextBox.Text = If(Value.HasValue, Value.Value.ToString(DisplayFormat), "")
        End Sub

        Private Sub TextBoxLostFocus(sender As Object, e As RoutedEventArgs)
            Dim typed As Date
            If Date.TryParseExact(_TextBox.Text, DisplayFormat, CultureInfo.CurrentCulture, DateTimeStyles.None, typed) Then
                Value = If(Value, Date.Today).Date + typed.TimeOfDay
            Else
                ShowValue()
            End If
        End Sub

        Private Sub TimeListSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            Dim chosen = TryCast(_TimeList.SelectedItem, TimeItem)
            If chosen IsNot Nothing Then Value = If(Value, Date.Today).Date + chosen.Time
        End Sub

    End Class

End Namespace
