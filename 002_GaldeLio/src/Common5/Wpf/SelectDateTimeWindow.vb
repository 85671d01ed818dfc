Imports System.Globalization

Namespace Common5
''' <summary>
''' A dialog asking for a date and a time of day: a whole hour only, or hours and minutes with or
''' without seconds, as its parameters say.
''' </summary>
Public Class SelectDateTimeWindow
    Inherits Window

    Public Class SelectDateTimeWindowParams
        ''' <summary>Only an hour can be picked; minutes and seconds are 0.</summary>
        Public Property TimeCanOnlySelectHours As Boolean
        Public Property ShowSeconds As Boolean = True
    End Class

    ''' <summary>A date picker beside an hour list or a time box: one date and time of day.</summary>
    Friend Class DateTimeEntry
        Inherits StackPanel

        Private ReadOnly _Date As New DatePicker With {.Margin = New Thickness(8, 0, 4, 8), .MinWidth = 120}
        Private ReadOnly _Hour As New ComboBox With {.Margin = New Thickness(4, 0, 8, 8), .ItemsSource = Enumerable.Range(0, 24).Select(Function(h) $"{h:00}:00").ToList}
        Private ReadOnly _Time As New TextBox With {.Margin = New Thickness(4, 0, 8, 8), .MinWidth = 70, .VerticalContentAlignment = VerticalAlignment.Center}
        Private ReadOnly _Parameters As SelectDateTimeWindowParams
        Private ReadOnly _Kind As DateTimeKind

        Public Sub New(value As Date, parameters As SelectDateTimeWindowParams)
            Orientation = System.Windows.Controls.Orientation.Horizontal
            _Parameters = If(parameters, New SelectDateTimeWindowParams)
            _Kind = value.Kind
            _Date.SelectedDate = value.Date
            _Hour.SelectedIndex = value.Hour
            _Time.Text = value.ToString(TimeFormat, CultureInfo.InvariantCulture)
            Children.Add(_Date)
            Children.Add(If(_Parameters.TimeCanOnlySelectHours, CType(_Hour, UIElement), _Time))
        End Sub

        Private ReadOnly Property TimeFormat As String
            Get
                Return If(_Parameters.ShowSeconds, "HH:mm:ss", "HH:mm")
            End Get
        End Property

        ''' <summary>The date and time entered, or Nothing while the date is empty or the time cannot be read.</summary>
        Public ReadOnly Property Value As Date?
            Get
                If _Date.SelectedDate Is Nothing Then Return Nothing
                Dim timeOfDay As TimeSpan
                If _Parameters.TimeCanOnlySelectHours Then
                    timeOfDay = TimeSpan.FromHours(Math.Max(_Hour.SelectedIndex, 0))
                Else
                    Dim time As Date
                    If Not Date.TryParseExact(_Time.Text.Trim, TimeFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, time) Then Return Nothing
                    timeOfDay = time.TimeOfDay
                End If
                Return Date.SpecifyKind(_Date.SelectedDate.Value.Date.Add(timeOfDay), _Kind)
            End Get
        End Property
    End Class

    Private ReadOnly _Entry As DateTimeEntry

    Friend Sub New(prompt As String, title As String, value As Date, parameters As SelectDateTimeWindowParams)
        Me.Title = title
        _Entry = New DateTimeEntry(value, parameters)
        Content = DialogLayout(Me, prompt, {_Entry}, Function() _Entry.Value.HasValue)
    End Sub

    ''' <summary>The prompt, the entry rows and OK/Cancel; OK closes the dialog only while isValid.</summary>
    Friend Shared Function DialogLayout(dialog As Window, prompt As String, entries As IEnumerable(Of UIElement), isValid As Func(Of Boolean)) As UIElement
        dialog.SizeToContent = SizeToContent.WidthAndHeight
        dialog.ResizeMode = ResizeMode.NoResize
        dialog.ShowInTaskbar = False
        Dim okButton As New Button With {.Content = "OK", .IsDefault = True, .MinWidth = 75, .Margin = New Thickness(4)}
        Dim cancelButton As New Button With {.Content = "Cancel", .IsCancel = True, .MinWidth = 75, .Margin = New Thickness(4)}
        AddHandler okButton.Click, Sub()
                                       If isValid() Then dialog.DialogResult = True Else System.Media.SystemSounds.Beep.Play()
                                   End Sub
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(4)}
        buttons.Children.Add(okButton)
        buttons.Children.Add(cancelButton)
        Dim layout As New StackPanel
        layout.Children.Add(New TextBlock With {.Text = prompt, .Margin = New Thickness(8), .TextWrapping = TextWrapping.Wrap, .MaxWidth = 400})
        For Each entry In entries
            layout.Children.Add(entry)
        Next
        layout.Children.Add(buttons)
        Return layout
    End Function

    ''' <summary>Shows dialog owned by owner's window (centred on screen without one); True when OK was chosen.</summary>
    Friend Shared Function ShowOwned(dialog As Window, owner As Object) As Boolean
        Dim ownerWindow = If(TryCast(owner, Window), If(TypeOf owner Is DependencyObject, Window.GetWindow(DirectCast(owner, DependencyObject)), Nothing))
        If ownerWindow IsNot Nothing Then
            dialog.Owner = ownerWindow
            dialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
        Else
            dialog.WindowStartupLocation = WindowStartupLocation.CenterScreen
        End If
        Return dialog.ShowDialog() = True
    End Function

    Public Overloads Shared Function Show(ByRef value As Date, prompt As String, title As String, parameters As SelectDateTimeWindowParams) As Boolean
        Return Show(Nothing, value, prompt, title, parameters)
    End Function

    ''' <summary>Asks for a date and time starting from value; True (with value set) when OK was chosen.</summary>
    Public Overloads Shared Function Show(owner As Object, ByRef value As Date, prompt As String, title As String, parameters As SelectDateTimeWindowParams) As Boolean
        Dim dialog As New SelectDateTimeWindow(prompt, title, value, parameters)
        If Not ShowOwned(dialog, owner) Then Return False
        value = dialog._Entry.Value.Value
        Return True
    End Function
End Class

''' <summary>A dialog asking for a start and an end date and time; the end may not be before the start.</summary>
Public Class SelectDateTimeRangeWindow
    Inherits Window

    Private ReadOnly _Start As SelectDateTimeWindow.DateTimeEntry
    Private ReadOnly _End As SelectDateTimeWindow.DateTimeEntry

    Friend Sub New(prompt As String, title As String, startValue As Date, endValue As Date, parameters As SelectDateTimeWindow.SelectDateTimeWindowParams)
        Me.Title = title
        _Start = New SelectDateTimeWindow.DateTimeEntry(startValue, parameters)
        _End = New SelectDateTimeWindow.DateTimeEntry(endValue, parameters)
        Content = SelectDateTimeWindow.DialogLayout(Me, prompt, New UIElement() {New TextBlock With {.Text = "From", .Margin = New Thickness(8, 0, 8, 2)}, _Start,
                                                                 New TextBlock With {.Text = "To", .Margin = New Thickness(8, 0, 8, 2)}, _End},
                                                    Function() _Start.Value.HasValue AndAlso _End.Value.HasValue AndAlso _End.Value.Value >= _Start.Value.Value)
    End Sub

    ''' <summary>Asks for a range starting from startValue and endValue; True (with both set) when OK was chosen.</summary>
    Public Overloads Shared Function Show(owner As Object, ByRef startValue As Date, ByRef endValue As Date, prompt As String, title As String,
                                          parameters As SelectDateTimeWindow.SelectDateTimeWindowParams) As Boolean
        Dim dialog As New SelectDateTimeRangeWindow(prompt, title, startValue, endValue, parameters)
        If Not SelectDateTimeWindow.ShowOwned(dialog, owner) Then Return False
        startValue = dialog._Start.Value.Value
        endValue = dialog._End.Value.Value
        Return True
    End Function
End Class
End Namespace
