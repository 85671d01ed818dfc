Imports System.Data.SqlClient
Imports GaldeLio.Common5
Imports GaldeLio.MyriadCore5.Connections.Responses
Imports GaldeLio.MyriadDatabaseCore5.Scheduling
Imports Newtonsoft.Json

Namespace Schedule

    ''' <summary>
    ''' Scheduling presets: ScheduleLogView settings saved under a name in the station's settings.
    ''' </summary>
    Partial Public Class Storage

        Private Const SCHEDULING_PRESET_PREFIX As String = "SchedulingPreset."

        ''' <summary>Saves settings as the station's preset presetName, replacing one of that name.</summary>
        Public Function WriteSchedulingPreset(stationId As Integer, presetName As String, settings As ScheduleLogSettings) As BooleanResult
            If String.IsNullOrWhiteSpace(presetName) OrElse settings Is Nothing Then Return New BooleanResult(False, "No preset name or settings")
            Try
                Using connection As SqlConnection = MyriadDatabase.GetNewDbConnection()
                    Using cmd As New SqlCommand("MERGE [StationSettings] AS t USING (SELECT @stationId AS StationId, @item AS Item) AS s
ON t.StationId = s.StationId AND t.Item = s.Item
WHEN MATCHED THEN UPDATE SET StringValue = @value
WHEN NOT MATCHED THEN INSERT (StationId, Item, StringValue) VALUES (@stationId, @item, @value);", connection)
                        cmd.Parameters.AddWithValue("@stationId", stationId)
                        cmd.Parameters.AddWithValue("@item", SCHEDULING_PRESET_PREFIX & presetName)
                        cmd.Parameters.AddWithValue("@value", JsonConvert.SerializeObject(settings))
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
                Return New BooleanResult(True)
            Catch ex As Exception
                Return New BooleanResult(False, ex)
            End Try
        End Function

        ''' <summary>The station's presets in name order; one whose JSON cannot be read is left out.</summary>
        Public Function ReadSchedulingPresets(stationId As Integer) As ObjectResult(Of List(Of SchedulingPreset))
            Try
                Dim presets As New List(Of SchedulingPreset)
                Using connection As SqlConnection = MyriadDatabase.GetNewDbConnection()
                    Using cmd As New SqlCommand("SELECT Item, StringValue FROM [StationSettings] WHERE StationId = @stationId AND Item LIKE @prefix ORDER BY Item", connection)
                        cmd.Parameters.AddWithValue("@stationId", stationId)
                        cmd.Parameters.AddWithValue("@prefix", SCHEDULING_PRESET_PREFIX.Replace("[", "[[]") & "%")
                        Using dr = cmd.ExecuteReader()
                            Do While dr.Read()
                                Dim preset = ReadSchedulingPreset(SafeItem(dr, "Item", ""), SafeItem(dr, "StringValue", ""))
                                If preset IsNot Nothing Then presets.Add(preset)
                            Loop
                        End Using
                    End Using
                End Using
                Return New ObjectResult(Of List(Of SchedulingPreset))(presets)
            Catch ex As Exception
                ReportError("reading the scheduling presets", ex, True)
                Return New ObjectResult(Of List(Of SchedulingPreset))(ex)
            End Try
        End Function

        ''' <summary>The preset stored as the setting itemName with the JSON value, or Nothing.</summary>
        Public Shared Function ReadSchedulingPreset(itemName As String, value As String) As SchedulingPreset
            If itemName Is Nothing OrElse Not itemName.StartsWith(SCHEDULING_PRESET_PREFIX) Then Return Nothing
            Try
                Dim settings = JsonConvert.DeserializeObject(Of ScheduleLogSettings)(value, New JsonSerializerSettings With {.DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate})
                If settings Is Nothing Then Return Nothing
                Return New SchedulingPreset With {.Name = itemName.Substring(SCHEDULING_PRESET_PREFIX.Length), .Settings = settings}
            Catch ex As JsonException
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
