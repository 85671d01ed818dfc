Imports System.ComponentModel
Imports System.Data.SqlClient
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5.Scheduling
Imports Newtonsoft.Json

Namespace Schedule

    Partial Public Class Storage
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Each preset is stored as a StationSettings row whose Item is this prefix followed by the
        ''' preset name. ReadSchedulingPresets finds presets by the prefix and strips it again.
        ''' </summary>
        Private Const SCHEDULING_PRESET_PREFIX As String = "SchedulingPreset."

        ''' <summary>Saves schedule log settings as the station's preset of that name, replacing one already there.</summary>
        Public Function WriteSchedulingPreset(stationId As Integer, presetName As String, settings As ScheduleLogSettings) As BooleanResult
            If _MyriadDatabase Is Nothing Then Return New BooleanResult(False, "No database object")
            ' Blank or whitespace-only names and missing settings are rejected before any
            ' connection is opened.
            If String.IsNullOrWhiteSpace(presetName) OrElse settings Is Nothing Then Return New BooleanResult(False, "No preset name or settings")
            Try
                ' Writing an existing name updates that row in place and clears its NumericValue.
                ' Otherwise a new row is inserted, so saving the same name twice still leaves a
                ' single preset.
                Using connection As SqlConnection = _MyriadDatabase.GetNewDbConnection(False),
                      command As New SqlCommand("
IF EXISTS(SELECT 1 FROM [StationSettings] WHERE [StationId]=@StationId AND [Item]=@Item)
    UPDATE [StationSettings] SET [StringValue]=@Value, [NumericValue]=NULL WHERE [StationId]=@StationId AND [Item]=@Item
ELSE
    INSERT INTO [StationSettings] ([StationId],[Item],[StringValue]) VALUES (@StationId, @Item, @Value)", connection)
                    command.Parameters.AddWithValue("@StationId", stationId)
                    command.Parameters.Add("@Item", SqlDbType.NVarChar).Value = SCHEDULING_PRESET_PREFIX & presetName
                    ' The settings are stored as JSON text. ReadSchedulingPresets deserializes the
                    ' same ScheduleLogSettings type.
                    command.Parameters.Add("@Value", SqlDbType.NVarChar).Value = JsonConvert.SerializeObject(settings)
                    ' The number of rows affected is not checked. Success is returned whenever the
                    ' command completes without an exception.
                    DatabaseFn.ExecuteNonQueryRetry(command, 5, 250)
                    Return New BooleanResult(True)
                End Using
            Catch ex As Exception
                ' The error is reported with silent mode on, and the reported message becomes the
                ' failure result.
                Return New BooleanResult(False, ReportError($"saving the scheduling preset '{presetName}'", ex, True))
            End Try
        End Function

        ''' <summary>The station's scheduling presets by name; a preset whose settings cannot be read is left out.</summary>
        Public Function ReadSchedulingPresets(stationId As Integer) As ObjectResult(Of List(Of SchedulingPreset))
            If _MyriadDatabase Is Nothing Then Return New ObjectResult(Of List(Of SchedulingPreset))("No database object", Nothing)
            Try
                Using connection As SqlConnection = _MyriadDatabase.GetNewDbConnection(False),
                      command As New SqlCommand("SELECT [Item],[StringValue] FROM [StationSettings] WHERE [StationId]=@StationId AND [Item] LIKE @Prefix ORDER BY [Item]", connection)
                    command.Parameters.AddWithValue("@StationId", stationId)
                    command.Parameters.Add("@Prefix", SqlDbType.NVarChar).Value = SCHEDULING_PRESET_PREFIX & "%"
                    Dim presets As New List(Of SchedulingPreset)
                    Using reader = DatabaseFn.ExecuteReaderRetry(command, 5, 250)
                        While reader.Read
                            Try
                                ' A row that deserializes to Nothing is skipped. A JsonException
                                ' from malformed text is swallowed, so one bad row does not fail
                                ' the whole read.
                                Dim settings = JsonConvert.DeserializeObject(Of ScheduleLogSettings)(DatabaseFn.SafeItem(reader, "StringValue", ""))
                                ' Substring drops the prefix, so the Item
                                ' "SchedulingPreset.Morning" yields the preset name "Morning".
                                If settings IsNot Nothing Then presets.Add(New SchedulingPreset With {.PresetName = DatabaseFn.SafeItem(reader, "Item", "").Substring(SCHEDULING_PRESET_PREFIX.Length), .Settings = settings})
                            Catch ex As JsonException
                            End Try
                        End While
                    End Using
                    ' A station with no presets returns an empty list as a success. Only a missing
                    ' database or an exception gives a failure.
                    Return New ObjectResult(Of List(Of SchedulingPreset))(presets)
                End Using
            Catch ex As Exception
                Return New ObjectResult(Of List(Of SchedulingPreset))(ReportError($"reading the scheduling presets of station {stationId}", ex, True), ex)
            End Try
        End Function

    End Class

End Namespace
