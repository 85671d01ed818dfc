Imports DevComponents.WpfRibbon

''' <summary>
''' Sets up the tiles' ribbons the same way when they load.
''' </summary>
Public Module DevCompRibbon

    ''' <summary>
    ''' Gives a ribbon the tiles' ribbon style (StandardRibbonStyle, when the application has it and
    ''' the ribbon has no style of its own) and, when asked, selects its first tab if none is selected.
    ''' </summary>
    Public Sub SetupRibbon(ribbon As Ribbon, selectFirstTab As Boolean)
        If ribbon Is Nothing Then Return
        If ribbon.Style Is Nothing Then
            Dim standardStyle = TryCast(ribbon.TryFindResource("StandardRibbonStyle"), Style)
            If standardStyle IsNot Nothing AndAlso standardStyle.TargetType.IsAssignableFrom(ribbon.GetType()) Then ribbon.Style = standardStyle
        End If
        If selectFirstTab AndAlso ribbon.SelectedIndex < 0 AndAlso ribbon.Items.Count > 0 Then ribbon.SelectedIndex = 0
    End Sub

End Module
