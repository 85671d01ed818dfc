' Keeps one shared registry of SplitManager instances, keyed by each manager's ExternalReference,
' which every method reads or changes. Callers register, look up, list or remove managers, and
' GetOrCreateManager builds a missing manager from database station settings.
Imports GaldeLio.Common5.Logging
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadDatabaseCore5.Ui

Namespace Splits
Public Class SplitManagers
    ''' <summary>
    ''' The private constructor means the class is used only through its shared members.
    ''' </summary>
    Private Sub New()

    End Sub

    Private Shared ReadOnly AllSplitManagers As New Dictionary(Of String, SplitManager)()

    Public Shared Function GetAllSplitManagers() As List(Of SplitManager)
        ' Returns a new list, so callers changing it don't alter the registry.
        Return AllSplitManagers.Values.ToList()
    End Function

    Public Shared Function AddManager(manager As SplitManager) As Boolean
        If manager Is Nothing Then
            Return False
        End If

        ' A duplicate reference is refused rather than replaced, so the first manager stays and
        ' Dictionary.Add never throws here.
        If AllSplitManagers.ContainsKey(manager.ExternalReference) Then
            Return False
        End If
        AllSplitManagers.Add(manager.ExternalReference, manager)
        Return True
    End Function

    Public Shared Function RemoveManager(externalReference As String) As Boolean
        ' False when no manager had that reference.
        Return AllSplitManagers.Remove(externalReference)
    End Function

    Public Shared Function GetManager(externalReference As String) As SplitManager
        Dim ret As SplitManager = Nothing
        If Not AllSplitManagers.TryGetValue(externalReference, ret) Then
            Return Nothing
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Gets a split manager identified by the externalReference, or if
    ''' it doesn't exist, it is created.
    ''' </summary>
    Public Shared Function GetOrCreateManager(database As MyriadDatabase,
                                              externalReference As String, stationId As Integer) As SplitManager
        Dim ret As SplitManager = Nothing
        If Not AllSplitManagers.TryGetValue(externalReference, ret) Then
            Dim ss As StationSettings = Nothing
            If database IsNot Nothing Then
                ss = database.GetStationSettings(stationId, True)
            End If
            ' A missing database or missing settings yields Nothing, and nothing is registered.
            If ss Is Nothing Then
                Return Nothing
            End If
            ret = New SplitManager(stationId, ss.Split)
            ' Registration keys on the new manager's own ExternalReference, not the argument, and
            ' a clash returns Nothing.
            If Not AddManager(ret) Then
                Return Nothing
            End If
        End If
        Return ret
    End Function
End Class
End Namespace
