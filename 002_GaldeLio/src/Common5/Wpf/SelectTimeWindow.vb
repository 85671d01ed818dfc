Imports System.Globalization

Namespace Common5
''' <summary>
''' A dialog asking for a time of day: whole hours, hours and minutes, or hours, minutes and seconds,
''' as its parameters say.
''' </summary>
Public Class SelectTimeWindow
    Inherits Window

    Public Class SelectTimeWindowParams
        Public Enum TimePartsEnum
            ''' <summary>Hours, minutes and seconds</summary>
            Time
            ''' <summary>The time part of a date and time: hours, minutes and seconds</summary>
            DateTime
            HoursAndMinutes
            Hours
        End Enum

        Public Property TimeParts As TimePartsEnum = TimePartsEnum.Time
        ''' <summary>Only an hour can be picked, as with TimeParts Hours</summary>
        Public Property TimeCanOnlySelectHours As Boolean
    End Class

    Private ReadOnly _Hour As New ComboBox With {.Margin = New Thickness(8, 0, 8, 8), .ItemsSource = Enumerable.Range(0, 24).Select(Function(h) $"{h:00}:00").ToList}
    Private ReadOnly _Time As New TextBox With {.Margin = New Thickness(8, 0, 8, 8), .MinWidth = 70}
    Private ReadOnly _HoursOnly As Boolean
    Private ReadOnly _Format As String

    Friend Sub New(prompt As String, title As String, value As TimeSpan, parameters As SelectTimeWindowParams)
        Me.Title = title
        parameters = If(parameters, New SelectTimeWindowParams)
        _HoursOnly = parameters.TimeCanOnlySelectHours OrElse parameters.TimeParts = SelectTimeWindowParams.TimePartsEnum.Hours
        _Format = If(parameters.TimeParts = SelectTimeWindowParams.TimePartsEnum.HoursAndMinutes, "hh\:mm", "hh\:mm\:ss")
        _Hour.SelectedIndex = Math.Max(0, value.Hours)
        _Time.Text = value.ToString(_Format, CultureInfo.InvariantCulture)
        Content = SelectDateTimeWindow.DialogLayout(Me, prompt, {If(_HoursOnly, CType(_Hour, UIElement), _Time)}, Function() Me.Value.HasValue)
    End Sub

    ''' <summary>The time entered, or Nothing while it cannot be read or is not a time of day</summary>
    Private ReadOnly Property Value As TimeSpan?
        Get
            If _HoursOnly Then Return TimeSpan.FromHours(Math.Max(_Hour.SelectedIndex, 0))
            Dim time As TimeSpan
            If Not TimeSpan.TryParseExact(_Time.Text.Trim, _Format, CultureInfo.InvariantCulture, time) OrElse time >= TimeSpan.FromDays(1) Then Return Nothing
            Return time
        End Get
    End Property

    ''' <summary>Asks for a time of day starting from value; True (with value set) when OK was chosen.</summary>
    Public Overloads Shared Function Show(owner As Object, ByRef value As TimeSpan, prompt As String, title As String, parameters As SelectTimeWindowParams) As Boolean
        Dim dialog As New SelectTimeWindow(prompt, title, value, parameters)
        If Not SelectDateTimeWindow.ShowOwned(dialog, owner) Then Return False
        value = dialog.Value.Value
        Return True
    End Function
End Class
End Namespace
