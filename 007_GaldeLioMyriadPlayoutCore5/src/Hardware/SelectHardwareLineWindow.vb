Imports GaldeLio.HardwareServiceCore5

Namespace Hardware

''' <summary>
''' Dialog that picks a line of the connected hardware devices, of the type a log item needs, and
''' the state to set it to. The choice is written back to the parameters when OK is pressed.
''' </summary>
Public Class SelectHardwareLineWindow
    Inherits Window

    ''' <summary>
    ''' The line picked (device index and 1-based line index) and its state
    ''' </summary>
    Public Class HardwareLineParams
        ''' <summary>
        ''' Lines are filtered by this as flags, and it defaults to Output.
        ''' </summary>
        Public Property RequiredLineType As HardwareLineTypeEnum = HardwareLineTypeEnum.Output
        Public Property DeviceConnectionIndex As Integer
        ''' <summary>
        ''' Compared with Line.LineIndex of the device lines to preselect the saved line.
        ''' </summary>
        Public Property LineIndex As Integer
        ''' <summary>
        ''' Preselects the state list; a value not among the four offered states falls back to On.
        ''' </summary>
        Public Property LineState As HardwareLineStateEnum = HardwareLineStateEnum.On
    End Class

    ''' <summary>
    ''' A line offered in the list
    ''' </summary>
    Private Class LineChoice
        Public Property DeviceConnectionIndex As Integer
        Public Property Line As Line
        Public Property DeviceDescription As String

        Public Overrides Function ToString() As String
            Return $"{DeviceDescription}: {Line.DisplayIndex}"
        End Function
    End Class

    ''' <summary>
    ''' Written only when OK succeeds. Cancel or closing the window leaves the caller's object as it
    ''' was.
    ''' </summary>
    Private ReadOnly _Params As HardwareLineParams
    Private ReadOnly _LinesComboBox As New ComboBox With {.Margin = New Thickness(10), .MinWidth = 260}
    Private ReadOnly _StateComboBox As New ComboBox With {.Margin = New Thickness(10)}

    Public Sub New(hardwareManager As HardwareManagerBase, params As HardwareLineParams)
        _Params = params
        Title = "Select Hardware Line"
        SizeToContent = SizeToContent.WidthAndHeight
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ResizeMode = ResizeMode.NoResize

        Dim choices As New List(Of LineChoice)
        ' A device whose DeviceConfiguration has not been read, which
        ' HardwareManager.ConnectDevices does on connecting, offers no lines.
        For Each pair In hardwareManager.DeviceConnections
            Dim device As HardwareManagerBase.DeviceConnection = pair.Value
            If device.DeviceConfiguration Is Nothing Then Continue For
            For Each deviceLine As Line In device.DeviceConfiguration.Lines
                ' A line is offered when its LineType shares any bit with RequiredLineType, not
                ' only when the two are equal.
                If (deviceLine.LineType And params.RequiredLineType) = 0 Then Continue For
                choices.Add(New LineChoice With {.DeviceConnectionIndex = pair.Key, .Line = deviceLine, .DeviceDescription = device.Description})
            Next
        Next
        _LinesComboBox.ItemsSource = choices
        ' If the saved device index and line index no longer match any choice, SelectedItem
        ' becomes Nothing. The next line then picks the first choice, so OK may store a different
        ' line than before.
        _LinesComboBox.SelectedItem = choices.FirstOrDefault(Function(c) c.DeviceConnectionIndex = params.DeviceConnectionIndex AndAlso c.Line.LineIndex = params.LineIndex)
        If _LinesComboBox.SelectedIndex < 0 AndAlso choices.Count > 0 Then _LinesComboBox.SelectedIndex = 0

        ' SelectedItem matches the boxed enum by value. A saved state not in this array leaves the
        ' index at -1, and the next line falls back to On.
        _StateComboBox.ItemsSource = {HardwareLineStateEnum.On, HardwareLineStateEnum.Off, HardwareLineStateEnum.Pulse, HardwareLineStateEnum.Flash}
        _StateComboBox.SelectedItem = params.LineState
        If _StateComboBox.SelectedIndex < 0 Then _StateComboBox.SelectedIndex = 0

        ' IsDefault makes Enter press OK. IsCancel makes Esc and Cancel close the dialog with
        ' DialogResult False, with no handler needed.
        Dim okButton As New Button With {.Content = "OK", .IsDefault = True, .Width = 70, .Margin = New Thickness(5)}
        Dim cancelButton As New Button With {.Content = "Cancel", .IsCancel = True, .Width = 70, .Margin = New Thickness(5)}
        AddHandler okButton.Click, AddressOf OkButton_Click

        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        buttons.Children.Add(okButton)
        buttons.Children.Add(cancelButton)
        Dim panel As New StackPanel With {.Margin = New Thickness(5)}
        panel.Children.Add(New TextBlock With {.Text = "Line:", .Margin = New Thickness(10, 10, 10, 0)})
        panel.Children.Add(_LinesComboBox)
        panel.Children.Add(New TextBlock With {.Text = "Set the line to:", .Margin = New Thickness(10, 10, 10, 0)})
        panel.Children.Add(_StateComboBox)
        panel.Children.Add(buttons)
        Content = panel
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs)
        Dim choice = TryCast(_LinesComboBox.SelectedItem, LineChoice)
        ' This happens only when the list is empty, because the constructor otherwise selects the
        ' first choice. The window stays open.
        If choice Is Nothing Then
            MessageBox.Show("There is no line to select: no hardware device with a suitable line is connected", Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        _Params.DeviceConnectionIndex = choice.DeviceConnectionIndex
        _Params.LineIndex = choice.Line.LineIndex
        _Params.LineState = CType(_StateComboBox.SelectedItem, HardwareLineStateEnum)
        ' Setting DialogResult closes a window shown with ShowDialog, and ShowDialog returns True
        ' to the caller.
        DialogResult = True
    End Sub

End Class

End Namespace
