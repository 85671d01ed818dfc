Option Strict On
Option Explicit On
Option Infer On

Imports Newtonsoft.Json

Namespace MyriadPlayoutSecurity
Public Class SecurityMethods
    Public Shared Function GetAllowedHoursFromString(ByVal allowedHoursString As String) As Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of Integer, List(Of AllowedStationHoursInfo))))
        Try
            ' VB string comparison treats Nothing as empty, so both Nothing and "" take the
            ' empty-dictionary branch.
            If allowedHoursString > "" Then
                ' The structure is keyed by text, then two integer levels, ending in lists of hour
                ' ranges.
                Return JsonConvert.DeserializeObject(Of Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of Integer, List(Of AllowedStationHoursInfo)))))(allowedHoursString)
            Else
                Return New Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of Integer, List(Of AllowedStationHoursInfo))))
            End If
        Catch ex As Exception
            ' Malformed JSON yields Nothing rather than an empty dictionary, so callers can tell
            ' bad data from no data.
            Return Nothing
        End Try
    End Function

    Public Shared Function GetAllowedHoursFromPermissions(ByVal permissions As PermissionsList) As Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of Integer, List(Of AllowedStationHoursInfo))))
        If permissions Is Nothing Then
            Return Nothing
        Else
            ' Fetches the stored allowed-hours text for this permission pair, with "" as the final
            ' argument, and parses it as above.
            Return GetAllowedHoursFromString(permissions.GetPermissionData(GeneralPermissionsEnum.AllowedHoursSecurity, DirectoryShared.MyriadPlayoutPermissionsEnum.AllowedStationHours, ""))
        End If
    End Function

End Class
End Namespace
