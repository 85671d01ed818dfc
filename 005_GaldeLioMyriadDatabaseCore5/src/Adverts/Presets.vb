Imports System.Data.SqlClient
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports Newtonsoft.Json

''' <summary>
''' Named settings kept for reuse, such as the hour restrictions of advert lines. The presets of
''' one type are stored together as a JSON list in the database setting "Presets.&lt;type&gt;".
''' </summary>
Public Class Presets

    Public Enum PresetTypeEnum
        ''' <summary>
        ''' An AdvertLineWeekAssignment as JSON.
        ''' </summary>
        AdvertRequiredPlays = 1
    End Enum

    Private Shared Function SettingName(presetType As PresetTypeEnum) As String
        Return $"Presets.{presetType}"
    End Function

    Private Shared Function Read(connection As SqlConnection, presetType As PresetTypeEnum) As List(Of PresetItem)
        Dim stored = DatabaseFn.ReadSettingFromDatabase(connection, SettingName(presetType), "", True)
        Return If(If(stored > "", JsonConvert.DeserializeObject(Of List(Of PresetItem))(stored), Nothing), New List(Of PresetItem))
    End Function

    ''' <summary>
    ''' The presets of the type, in the order they were saved.
    ''' </summary>
    Public Shared Function ReadPresets(database As MyriadDatabase, presetType As PresetTypeEnum) As ObjectResult(Of List(Of PresetItem))
        Try
            Using connection = database.GetNewDbConnection(False)
                Return New ObjectResult(Of List(Of PresetItem))(Read(connection, presetType))
            End Using
        Catch ex As Exception
            Return New ObjectResult(Of List(Of PresetItem))(ReportError($"reading the {presetType} presets", ex, True), ex)
        End Try
    End Function

    ''' <summary>
    ''' Stores the preset, replacing one of the same name (names match without regard to case).
    ''' </summary>
    Public Shared Function SavePreset(database As MyriadDatabase, presetType As PresetTypeEnum, preset As PresetItem) As BooleanResult
        Return Change(database, presetType, preset?.PresetName, preset)
    End Function

    Public Shared Function DeletePreset(database As MyriadDatabase, presetType As PresetTypeEnum, presetName As String) As BooleanResult
        Return Change(database, presetType, presetName, Nothing)
    End Function

    Private Shared Function Change(database As MyriadDatabase, presetType As PresetTypeEnum, presetName As String, newPreset As PresetItem) As BooleanResult
        If String.IsNullOrWhiteSpace(presetName) Then Return New BooleanResult(False, "No preset name")
        Try
            Using connection = database.GetNewDbConnection(False)
                Dim list = Read(connection, presetType)
                list.RemoveAll(Function(p) String.Equals(p.PresetName, presetName, StringComparison.InvariantCultureIgnoreCase))
                If newPreset IsNot Nothing Then list.Add(newPreset)
                DatabaseFn.WriteSettingToDatabase(connection, SettingName(presetType), JsonConvert.SerializeObject(list))
            End Using
            Return New BooleanResult(True)
        Catch ex As Exception
            Return New BooleanResult(False, ReportError($"writing the {presetType} preset '{presetName}'", ex, True))
        End Try
    End Function

End Class

<DebuggerDisplay("{PresetName}")>
Public Class PresetItem
    Public Property PresetName As String
    ''' <summary>
    ''' The preset's settings as JSON.
    ''' </summary>
    Public Property PresetSettings As String
End Class
