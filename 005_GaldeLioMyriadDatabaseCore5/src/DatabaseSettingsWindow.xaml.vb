Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Splits

''' <summary>
''' Edits the settings of a database, read afresh, and (when asked) the titles of its split group
''' ranges. OK writes them all and closes with True; a failed write is shown and the window stays.
''' </summary>
Public Class DatabaseSettingsWindow

    Private ReadOnly _Database As MyriadDatabase
    Private ReadOnly _Settings As DatabaseSettings
    Private ReadOnly _SplitRanges As List(Of SplitGroupRange)

    Public Sub New(database As MyriadDatabase, showSplitOptions As Boolean)
        InitializeComponent()
        _Database = database
        _Settings = New DatabaseSettings(database)
        DataContext = _Settings
        If showSplitOptions Then
            _SplitRanges = database.ReadSplitGroupRanges(False)
            SplitRangesGrid.ItemsSource = _SplitRanges
        Else
            SplitsTab.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Async Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        OkButton.IsEnabled = False
        Try
            Dim result = Await DbCoreShared.WriteDatabaseSettingsAsync(_Settings, _Database)
            If result.Result AndAlso _SplitRanges IsNot Nothing Then result = _Database.WriteSplitGroupRanges(_SplitRanges)
            If Not result.Result Then
                MessageBox.Show(Me, $"The settings could not be saved: {result.FailOrExceptionMessage}", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return
            End If
            DialogResult = True
        Finally
            OkButton.IsEnabled = True
        End Try
    End Sub

End Class
