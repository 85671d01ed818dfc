' Handles three SmartInfo jobs: reading the latest traffic report, switching the selected artist
' and reloading its details, and creating a Twitter handler. Traffic reads are guarded by a busy
' flag, so an overlapping call returns False instead of starting a second read. Values the UI
' shows are assigned through Application.Current.Dispatcher. Selecting an artist cancels the
' previous lookup's token before starting a new one, so earlier lookups are asked to stop.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common5
Imports GaldeLio.Common5.General
Imports GaldeLio.Common5.General.General
Imports GaldeLio.MyriadCore5
Imports GaldeLio.MyriadDatabaseCore5
Imports GaldeLio.MyriadMediaEngineCore5
Imports GaldeLio.MyriadPlayoutCore5.SmartInfo.Traffic
Imports LinqToTwitter
Imports ___BRGeneral = GaldeLio.MyriadPlayoutCore5.General

Namespace SmartInfo
    Partial Public Class SmartInfoEngine
        Implements INotifyPropertyChanged

#Region "Traffic"
        ''' <summary>
        ''' Returns True once a read has been attempted, even if the provider returned nothing.
        ''' Returns False when the read is skipped: no internet settings, a disabled provider, no
        ''' dispatcher, or a read already running.
        ''' </summary>
        Private Async Function ReadLatestTrafficAsync(silentMode As Boolean) As Task(Of Boolean)
            If MyriadDatabaseBasic?.DatabaseSettings?.InternetServices Is Nothing Then Return False

            Dim currentStationSettings As StationSettings = MyriadDatabaseBasic.GetStationSettings(ModGeneral.Max(StationId, 0), True)
            ' A disabled or missing traffic setup clears the stored report and sets the level to
            ' Disabled.
            If currentStationSettings?.InternetServices Is Nothing OrElse currentStationSettings.Traffic Is Nothing OrElse currentStationSettings.Traffic.Provider = StationSettings.TrafficProviderEnum.Disabled Then
                LatestTrafficReport = Nothing
                TrafficInfoLevel = SmartInfoItem.InformationLevelEnum.Disabled
                Return False
            ElseIf Application.Current?.Dispatcher Is Nothing Then
                Return False
            ElseIf _ReadingTrafficInProgress Then
                Return False
            Else
                ' The flag is set just before the Try, so the Finally below clears it on every
                ' path once a read has started.
                _ReadingTrafficInProgress = True
            End If

            Try
            ' The loading state is shown only when there is no previous report, so a refresh keeps
            ' old data on screen.
            If LatestTrafficReport Is Nothing Then Await Application.Current.Dispatcher.InvokeAsync(AddressOf ShowTrafficLoading)

            Dim readReport As TrafficReport = Nothing
            Try
                ' Both branches call the same provider method; the Case Else branch also needs
                ' _Settings to be set. A provider exception is swallowed and leaves readReport as
                ' Nothing, which shows the unavailable state.
                Select Case currentStationSettings.Traffic.Provider
                    Case StationSettings.TrafficProviderEnum.Bauer, StationSettings.TrafficProviderEnum.Bauer2, StationSettings.TrafficProviderEnum.Smpp, StationSettings.TrafficProviderEnum.SmppDmd
                        readReport = Await _TrafficProvider.ReadFromSourceAsync(silentMode)
                    Case Else
                        If _Settings Is Nothing Then
                            'Nothing to do.
                        Else
                            readReport = Await _TrafficProvider.ReadFromSourceAsync(silentMode)
                        End If
                End Select
            Catch ex As Exception

            End Try

            If readReport Is Nothing Then
                Await Application.Current.Dispatcher.InvokeAsync(AddressOf ShowTrafficUnavailable)
            Else
                ' When the report has no timestamp of its own, it takes the newest incident's. For
                ' example, incidents at 10:00 and 10:15 give 10:15. With no incidents it stays
                ' unset.
                If readReport.LastUpdatedUtc = Nothing Then
                    Dim latestIncident = readReport.Incidents.OrderByDescending(Function(i) i.LastUpdatedUtc).Select(Function(i) i).FirstOrDefault
                    If latestIncident IsNot Nothing Then readReport.LastUpdatedUtc = latestIncident.LastUpdatedUtc
                End If
                ' Only a strictly newer report replaces the stored one. If the stored report is
                ' from 10:15 and the new read is also 10:15, it is dropped.
                If _LatestTrafficReport Is Nothing OrElse readReport.LastUpdatedUtc > _LatestTrafficReport.LastUpdatedUtc Then
                    Try
                        Await Application.Current.Dispatcher.InvokeAsync(Sub() LatestTrafficReport = readReport)
                    Catch ex As Exception

                    End Try
                End If
            End If

            Return True
            Finally
            ' Cleared here so that a failed read does not block all later reads.
            _ReadingTrafficInProgress = False
            End Try
        End Function
#End Region

#Region "Destination Selection"
        Private Async Sub SelectArtistAsync(artist As ArtistInfo)
            If artist Is Nothing OrElse _SmartInfo Is Nothing OrElse _SmartInfo.Artists Is Nothing Then Return
            Dim index As Integer = _SmartInfo.Artists.IndexOf(artist)
            If index < 0 Then Return

            ' The Twitter and Wikipedia fields are reset to Loading with empty names, so the
            ' previous artist's values are not shown while the new lookups run.
            _SmartInfo.SelectedArtistIndex = index

            _SmartInfo.TwitterInfoLevel = SmartInfoItem.InformationLevelEnum.Loading
            _SmartInfo.TwitterScreenName = ""

            _SmartInfo.WikipediaInfoLevel = SmartInfoItem.InformationLevelEnum.Loading
            _SmartInfo.WikipediaPage = ""

            ' Cancels the previous artist's lookups before creating a fresh source for this one.
            _DisplayCancellationSource?.Cancel()
            _DisplayCancellationSource = New System.Threading.CancellationTokenSource

            Try
                ' If the database fill fails or is cancelled, the method returns and the internet
                ' lookup is skipped.
                Await FillBasicDatabaseInfoAsync(SmartInfo, _DisplayCancellationSource.Token)
            Catch ex As Exception
                Return
            End Try

            Try
                Await ReadInfoFromInternetAsync(SmartInfo, _DisplayCancellationSource.Token, True)
            Catch ex As Exception

            End Try
        End Sub
#End Region

#Region "Twitter"
        ''' <summary>
        ''' TwitterHandler is replaced only by a handler that ends up authenticated, so a failed
        ''' attempt leaves the current one in place.
        ''' </summary>
        Private Async Sub InitialiseTwitterHandlerAsync(silentMode As Boolean)
            Dim newTwitterHandler As New TwitterHandler
            With newTwitterHandler
                If Not .IsAppAuthenticated Then
                    Dim isAuthenticated As Boolean = Await .AuthenticateApplicationAsync(True)
                    ' The warning appears only when the call is not in silent mode.
                    If Not isAuthenticated AndAlso Not silentMode Then MessageBox.Show("Myriad SmartInfo could not connect to Twitter." & vbCrLf & vbCrLf & "If this is because this computer will not have internet access then you can turn off automatic information lookup in Application Settings under 'Options', 'Smart Information'",
                                                                                      ___BRGeneral.GetApplicationTitle(),
                                                                                      MessageBoxButton.OK,
                                                                                      MessageBoxImage.Exclamation)
                End If
                If .IsAppAuthenticated Then TwitterHandler = newTwitterHandler
            End With
        End Sub
#End Region

    End Class
End Namespace
