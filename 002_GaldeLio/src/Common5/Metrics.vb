Imports System.Reflection
Imports System.Windows
Imports System.Runtime.CompilerServices
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.ApplicationInsights
Imports Microsoft.ApplicationInsights.DataContracts
Imports Microsoft.AppCenter
Imports Microsoft.AppCenter.Analytics
Imports Microsoft.AppCenter.Crashes

Namespace Common5
''' <summary>
''' Class which provides features for the gathering of
''' diagnostic information about the execution and usage of the application.
''' This uses Azure Application Insights to gather information as well as 
''' Microsoft AppCenter and Live Metrics
''' </summary>
''' <remarks></remarks>
Public Class Metrics

#Region "Metrics Settings"
    ''' <summary>
    ''' Registry key of the metrics settings
    ''' </summary>
    Friend Const METRICSREGKEY As String = "SOFTWARE\GaldeLio\Metrics"

    Private Shared _Settings As MetricsSettings

    ''' <summary>
    ''' Access to the Metrics Settings
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property Settings() As MetricsSettings
        Get
            Return _Settings
        End Get
    End Property

    Public Shared ReadOnly CommonProperties As New Dictionary(Of String, String)
    Public Shared ReadOnly CommonMetrics As New Dictionary(Of String, Double)

    Friend Shared _CurrentAppCenterId As String = ""
    Friend Shared _CurrentAppInsightId As String = ""

    Private WithEvents _App As Application

    Private Shared _IsInitialized As Boolean = False

    Private Shared _ForceLocalMachineSettings As Boolean = False

    ''' <summary>
    ''' True when the application metrics have been initialised
    ''' </summary>
    Public Shared ReadOnly Property IsInitialized As Boolean
        Get
            Return _IsInitialized
        End Get
    End Property

    ''' <summary>
    ''' Application insights keys here and in applications.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(forceLocalMachineSettings As Boolean)
        _ForceLocalMachineSettings = forceLocalMachineSettings

        If _Settings Is Nothing Then
            InitSettings()
        End If
    End Sub

    Friend Shared Sub InitSettings()
        If _Settings Is Nothing Then
            ' Settings are built once per process. They use whatever value
            ' _ForceLocalMachineSettings holds at that moment. A later instance constructed with a
            ' different flag does not rebuild them, and a shared call made before any instance
            ' exists uses False.
            _Settings = New MetricsSettings(_ForceLocalMachineSettings)

            ' include UserLevel as global Metric 
            If _Settings.UserLevel Then
                ' The value is tested by conversion to Boolean, so a value that converts to False
                ' is never added to CommonProperties.
                CommonProperties("userLevel") = Settings.UserLevel.ToString
            End If
        End If
    End Sub

    Public Sub New()
        Me.New(False)
    End Sub

    ''' <summary>
    ''' This is to initialise metrics from an application object
    ''' instantiated by WPF. ApplicationInsights reports 
    ''' a very large value in telemetry.Context.Session.Duration when inferring
    ''' from settings.
    ''' </summary>
    ''' <param name="app">Instance of application inherited from framework object</param>
    ''' <param name="forceLocalMachineSettings"></param>
    ''' <remarks></remarks>
    Public Sub New(app As Application, forceLocalMachineSettings As Boolean)
        Me.New(forceLocalMachineSettings)
        _App = app
    End Sub

#End Region

#Region "Application Metrics"

    Private Shared _IsLiveMetricsInitialized As Boolean = False
    Private Shared _LiveMetricsTelemetryClient As TelemetryClient

    ''' <summary>
    ''' True when the Live Metrics have been initialised
    ''' </summary>
    Public Shared ReadOnly Property IsLiveMetricsInitialized As Boolean
        Get
            Return _IsLiveMetricsInitialized
        End Get
    End Property

    ''' <summary>
    ''' The Live Metrics Telemetry Client
    ''' </summary>
    Public Shared Property LiveMetricsTelemetryClient As TelemetryClient
        Get
            Return _LiveMetricsTelemetryClient
        End Get
        Set(value As TelemetryClient)
            _LiveMetricsTelemetryClient = value
        End Set
    End Property

    Private Shared _ApplicationStartupBeginDateTime As Date

    ''' <summary>
    ''' System wide statistics. These will be included with System.Statistics events
    ''' and with exceptions.
    ''' </summary>
    Public Shared ReadOnly SystemStatistics As New Dictionary(Of String, Double)

    Private Shared _SystemStatisticsSent As Boolean = False

    Shared Sub New()

        ' This runs once, before the first use of any shared member. The statistics therefore
        ' describe the profiles and screens as they were at that moment and are not refreshed
        ' later.
        ___BRDebug.InitDebug(Nothing)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        ___BRDebug.Append("Initialising metrics settings", DebugMode.Normal, DebugIndent.None)
        ' get basic system statistics and keep in the list
        SystemStatistics.Add("multiProfilesEnabled", If(Profiles.IsMultiProfilesEnabled, 1, 0))
        SystemStatistics.Add("profilesCount", Profiles.GetNumberProfiles(ProfileDescription.LocationTypeFlags.All))
        SystemStatistics.Add("screensCount", Forms.Screen.AllScreens.Count)

        For screenNr As Integer = 0 To Forms.Screen.AllScreens.Count - 1
            Dim currentScreen As Forms.Screen = Forms.Screen.AllScreens(screenNr)
            Dim rect As Drawing.Rectangle = currentScreen.Bounds
            ' Keys follow the pattern screen0.left, screen0.top, screen0.height, screen0.width,
            ' screen0.ratio, then screen1.left and so on, giving five entries per screen.
            Dim screenName As String = $"screen{screenNr.ToInvariantString}"
            SystemStatistics.Add($"{screenName}.left", rect.Left)
            SystemStatistics.Add($"{screenName}.top", rect.Top)
            SystemStatistics.Add($"{screenName}.height", rect.Height)
            SystemStatistics.Add($"{screenName}.width", rect.Width)
            ' Both operands are converted to Double, so a zero height gives Infinity or NaN rather
            ' than an exception. For a 1920 x 1080 screen the ratio is 1920 / 1080, about 1.78.
            SystemStatistics.Add($"{screenName}.ratio", rect.Width / rect.Height)
        Next
        ___BRDebug.Append($"Gathered {SystemStatistics.Count} system statistic elements", DebugMode.Normal, DebugIndent.None)
        ___BRDebug.ExitMethod2(DebugMode.Normal, "")

    End Sub

    Private Shared Function GetNewTelemetryClient() As TelemetryClient

        ' verify the Settings object is set up
        If Settings Is Nothing Then
            InitSettings()
        End If

        ' The key is read from the process-wide active configuration at the moment of the call. A
        ' client created before InitializeApplication sets the key, such as the one owned by an
        ' early ObjectWatcher, keeps the earlier key.
        Dim newClient = New TelemetryClient With {
            .InstrumentationKey = Extensibility.TelemetryConfiguration.Active.InstrumentationKey
        }

        With newClient
            .Context.User.Id = Settings.UserId
            .Context.Session.Id = Settings.SessionId
            .Context.Device.OperatingSystem = Environment.OSVersion.ToString()
            .Context.Component.Version = ___BRGeneral.GetApplicationVersionString()
        End With
        Return newClient
    End Function

    Private Shared _AppTc As TelemetryClient

    ''' <summary>
    ''' This will initialise the Application with both AppCenter and 
    ''' Application Insights and also send diagnostic information about
    ''' the application starting up
    ''' </summary>
    ''' <returns>True if successful</returns>
    ''' <remarks></remarks>
    Public Function InitializeApplication(appCenterId As String,
                                          appInsightsId As String) _
                                          As Boolean
        Return InitializeApplication(appCenterId, appInsightsId, "")
    End Function

    Public Function InitializeApplication(appCenterId As String,
                                          appInsightsId As String,
                                          appComponentName As String) _
                                          As Boolean
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        ' Repeated calls return True and keep the identifiers from the first call; ids passed
        ' later are ignored.
        If _IsInitialized Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Already initialised")
            Return True
        End If
        _ApplicationStartupBeginDateTime = DateTime.Now

        ' Store a reference
        _CurrentAppCenterId = appCenterId
        _CurrentAppInsightId = appInsightsId
        ' VB string comparison treats Nothing as empty, so both Nothing and "" leave the property
        ' unset.
        If appComponentName > "" Then
            CommonProperties("appComponentName") = appComponentName
        End If

        ' send the fact the app is starting and include the app version in the event
        Dim startupProperties As New Dictionary(Of String, String)
        ' add in the appversion if you can
        If Not AppCenter.Configured Then
            ' AppCenter is only started when it is not configured yet. A second caller in the same
            ' process therefore neither restarts it nor sends its own InitializeApplication event
            ' there. Failures in either step are ignored so that the Application Insights setup
            ' below still runs.
            Try
                startupProperties("AppVersion") = ___BRGeneral.GetApplicationVersionString
            Catch ex As Exception
                ' keep going
            End Try

            ' track the fact the application starting
            Try
                AppCenter.Start(_CurrentAppCenterId,
                                GetType(Analytics),
                                GetType(Crashes))
                Analytics.TrackEvent("InitializeApplication",
                                     GetAppCombinedProperties(startupProperties))
            Catch ex As Exception
                ' keep going
            End Try
        End If

        ' but no telemetry debug output
        Extensibility.Implementation.TelemetryDebugWriter.IsTracingDisabled = True

        ' create our standard AI instrumentation key and client
        Extensibility.TelemetryConfiguration.Active.InstrumentationKey = _CurrentAppInsightId
        ' This must come after the active instrumentation key is set, because
        ' GetNewTelemetryClient copies that key when the client is created.
        _AppTc = GetNewTelemetryClient()

        ' flag the application as a whole as initialised
        _IsInitialized = True

        ' fire off the beginning of the startup phase using our standard 
        ' method
        TrackEvent("App.StartupBegin")

        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
        Return True

    End Function

#End Region

#Region "Live Metrics"

    ''' <summary>
    ''' Set up live metrics based on a passed instrumentation key
    ''' NB - you can get things coming in without authenticating.
    ''' This sets up a channel that duplicates events and exceptions
    ''' when enabled. The dimension of most interest which reports
    ''' is cloudcomponent version (which identifies the machine and call[result] in the requests
    ''' section.
    ''' </summary>
    ''' <param name="instrumentationKey"></param>
    ''' <param name="apiKey"></param>
    Public Shared Function InitializeLiveMetrics(instrumentationKey As String,
                                                 apiKey As String) As Boolean

        ___BRDebug.EnterMethod2(DebugMode.Normal, "")
        If _IsLiveMetricsInitialized Then
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Live Metrics Already initialised")
            Return True
        End If

        ' InitializeApplication must have run first, because the live client takes its user and
        ' session from Settings. This path returns True without setting the live flag, so callers
        ' should read IsLiveMetricsInitialized rather than the return value.
        If Not _IsInitialized Then
            ' This is needed to set detailed settings
            ' which include session and user information 
            ' in the client
            ___BRDebug.ExitMethod2(DebugMode.Normal, "Metrics not initialized")
            Return True
        End If

        Try
            ' create a configuration original state based on the telemetry client 
            ' the telemetry channel info and sender in the default configuration.

            Dim nonDefaultConfig = Extensibility.TelemetryConfiguration.CreateDefault()

            ' apply the instrumentation key of the application we are transmitting
            ' our Live Metrics to
            nonDefaultConfig.InstrumentationKey = instrumentationKey

            ' Apparently required by QuickPulseTeleModule
            Dim n As Extensibility.PerfCounterCollector.QuickPulse.QuickPulseTelemetryProcessor = Nothing
            ' The lambda runs during Build, and that is when n gets assigned.
            ' RegisterTelemetryProcessor further down relies on n, so the chain must be built
            ' before the module is initialised and the processor registered.
            nonDefaultConfig.DefaultTelemetrySink.TelemetryProcessorChainBuilder _
                .Use(Function([next])
                         n = New Extensibility.PerfCounterCollector.QuickPulse.QuickPulseTelemetryProcessor([next])
                         Return n
                     End Function) _
                .Build()

            ' Create a Quick Pulse Module using the previous config...
            Dim quickPulseModule As New Extensibility.PerfCounterCollector.QuickPulse.QuickPulseTelemetryModule
            ' Nothing and "" both compare as not greater than "", so either one leaves the module
            ' without an API key.
            If apiKey > "" Then
                quickPulseModule.AuthenticationApiKey = apiKey
            End If
            quickPulseModule.Initialize(nonDefaultConfig)

            ' ... and the processor chain which was returned by QuickPulseTelemetryModule.Initialize
            quickPulseModule.RegisterTelemetryProcessor(n)

            ' lastly create a telemetry client
            Dim liveClient = New TelemetryClient(nonDefaultConfig)
            With liveClient
                .Context.User.Id = Settings.UserId
                .Context.Session.Id = Settings.SessionId
                .Context.Device.OperatingSystem = Environment.OSVersion.ToString()
                .Context.Component.Version = ___BRGeneral.GetApplicationVersionString
            End With
            LiveMetricsTelemetryClient = liveClient

        Catch ex As Exception

        End Try

        ' everything initialised
        _IsLiveMetricsInitialized = True

        LiveMetricsTrackEvent("Initialized")
        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
        Return True

    End Function


    Public Sub ApplicationStartupFinished()
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        ' The appAge metric on this event gives the startup time measured from the start of
        ' InitializeApplication.
        TrackEvent("App.StartupFinish")
        SendSystemStatistics()

        ___BRDebug.ExitMethod2(DebugMode.Normal, "")
    End Sub


    ''' <summary>
    ''' Overrides UserID from computer sign-on information
    ''' to actual email for linking of devices.
    ''' </summary>
    ''' <param name="userId"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetUserId(userId As String)

        ' Only AppCenter is updated. Application Insights clients keep Settings.UserId, including
        ' clients created afterwards.
        AppCenter.SetUserId(userId)

    End Sub

    ''' <summary>
    ''' Sends a System.Statistics event with the current system statistics. This
    ''' is automatically called after the app startup is deemed complete (ApplicationStartupFinished).
    ''' </summary>
    Public Sub SendSystemStatistics()
        TrackEvent("System.Statistics", Nothing, SystemStatistics)
        ' TrackEvent drops the event when metrics are disabled or not yet initialised, but the
        ' flag is set regardless. After that, Flush does not resend the statistics.
        _SystemStatisticsSent = True
    End Sub

    Private _Flushed As Boolean = False

    ''' <summary>
    ''' Flush out any events in the pipeline.
    ''' </summary>
    Public Sub Flush(includeFlushDelay As Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        Try
            ' include system statistics if they have not been sent yet
            If Not _SystemStatisticsSent Then
                ' The sent flag is shared, so system statistics go out at most once per process,
                ' whether from startup or from here.
                SendSystemStatistics()
            End If

            If _AppTc IsNot Nothing Then
                _AppTc.Flush()
            End If

            ' it seems data is lost if we shut down too soon after flushing
            If includeFlushDelay Then
                System.Threading.Thread.Sleep(100)
            End If
            ' This is only reached when nothing above threw. A failed flush leaves _Flushed False,
            ' so Shutdown may try again.
            _Flushed = True
        Catch ex As Exception
            ' sorry - if flushing is not possible just ignore
        End Try

        ___BRDebug.ExitMethod2(DebugMode.Normal, "")

    End Sub

    Private _IsShutdown As Boolean = False
    Private _ShutdownLock As Object = New Object()

    ''' <summary>
    ''' Track the exit of the application and flush the pipeline
    ''' when debugging. This is called automatically when the
    ''' application object has been supplied.
    ''' </summary>
    Public Sub Shutdown(e As ExitEventArgs)
        ' The check and the flag sit outside the lock, which therefore only serialises the body.
        ' The flag makes every call after the first a no-op for this instance.
        If _IsShutdown Then
            Return
        End If

        _IsShutdown = True

        ___BRDebug.EnterMethod2(DebugMode.Normal, "")

        SyncLock _ShutdownLock

            ' track this
            Dim properties As New Dictionary(Of String, String)
            If e IsNot Nothing Then
                ' This is only present when exit arguments are supplied; a direct call with
                ' Nothing sends App.Exit without an exit code.
                properties("exitCode") = e.ApplicationExitCode.ToString()
            End If
            ' AppCenter and Application Insights are called in separate Try blocks, so a failure
            ' in one does not stop the other.
            Try
                Analytics.TrackEvent("App.Exit", GetAppCombinedProperties(properties))
            Catch ex As Exception
                ' keep going
            End Try

            Try
                SharedTrackEvent(_AppTc, "App.Exit", GetAppCombinedProperties(properties), Nothing)
                ' The pipeline is flushed here only when debug output is on and Flush has not
                ' already completed on this instance.
                If ___BRDebug.DebugEnabled AndAlso Not _Flushed Then
                    Flush(False)
                End If

                ' dont hook on to the application exit event
                _App = Nothing

            Catch ex As Exception
                ' no intention of quitting the application at this state
            End Try

        End SyncLock
        ___BRDebug.ExitMethod2(DebugMode.Normal, "")

    End Sub

    ''' <summary>
    ''' Respond to the application exiting when the _App has been set.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _App_Exit(sender As Object, e As System.Windows.ExitEventArgs) Handles _App.Exit

        ' Shutdown repeats this check; this one only avoids the call.
        If _IsShutdown Then
            Return
        End If

        Shutdown(e)

    End Sub

    ''' <summary>
    ''' Track a page view with the specified details on the next flush.
    ''' </summary>
    Public Sub TrackPageView(pageName As String,
                             properties As IDictionary(Of String, String),
                             metrics As IDictionary(Of String, Double),
                             duration As TimeSpan)

        ' verify the Settings object is set up
        If Settings Is Nothing Then
            InitSettings()
        End If

        ' Calls made before InitializeApplication, or while Settings has metrics disabled, are
        ' dropped without any error.
        If Settings.IsEnabled AndAlso _IsInitialized Then
            SharedTrackPageView(_AppTc, pageName, properties, metrics, duration)
        End If
    End Sub

    ''' <summary>
    ''' Track an event with the specified details on the next flush.
    ''' </summary>
    Public Sub TrackEvent(eventName As String)

        ' verify the Settings object is set up
        If Settings Is Nothing Then
            InitSettings()
        End If

        If Settings.IsEnabled AndAlso _IsInitialized Then
            SharedTrackEvent(_AppTc, eventName, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Track an event with the specified details on the next flush.
    ''' </summary>
    Public Sub TrackEventWithParams(eventName As String, ParamArray properties() As String)
        ' verify the Settings object is set up
        If Settings Is Nothing Then
            InitSettings()
        End If

        If Settings.IsEnabled AndAlso _IsInitialized Then
            ' The arguments are read as key, value pairs; odd counts and repeated keys are handled
            ' as in GetPropertiesFromPairsArray.
            SharedTrackEventWithPairsArray(_AppTc, eventName, properties)
        End If
    End Sub

    ''' <summary>
    ''' Track an event with the specified details on the next flush.
    ''' </summary>
    Public Sub TrackEvent(eventName As String,
                          properties As IDictionary(Of String, String),
                          metrics As IDictionary(Of String, Double))
        ' verify the Settings object is set up
        If Settings Is Nothing Then
            InitSettings()
        End If

        If Settings.IsEnabled AndAlso _IsInitialized Then
            SharedTrackEvent(_AppTc, eventName, properties, metrics)
        End If

    End Sub

    Private Overloads Shared Sub SharedTrackPageView(tc As TelemetryClient,
                                                     pageName As String,
                                                     properties As IDictionary(Of String, String),
                                                     metrics As IDictionary(Of String, Double),
                                                     duration As TimeSpan)
        ' verify the Settings object is set up
        If Settings Is Nothing Then
            InitSettings()
        End If

        If Settings.IsEnabled AndAlso _IsInitialized Then
            ___BRDebug.Append($"Metrics.TrackPageView: '{pageName}'", DebugMode.Maximum, DebugIndent.None)
            ' This removes every character except ASCII letters, digits, underscore, dot, space
            ' and hyphen. "Save/As (v2)" becomes "SaveAs v2". A name made only of other characters
            ' becomes empty.
            Dim myLetters As New Regex("[^a-zA-Z0-9_. -]") ' letters
            pageName = myLetters.Replace(pageName, "")

            If tc IsNot Nothing Then
                With tc
                    Dim item = New PageViewTelemetry(pageName) With {
                            .Duration = duration
                    }
                    AddProperties(item.Properties, GetAppCombinedProperties(properties))
                    AddMetrics(item.Metrics, GetAppCombinedMetrics(metrics))
                    .TrackPageView(item)
                End With
            End If
        End If

    End Sub


    ''' <summary>
    ''' Extract the properties from an array of "properties" as pairs of 
    ''' key,value
    ''' </summary>
    ''' <param name="properties"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetPropertiesFromPairsArray(ParamArray properties() As String) As Dictionary(Of String, String)
        'Create object to hold converted array
        Dim PropertiesDictionary As New Dictionary(Of String, String)()

        'Only try to convert array if it contains at least one pair
        If properties IsNot Nothing _
            AndAlso properties.Count >= 2 _
            Then
            ' Fewer than two items yields an empty dictionary, so a lone key is dropped.
            Try
                For i As Integer = 0 To properties.Length - 1 Step 2
                    Dim k As String = properties(i)
                    Dim v As String = ""
                    ' With an odd count the last key gets an empty string. For "a", "1", "b" the
                    ' result is a=1 and b="".
                    If i + 1 < properties.Length Then
                        v = properties(i + 1)
                    End If
                    ' Repeated keys get a counter suffix instead of overwriting.
                    ' "a","1","a","2","a","3" gives a=1, a1=2, a2=3.
                    If PropertiesDictionary.ContainsKey(k) Then
                        ' make number of keys unique
                        Dim kn As String = k
                        Dim c As Integer = 0
                        Do
                            c += 1
                            kn = k & c.ToString(CultureInfo.InvariantCulture)
                        Loop While PropertiesDictionary.ContainsKey(kn)
                        k = kn
                    End If
                    ' A Nothing key makes the dictionary calls throw. The catch then ends the
                    ' loop, and the pairs already added are still returned.
                    PropertiesDictionary.Add(k, v)
                Next
            Catch ex As Exception

            End Try
        End If

        Return PropertiesDictionary

    End Function

    ''' <summary>
    ''' Track an event with the specified details on the next flush.
    ''' </summary>
    Private Overloads Shared Sub SharedTrackEventWithPairsArray(tc As TelemetryClient,
                                                                eventName As String,
                                                                ParamArray properties() As String)
        ' verify the Settings object is set up
        If Settings Is Nothing Then
            InitSettings()
        End If

        If Settings.IsEnabled AndAlso _IsInitialized Then
            Dim pl As Dictionary(Of String, String) = GetPropertiesFromPairsArray(properties)
            SharedTrackEvent(tc, eventName, pl, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Track a event with the specified details on the next flush.
    ''' </summary>
    Private Overloads Shared Sub SharedTrackEvent(tc As TelemetryClient,
                                                  eventName As String,
                                                  properties As IDictionary(Of String, String),
                                                  metrics As IDictionary(Of String, Double))
        ' verify the Settings object is set up
        If Settings Is Nothing Then
            InitSettings()
        End If

        If Settings.IsEnabled AndAlso _IsInitialized Then
            ___BRDebug.Append($"Metrics.TrackEvent: '{eventName}'", DebugMode.Maximum, DebugIndent.None)

            Dim myLetters As New Regex("[^a-zA-Z0-9_. -]") ' letters
            ' This applies the same character filter as page views. The Application Insights name
            ' and the debug line can therefore differ.
            eventName = myLetters.Replace(eventName, "")

            If tc IsNot Nothing Then
                tc.TrackEvent(eventName,
                              GetAppCombinedProperties(properties),
                              GetAppCombinedMetrics(metrics))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Track an event to AppCenter with the specified details.
    ''' </summary>
    Public Shared Sub AppCenterTrackEventWithPairsArray(eventName As String, ParamArray properties() As String)
        ' verify the Settings object is set up
        If Settings Is Nothing Then
            InitSettings()
        End If

        If Settings.IsEnabled AndAlso _IsInitialized Then
            Dim pl As Dictionary(Of String, String) = GetPropertiesFromPairsArray(properties)
            AppCenterTrackEvent(eventName, pl)
        End If

    End Sub

    ''' <summary>
    ''' Track an event to AppCenter with the specified details.
    ''' </summary>
    Public Shared Sub AppCenterTrackEvent(eventName As String,
                                          properties As IDictionary(Of String, String))
        ' verify the Settings object is set up
        If Settings Is Nothing Then
            InitSettings()
        End If

        If Settings.IsEnabled AndAlso _IsInitialized Then
            ___BRDebug.Append($"Metrics.TrackEvent: '{eventName}'", DebugMode.Maximum, DebugIndent.None)

            Dim myLetters As New Regex("[^a-zA-Z0-9_. -]") ' letters
            eventName = myLetters.Replace(eventName, "")

            Try
                ' Only AppCenter receives this event, and failures are ignored.
                Analytics.TrackEvent(eventName, GetAppCombinedProperties(properties))
            Catch ex As Exception
                ' carry on
            End Try
        End If
    End Sub

    Public Shared Sub LiveMetricsTrackEvent(eventName As String)
        LiveMetricsTrackEvent(eventName, Nothing)
    End Sub

    ''' <summary>
    ''' Track a event to Live Metrics only
    ''' </summary>
    ''' <param name="eventName"></param>
    ''' <param name="properties"></param>
    Public Shared Sub LiveMetricsTrackEvent(eventName As String,
                                          properties As IDictionary(Of String, String))
        ' verify the Settings object is set up
        If Settings Is Nothing Then
            InitSettings()
        End If

        ' This depends only on live metrics being set up, not on InitializeApplication, and it
        ' never uses the main client.
        If Settings.IsEnabled AndAlso _IsLiveMetricsInitialized Then
            ___BRDebug.Append($"LiveMetrics.TrackEvent: '{eventName}'", DebugMode.Maximum, DebugIndent.None)

            Dim myLetters As New Regex("[^a-zA-Z0-9_. -]") ' letters
            eventName = myLetters.Replace(eventName, "")
            Try
                LiveMetricsTelemetryClient.TrackEvent(eventName,
                                                      GetAppCombinedProperties(properties),
                                                      Nothing)
            Catch ex As Exception
                ' carry on
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Track a request to Live Metrics only
    ''' </summary>
    ''' <param name="eventName"></param>
    ''' <param name="startTime"></param>
    ''' <param name="duration"></param>
    ''' <param name="responseCode"></param>
    ''' <param name="success"></param>
    Public Shared Sub LiveMetricsTrackRequest(eventName As String,
                                          startTime As DateTimeOffset,
                                          duration As TimeSpan,
                                          responseCode As String,
                                          success As Boolean)

        ' verify the Settings object is set up
        If Settings Is Nothing Then
            InitSettings()
        End If

        If Settings.IsEnabled AndAlso _IsLiveMetricsInitialized Then
            ___BRDebug.Append($"LiveMetrics.TrackRequest: '{eventName}'", DebugMode.Maximum, DebugIndent.None)

            Dim myLetters As New Regex("[^a-zA-Z0-9_. -]") ' letters
            eventName = myLetters.Replace(eventName, "")
            Try
                LiveMetricsTelemetryClient.TrackRequest(eventName,
                                                        startTime,
                                                        duration,
                                                        responseCode,
                                                        success)
            Catch ex As Exception
                ' carry on
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Track a metric
    ''' </summary>
    ''' <param name="metricName"></param>
    ''' <param name="value"></param>
    ''' <param name="properties"></param>
    Public Sub TrackMetric(metricName As String,
                           value As Double,
                           properties As IDictionary(Of String, String))
        ' verify the Settings object is set up
        If Settings Is Nothing Then
            InitSettings()
        End If
        If Settings.IsEnabled AndAlso _IsInitialized Then
            SharedTrackMetric(_AppTc, metricName, value, properties)
        End If
    End Sub

    Private Overloads Shared Sub SharedTrackMetric(tc As TelemetryClient,
                                                   metricName As String,
                                   value As Double,
                                   properties As IDictionary(Of String, String))
        ' verify the Settings object is set up
        If Settings Is Nothing Then
            InitSettings()
        End If
        If Settings.IsEnabled AndAlso _IsInitialized Then
            ___BRDebug.Append($"Metrics.TrackMetric: '{metricName}', Value:{value.ToString}", DebugMode.Maximum, DebugIndent.None)
            Dim myLetters As New Regex("[^a-zA-Z0-9_. -]") ' letters
            metricName = myLetters.Replace(metricName, "")

            If tc IsNot Nothing Then
                With tc
                    .TrackMetric(metricName, value, GetAppCombinedProperties(properties))
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Track an exception to both AppCenter and ApplicationInsights.
    ''' </summary>
    ''' <param name="ex">The exception</param>
    ''' <param name="properties">Other relevant properties</param>
    ''' <param name="metrics">Other relevant metrics</param>
    ''' <param name="userMessage">A message supplied by the application</param>
    ''' <remarks></remarks>
    Public Shared Sub TrackException(ex As Exception,
                                     userMessage As String,
                                     properties As IDictionary(Of String, String),
                                     metrics As IDictionary(Of String, Double))

        ' verify the Settings object is set up
        If Settings Is Nothing Then
            InitSettings()
        End If
        If Settings.IsEnabled Then
            ' Only IsEnabled is checked here. SharedTrackException also requires
            ' InitializeApplication to have run and the exception to be non-Nothing.
            SharedTrackException(_AppTc, ex, userMessage, properties, metrics)
        End If
    End Sub

    Private Overloads Shared Sub SharedTrackException(tc As TelemetryClient,
                                                      ex As Exception,
                                                      userMessage As String,
                                                      properties As IDictionary(Of String, String),
                                                      metrics As IDictionary(Of String, Double))

        ' verify the Settings object is set up
        If Settings Is Nothing Then
            InitSettings()
        End If

        If Settings.IsEnabled AndAlso _IsInitialized AndAlso ex IsNot Nothing Then

            ___BRDebug.Append($"Metrics.TrackException: '{ex.Message}'", DebugMode.Maximum, DebugIndent.None)

            Dim propertiesDictionary As IDictionary(Of String, String) = GetAppCombinedProperties(properties)

            ' add the user message if supplied
            If Not String.IsNullOrEmpty(userMessage) Then
                Try
                    ' Add throws if the properties already carry userMessage, and the catch keeps
                    ' the caller's value in that case.
                    propertiesDictionary.Add("userMessage", userMessage)
                Catch ex2 As Exception
                    ' any issues carry on
                End Try
            End If

            ' Track via Microsoft AppCenter Crashes
            Crashes.TrackError(ex,
                               propertiesDictionary)

            ' AppCenter Crashes is called first and outside any Try, so an exception from it stops
            ' the Application Insights report below.
            With tc

                ' Track via ApplicationInsights, we can only supply property values
                ' here, but can supply metrics directly.
                .TrackException(ex,
                                propertiesDictionary,
                                GetAppCombinedMetrics(metrics))

            End With
        End If

    End Sub

#End Region

#Region "Report Aspects of the Application"

    ''' <summary>
    ''' This starts from a copy of CommonProperties, so the shared dictionary is never changed by a
    ''' call. Caller values that clash with common keys are renamed, not overwritten.
    ''' </summary>
    Private Overloads Shared Function GetAppCombinedProperties(additionalProperties As IDictionary(Of String, String)) As IDictionary(Of String, String)

        Dim properties As New Dictionary(Of String, String)(CommonProperties)

        AddProperties(properties, additionalProperties)
        Return properties

    End Function

    ''' <summary>
    ''' Entries already present always win. A clashing key is stored under the first free numeric
    ''' suffix. Adding userLevel to a list that already has userLevel and userLevel1 stores it as
    ''' userLevel2.
    ''' </summary>
    Private Overloads Shared Sub AddProperties(properties As IDictionary(Of String, String), additionalproperties As IDictionary(Of String, String))

        If additionalproperties IsNot Nothing Then
            For n As Integer = 0 To additionalproperties.Count - 1
                Dim k As String = additionalproperties.Keys(n)
                Dim v As String = additionalproperties.Values(n)
                ' keys already in the list get a unique name
                If properties.ContainsKey(k) Then
                    ' make unique
                    Dim kn As String = k
                    Dim c As Integer = 0
                    Do
                        c += 1
                        kn = k & c.ToString(CultureInfo.InvariantCulture)
                    Loop While properties.ContainsKey(kn)
                    k = kn
                End If
                properties.Add(k, v)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Metrics follow the same clash rule as AddProperties: existing keys stay and the new one gets
    ''' the first free suffix.
    ''' </summary>
    Private Overloads Shared Sub AddMetrics(metrics As IDictionary(Of String, Double),
                                            additionalMetrics As IDictionary(Of String, Double))

        If additionalMetrics IsNot Nothing Then
            For n As Integer = 0 To additionalMetrics.Count - 1
                Dim k As String = additionalMetrics.Keys(n)
                Dim v As Double = additionalMetrics.Values(n)
                ' keys already in the list get a unique name
                If metrics.ContainsKey(k) Then
                    ' make unique
                    Dim kn As String = k
                    Dim c As Integer = 0
                    Do
                        c += 1
                        kn = k & c.ToString(CultureInfo.InvariantCulture)
                    Loop While metrics.ContainsKey(kn)
                    k = kn
                End If
                metrics.Add(k, v)
            Next
        End If
    End Sub

    Private Overloads Shared Function GetAppCombinedMetrics(additionalMetrics As IDictionary(Of String, Double)) As IDictionary(Of String, Double)

        Dim combinedMetrics As New Dictionary(Of String, Double)(CommonMetrics)
        ' This is the number of milliseconds since InitializeApplication began. It is assigned by
        ' index, so it replaces any appAge in CommonMetrics, while a caller's appAge becomes
        ' appAge1. Before InitializeApplication the start time is the default Date, which gives a
        ' very large value.
        combinedMetrics("appAge") = (DateTime.Now - _ApplicationStartupBeginDateTime).TotalMilliseconds

        AddMetrics(combinedMetrics, additionalMetrics)
        Return combinedMetrics

    End Function

#End Region

#Region "Watchers"

    ''' <summary>
    ''' This is the base for watchers that report telemetry under the watched object's type name.
    ''' Each instance owns its own client, built from the active configuration at the time the
    ''' watcher is constructed.
    ''' </summary>
    Public Class ObjectWatcher

        ''' <summary>
        ''' Shared telemetry client for tracking
        ''' </summary>
        ''' <remarks></remarks>
        Protected ReadOnly _Tc As TelemetryClient
        ''' <summary>
        ''' Stopwatch to time the life of the object
        ''' </summary>
        Protected ReadOnly _Stopwatch As Stopwatch = Stopwatch.StartNew()
        ''' <summary>
        ''' Short name for watched object used for naming page
        ''' </summary>
        Protected ReadOnly WatchedItemName As String
        ''' <summary>
        ''' Properties common to everyting related to the watched item.
        ''' </summary>
        Public ReadOnly WatcherCommonProperties As New Dictionary(Of String, String)

        ''' <summary>
        ''' Combine Metric properties
        ''' </summary>
        ''' <param name="additionalProperties"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function GetObjectCombinedProperties(additionalProperties As IDictionary(Of String, String)) As IDictionary(Of String, String)

            Dim properties As New Dictionary(Of String, String)(WatcherCommonProperties)

            Metrics.AddProperties(properties, additionalProperties)

            Return properties

        End Function

        Protected Function GetObjectCombinedMetrics(additionalMetrics As IDictionary(Of String, Double)) As IDictionary(Of String, Double)

            ' objAge is the number of milliseconds since this watcher was constructed, not since
            ' the watched object was created.
            Dim combinedMetrics As New Dictionary(Of String, Double) From {
                {"objAge", _Stopwatch.ElapsedMilliseconds}
            }

            Metrics.AddMetrics(combinedMetrics, additionalMetrics)

            Return combinedMetrics

        End Function

        Public Sub New(watchedItem As Object)
            ' use the type of the object as a name
            WatchedItemName = TypeName(watchedItem)
            _Tc = Metrics.GetNewTelemetryClient()
        End Sub

        Public Sub New(watchedItem As Object, timerEnabled As Boolean)
            Me.New(watchedItem)
            Me.TimerEnabled = timerEnabled

        End Sub

        Protected Function GetEventPrefix() As String
            Return WatchedItemName & "."
        End Function

        Public Sub TrackEvent(eventName As String)
            ' verify the Settings object is set up
            If Settings Is Nothing Then
                InitSettings()
            End If

            If Settings.IsEnabled AndAlso _IsInitialized Then
                Dim n As String = GetEventPrefix() & eventName
                ' Watcher properties and metrics are merged again with the application ones inside
                ' SharedTrackEvent. A watcher key that clashes with a common application key gets
                ' a suffix, and appAge is added alongside objAge.
                SharedTrackEvent(_Tc, n, GetObjectCombinedProperties(Nothing), GetObjectCombinedMetrics(Nothing))
            End If
        End Sub

        Public Sub TrackEvent(eventName As String,
                              properties As IDictionary(Of String, String),
                              metrics As IDictionary(Of String, Double))
            ' verify the Settings object is set up
            If Settings Is Nothing Then
                InitSettings()
            End If

            If Settings.IsEnabled AndAlso _IsInitialized Then
                Dim n As String = GetEventPrefix() & eventName
                SharedTrackEvent(_Tc, n, GetObjectCombinedProperties(properties), GetObjectCombinedMetrics(metrics))
            End If

        End Sub

        Public Sub TrackMetric(metricName As String,
                           value As Double,
                           properties As IDictionary(Of String, String))
            ' verify the Settings object is set up
            If Settings Is Nothing Then
                InitSettings()
            End If

            If Settings.IsEnabled AndAlso _IsInitialized Then
                Dim n As String = GetEventPrefix() & metricName
                SharedTrackMetric(_Tc, n, value, GetObjectCombinedProperties(properties))
            End If

        End Sub

        Public Sub TrackException(ex As Exception,
                                  userMessage As String,
                                  properties As IDictionary(Of String, String),
                                  metrics As IDictionary(Of String, Double))
            ' verify the Settings object is set up
            If Settings Is Nothing Then
                InitSettings()
            End If

            If Settings.IsEnabled _
                AndAlso ex IsNot Nothing _
                AndAlso _IsInitialized Then
                SharedTrackException(_Tc,
                                     ex,
                                     userMessage,
                                     GetObjectCombinedProperties(properties),
                                     GetObjectCombinedMetrics(metrics))
            End If
        End Sub

        Public Sub AppCenterTrackEvent(eventName As String)
            ' verify the Settings object is set up
            If Settings Is Nothing Then
                InitSettings()
            End If

            If Settings.IsEnabled AndAlso _IsInitialized Then
                Metrics.AppCenterTrackEvent(GetEventPrefix() & eventName, GetObjectCombinedProperties(Nothing))
            End If
        End Sub

        Public Sub AppCenterTrackEvent(eventName As String,
                              properties As IDictionary(Of String, String))
            ' verify the Settings object is set up
            If Settings Is Nothing Then
                InitSettings()
            End If

            If Settings.IsEnabled AndAlso _IsInitialized Then
                Metrics.AppCenterTrackEvent(GetEventPrefix() & eventName, GetObjectCombinedProperties(properties))
            End If

        End Sub

        ''' <summary>
        ''' Should the timer be enabled or disabled?
        ''' </summary>
        ''' <remarks></remarks>
        Private _TimerEnabled As Boolean
        ''' <summary>
        ''' How long between reports if enabled
        ''' </summary>
        ''' <remarks></remarks>
        Private _TimerInterval As TimeSpan = TimeSpan.FromHours(1)
        ''' <summary>
        ''' When the last timer event occured or a zero value if not done yet.
        ''' </summary>
        ''' <remarks></remarks>
        Private _LastTimerEventUtc As Date = Date.MinValue

        ''' <summary>
        ''' Enabled/disable the AutoTimer
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property TimerEnabled As Boolean
            Get
                Return _TimerEnabled
            End Get
            Set(value As Boolean)
                ' no change if it hasn't changed  
                If _TimerEnabled.Equals(value) Then
                    ' _TimerEnabled starts False and equal values return here, so the disable
                    ' branch is only reached after an enable has created _Timer.
                    Return
                End If
                _TimerEnabled = value
                If _TimerEnabled Then
                    'reset the timer
                    _LastTimerEventUtc = Date.MinValue

                    ' start the timer if not already started
                    If _Timer Is Nothing Then
                        ' AutoReset is off and the Elapsed handler restarts the timer, so runs
                        ' never overlap and each interval counts from the end of the previous
                        ' handler. The default of one hour is 3,600,000 ms.
                        _Timer = New Timers.Timer(_TimerInterval.TotalMilliseconds) With {
                            .AutoReset = False
                        }
                    Else
                        _Timer.Stop()
                    End If
                    _Timer.Start()
                Else
                    ' disabling stops the timer
                    _Timer.Stop()
                End If
            End Set
        End Property

        ''' <summary>
        ''' How long between timer events, changing this controls
        ''' how often the timer event should occur.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property TimerInterval As TimeSpan
            Get
                Return _TimerInterval
            End Get
            Set(value As TimeSpan)
                ' no change if it hasn't changed  
                If _TimerInterval.Equals(value) Then
                    Return
                End If
                _TimerInterval = value

                ' _Timer exists whenever _TimerEnabled is True, since enabling creates it. While
                ' the timer is disabled, the new interval is only stored.
                If _TimerEnabled Then
                    ' reset the timer with a new interval
                    _Timer.Stop()
                    _Timer.Interval = _TimerInterval.TotalMilliseconds
                    ' start the timer
                    _Timer.Start()
                End If
            End Set
        End Property


        Private WithEvents _Timer As Timers.Timer

        Public Class TimerElapsedEventArgs
            Public ReadOnly TimeSinceLastTimer As TimeSpan
            ''' <summary>
            ''' Can only be issued internally
            ''' </summary>
            ''' <param name="sinceLast"></param>
            ''' <remarks></remarks>
            Friend Sub New(sinceLast As TimeSpan)
                TimeSinceLastTimer = sinceLast
            End Sub
        End Class
        Public Delegate Sub TimerEventHandler(sender As ObjectWatcher, e As TimerElapsedEventArgs)

        ''' <summary>
        ''' Triggered periodically when the watcher is watching 
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Public Event Timer As TimerEventHandler

        ''' <summary>
        ''' System.Timers.Timer raises Elapsed on a thread-pool thread. Handlers of the Timer event
        ''' that touch WPF or Windows Forms objects must therefore marshal to the UI thread.
        ''' </summary>
        Private Sub _Timer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _Timer.Elapsed
            ' how long since the last timer event? Effectively not
            ' at all the first time.
            Dim timeSinceLastTimer As TimeSpan
            ' Date.MinValue marks that no event has occurred yet, and each enable resets it. The
            ' first event after enabling therefore reports -1 second.
            If _LastTimerEventUtc = Date.MinValue Then
                ' this is the first time
                timeSinceLastTimer = TimeSpan.FromSeconds(-1)
            Else
                timeSinceLastTimer = Date.UtcNow - _LastTimerEventUtc
            End If
            _LastTimerEventUtc = Date.UtcNow

            ' trigger the event
            RaiseEvent Timer(Me, New TimerElapsedEventArgs(timeSinceLastTimer))

            ' restart the timer for another go if appropriate
            If _TimerEnabled Then
                ' The timer is restarted only while still enabled, so a handler can stop it by
                ' disabling it during the event.
                _Timer.Start()
            End If

        End Sub

    End Class

    Public Enum CheckingReasonEnum
        OnStartup = 0
        User = 1
        AutoTimer = 2
    End Enum

    ''' <summary>
    ''' Track a new View
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ViewWatcher
        Inherits ObjectWatcher

        ''' <summary>
        ''' Construct a watcher and arrange to track the view...
        ''' </summary>
        ''' <param name="watchedItem"></param>
        ''' <remarks></remarks>
        Public Sub New(watchedItem As FrameworkElement)
            MyBase.New(watchedItem)
            If _IsInitialized Then
                ' This page view is reported at construction with zero duration. Subclasses that
                ' want a load time pass inhibitTrackPageView and report the view later.
                SharedTrackPageView(_Tc, WatchedItemName, Nothing, Nothing, TimeSpan.Zero)
            End If
        End Sub

        ''' <summary>
        ''' Allows inheritors to construct without triggering the page view...
        ''' </summary>
        ''' <param name="watchedItem"></param>
        ''' <param name="inhibitTrackPageView"></param>
        ''' <remarks></remarks>
        Protected Sub New(watchedItem As FrameworkElement, inhibitTrackPageView As Boolean)
            MyBase.New(watchedItem)
            If _IsInitialized And Not inhibitTrackPageView Then
                SharedTrackPageView(_Tc, WatchedItemName, Nothing, Nothing, TimeSpan.Zero)
            End If
        End Sub
        Public Sub New(watchedItem As FrameworkElement, inhibitTrackPageView As Boolean, timerEnabled As Boolean)
            Me.New(watchedItem, inhibitTrackPageView)
            Me.TimerEnabled = timerEnabled
        End Sub

        Friend Sub TrackPageView(properties As IDictionary(Of String, String),
                                 metrics As IDictionary(Of String, Double),
                                 duration As TimeSpan)
            ' verify the Settings object is set up
            If Settings Is Nothing Then
                InitSettings()
            End If

            If Settings.IsEnabled _
                AndAlso _IsInitialized _
                Then
                SharedTrackPageView(_Tc,
                                    WatchedItemName,
                                    GetObjectCombinedProperties(properties),
                                    GetObjectCombinedMetrics(metrics),
                                    duration)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Track a new WPF specific window by
    ''' hooking on the loaded/closed event
    ''' </summary>
    ''' <remarks></remarks>
    Public Class WindowWatcher
        Inherits ViewWatcher
        ''' <summary>
        ''' Construct a watcher and arrange to track the view...
        ''' </summary>
        ''' <param name="watchedItem"></param>
        ''' <remarks></remarks>
        Public Sub New(watchedItem As Windows.Window)
            ' Passing True defers the page view to Loaded, so its duration runs from construction
            ' of this watcher to the window's first Loaded.
            MyBase.New(watchedItem, True)
            _WatchedWindow = watchedItem
        End Sub

        Public Sub New(watchedItem As Windows.Window, timerEnabled As Boolean)
            Me.New(watchedItem)
            Me.TimerEnabled = timerEnabled
        End Sub


        Private WithEvents _WatchedWindow As Window
        Private _ReportedPageView As Boolean = False

        Private Sub _Window_Loaded(sender As Object, e As RoutedEventArgs) Handles _WatchedWindow.Loaded
            ' Loaded can fire more than once for a window, and only the first occurrence is
            ' reported.
            If Not _ReportedPageView Then
                _ReportedPageView = True
                SharedTrackPageView(_Tc, WatchedItemName, Nothing, Nothing, _Stopwatch.Elapsed)
            End If
        End Sub

        Private Sub _Window_Closed(sender As Object, e As EventArgs) Handles _WatchedWindow.Closed
            ' Clearing the WithEvents field detaches the Loaded and Closed handlers from the
            ' window.
            _WatchedWindow = Nothing
            Me.TimerEnabled = False

        End Sub

        Public Sub UserClickedOk()
            ' This is reported as <TypeName>.OkClicked through the watcher's own client, together
            ' with objAge.
            TrackEvent("OkClicked")
        End Sub

        Public Sub UserClickedOk(info As String)
            Dim info1 As New Dictionary(Of String, String) From {
                {"info", info}
            }
            TrackEvent("OkClicked", info1, Nothing)
        End Sub

        Public Sub UserClickedCancel()
            TrackEvent("CancelClicked")
        End Sub

        Public Sub UserClickedCancel(info As String)
            Dim info1 As New Dictionary(Of String, String) From {
                {"info", info}
            }
            TrackEvent("CancelClicked", info1, Nothing)
        End Sub

        Public Sub UserClickedApply()
            TrackEvent("ApplyClicked")
        End Sub

        Public Sub UserClickedApply(info As String)
            Dim info1 As New Dictionary(Of String, String) From {
                {"info", info}
            }
            TrackEvent("ApplyClicked", info1, Nothing)
        End Sub

    End Class

    Public Class FormWatcher
        Inherits ObjectWatcher
        Private WithEvents _WatchedForm As Forms.Form
        Public Sub New(watchedItem As Forms.Form)

            MyBase.New(watchedItem)
            _WatchedForm = watchedItem
        End Sub

        Private _ReportedPageView As Boolean = False

        Private Sub _WatchedForm_Load(sender As Object, e As EventArgs) Handles _WatchedForm.Load
            ' The page view is sent only on the first Load, while a Loaded event is tracked on
            ' every Load.
            If Not _ReportedPageView Then
                _ReportedPageView = True
                SharedTrackPageView(_Tc, WatchedItemName, Nothing, Nothing, _Stopwatch.Elapsed)
            End If
            TrackEvent("Loaded")
        End Sub

        Private Sub _WatchedForm_Closed(sender As Object, e As EventArgs) Handles _WatchedForm.Closed
            TrackEvent("Closed")
            ' Closed is tracked before this line, then clearing the WithEvents field detaches the
            ' form handlers.
            _WatchedForm = Nothing
            Me.TimerEnabled = False

        End Sub

        Public Sub UserClickedOk()
            TrackEvent("OkClicked")
        End Sub

        Public Sub UserClickedOk(info As String)
            Dim info1 As New Dictionary(Of String, String) From {
                {"info", info}
            }
            TrackEvent("OkClicked", info1, Nothing)
        End Sub

        Public Sub UserClickedCancel()
            TrackEvent("CancelClicked")
        End Sub

        Public Sub UserClickedCancel(info As String)
            Dim info1 As New Dictionary(Of String, String) From {
                {"info", info}
            }
            TrackEvent("CancelClicked", info1, Nothing)
        End Sub

        Public Sub UserClickedApply()
            TrackEvent("ApplyClicked")
        End Sub

        Public Sub UserClickedApply(info As String)
            Dim info1 As New Dictionary(Of String, String) From {
                {"info", info}
            }
            TrackEvent("ApplyClicked", info1, Nothing)
        End Sub
    End Class

#End Region

#Region "Obsolete Functions"

    ''' <summary>
    ''' The attribute is marked as an error, so any call fails to compile. The body only satisfies
    ''' the Async signature and returns False.
    ''' </summary>
    <Obsolete("Use InitializeApplication with AppCenter ID instead", True)>
    Public Async Function InitialiseApplicationAsync(hockeyAppId As String,
                                           appInsightsId As String) _
                                           As Task(Of Boolean)

        Await Task.CompletedTask
        Return False

    End Function

    <Obsolete("Use InitializeApplication with AppCenter ID instead", True)>
    Public Async Function InitialiseApplicationAsync(hockeyAppId As String,
                                               appInsightsId As String,
                                           appComponentName As String,
                                           sendCrashes As Boolean) _
                                           As Task(Of Boolean)

        Await Task.CompletedTask
        Return False

    End Function

    <Obsolete("No longer used, crashes are now automatically sent when initialised with GetType(Crashes)", True)>
    Public Async Function SendCrashReportsToHockeyAppAsync() As Task(Of Boolean)

        Await Task.CompletedTask
        Return False

    End Function

    <Obsolete("No longer available", True)>
    Public Async Function CheckForUpdatesOnHockeyAppAsync(reason As CheckingReasonEnum) As Task(Of Boolean)
        Await Task.CompletedTask
        Return False
    End Function

    <Obsolete("No longer available", True)>
    Public Sub CheckForUpdatesOnHockeyAppViaDispatcher(reason As CheckingReasonEnum)
    End Sub


    ''' <summary>
    ''' Access to a "feedback" URL for the application listing
    ''' </summary>
    <Obsolete("No longer used", True)>
    Public Function GetAppFeedbackUrl() As String
        Return ""
    End Function


#End Region

End Class
End Namespace
