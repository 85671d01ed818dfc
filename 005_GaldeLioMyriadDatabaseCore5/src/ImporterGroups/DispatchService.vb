Namespace ImporterGroups

    ''' <summary>Runs an importer group's UI updates on the UI thread, at once when already on it or when there is no WPF application.</summary>
    Friend Module DispatchService
        Public Sub Invoke(action As Action)
            Dim dispatcher = Application.Current?.Dispatcher
            If dispatcher IsNot Nothing AndAlso Not dispatcher.CheckAccess() Then dispatcher.Invoke(action) Else action()
        End Sub
    End Module

End Namespace
