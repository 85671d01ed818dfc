' Builds a report with one row per station. Each row pairs a station's stored details with its
' enabler-code details. The report's work method reads every station from the Myriad database,
' then fetches each station's enabler code in turn and attaches it to the row. The row's caption
' properties turn those two objects into display text and return empty text when either object is
' missing.
Imports GaldeLio.Common5
Imports GaldeLio.MyriadDatabaseCore5.Stations
Imports GaldeLio.MyriadDatabaseCore5.Callsigns

Namespace Reports

    Public Class Station

        Public Class StationInformationReport
            Inherits ReportBase

            Public Overrides ReadOnly Property UsesRunDates As Boolean = False

            ''' <summary>
            ''' Must be set before the report runs. The work method casts it with DirectCast to
            ''' MyriadDatabaseCore5.MyriadDatabase, so any other subclass throws
            ''' InvalidCastException there.
            ''' </summary>
            Public MyriadDatabase As MyriadDatabaseBase

            Public Class StationInformationReportItem
                Inherits ReportItem

                Public Property StationInfo As StationInfo

                Public Property StationEnablerCodeInfo As StationEnablerCodeInfo

                Public Sub New()
                    MyBase.New()
                End Sub

                ''' <summary>
                ''' Uses the station id as the row reference. The argument must not be Nothing,
                ''' because its StationId is read straight away.
                ''' </summary>
                Public Sub New(stationInfo As StationInfo)
                    Reference = stationInfo.StationId
                    Me.StationInfo = stationInfo
                End Sub

                Public ReadOnly Property EnabledCaption As String
                    Get
                        If StationInfo Is Nothing Then Return ""

                        Return If(StationInfo.IsEnabled, "Enabled", "Disabled")
                    End Get
                End Property

                ''' <summary>
                ''' Lists the station's flags, separated by a comma. For example, a child training
                ''' station gives "Child, Training", and a plain station gives "".
                ''' </summary>
                Public ReadOnly Property Information As String
                    Get
                        If StationInfo Is Nothing Then Return ""

                        With StationInfo
                            Dim informationItems As New List(Of String)
                            If .ParentStationId IsNot Nothing Then informationItems.Add("Child")
                            If .IsTrainingStation Then informationItems.Add("Training")

                            Return String.Join(", ", informationItems).Trim
                        End With
                    End Get
                End Property

                ''' <summary>
                ''' Puts "(Expired)" in front of the features line when the code has expired. For
                ''' example, an expired code gives "(Expired) " followed by AvailableFeaturesLine.
                ''' Trim removes the trailing space when the features line is empty.
                ''' </summary>
                Public ReadOnly Property FeaturesInformation As String
                    Get
                        If StationEnablerCodeInfo Is Nothing Then Return ""

                        With StationEnablerCodeInfo
                            Dim information As New List(Of String)
                            If .HasExpired Then information.Add("(Expired)")
                            information.Add(.AvailableFeaturesLine)

                            Return String.Join(" ", information).Trim
                        End With
                    End Get
                End Property
            End Class

            Protected Overrides Async Function DoCreateReportWorkAsync(results As IList(Of ReportItem), progress As ProgressClass, props As Dictionary(Of String, String), metrics As Dictionary(Of String, Double), ct As Threading.CancellationToken) As Threading.Tasks.Task(Of Boolean)
                ' With no database there is nothing to read, so the run reports failure instead of
                ' producing an empty report.
                If MyriadDatabase Is Nothing Then Return False

                With DirectCast(MyriadDatabase, MyriadDatabaseCore5.MyriadDatabase)
                    Dim stations As List(Of StationInfo) = Await .ReadStationInfosAsync(Nothing, Nothing, SilentMode)
                    For Each stationEntry As StationInfo In stations
                        Dim stationItem As New StationInformationReportItem(stationEntry)
                        ' Each station needs its own awaited enabler-code read, so the work takes
                        ' one database round trip per station, done one after another.
                        stationItem.StationEnablerCodeInfo = Await .ReadStationEnablerCodeAsync(stationEntry.StationId, True, False, SilentMode)
                        results.Add(stationItem)
                    Next
                End With

                Return True
            End Function

        End Class

    End Class

End Namespace
