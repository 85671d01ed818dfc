' Runs as a short-lived WPF application that reports its command-line switches as telemetry and
' then exits. Startup initializes the shared AppMetrics instance, may open its settings, and sends
' the switches as one "metrics" event. It then marks startup finished, flushes, waits three
' seconds and shuts down.
Imports System.Windows
Imports GaldeLio.Common5

Public Class Application
    Public AppMetrics As Metrics = New Metrics

    Friend Const APPCENTER_ID As String = "YOUR-APPCENTER-APP-SECRET"
    Friend Const APP_INSIGHTS_KEY As String = "YOUR-APPINSIGHTS-INSTRUMENTATION-KEY"

    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <Global.System.Diagnostics.DebuggerHidden()>
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

    ''' <summary>
    ''' Shutdown(0) in startup also raises this event, so metrics are flushed a second time before
    ''' the process ends.
    ''' </summary>
    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        AppMetrics.Flush(True)
    End Sub

    Private Async Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ' Initialize Metrics class 
        AppMetrics.InitializeApplication(APPCENTER_ID, APP_INSIGHTS_KEY)
        If Environment.CommandLine.IndexOf("/MetricsSettings", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
            AppMetrics.TrackEvent("Metrics.ShowBasicSettings")
            Metrics.Settings.ShowBasicSettings()
        End If

        ' Lowercasing once makes every switch test case-insensitive, and each test is a plain
        ' substring search.
        Dim strCommandLine As String = Environment.CommandLine.ToLower
        Dim dict As New Dictionary(Of String, String)
        ' Pass 0 pairs letter p with keys prefixed "primary", and pass 1 pairs letter a with
        ' "alternate". For example, "/pp" sets primaryPing and "/ap" sets alternatePing.
        For i = 0 To 1
            Dim strKeyBase As String = If(i = 0, "primary", "alternate")
            Dim strKLetter As String = If(i = 0, "p", "a")
            ' The Integer 1 is stored as the String "1" because the dictionary holds strings.
            If strCommandLine.IndexOf("/" & strKLetter & "p") >= 0 Then dict(strKeyBase & "Ping") = 1
            If strCommandLine.IndexOf("/" & strKLetter & "w") >= 0 Then dict(strKeyBase & "Wait") = 1
            If strCommandLine.IndexOf("/" & strKLetter & "s") >= 0 Then dict(strKeyBase & "Sql") = 1
            If strCommandLine.IndexOf("/" & strKLetter & "n") >= 0 Then dict(strKeyBase & "NetShare") = 1
            If strCommandLine.IndexOf("/" & strKLetter & "d") >= 0 Then dict(strKeyBase & "Drive") = 1
            If strCommandLine.IndexOf("/" & strKLetter & "i") >= 0 Then dict(strKeyBase & "WaveIn") = 1
            If strCommandLine.IndexOf("/" & strKLetter & "o") >= 0 Then dict(strKeyBase & "WaveOut") = 1
            ' The literal is lowercased to match the lowercased command line. Val reads the
            ' leading number of the extracted text and gives 0 when there is none.
            If strCommandLine.IndexOf(("/" & strKLetter & "AcTot").ToLower) >= 0 _
                Then dict(strKeyBase & "TotalActions") = Val(GetStringSection2(strCommandLine, "/" & strKLetter & "AcTot", "=", False, " ", True))
            If strCommandLine.IndexOf(("/" & strKLetter & "BrAcTot").ToLower) >= 0 _
                Then dict(strKeyBase & "TotalBrActions") = Val(GetStringSection2(strCommandLine, "/" & strKLetter & "BrAcTot", "=", False, " ", True))
        Next
        Metrics.AppCenterTrackEvent("metrics", dict)
        AppMetrics.ApplicationStartupFinished()
        AppMetrics.Flush(True)
        ' Awaiting yields to the dispatcher for three seconds instead of blocking the UI thread.
        Await Task.Delay(3000)
        Me.Shutdown(0)
    End Sub
End Class
