Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports GaldeLio.Multimedia5

''' <summary>
''' Monitors levels sent by a remote computer over TCP: one line of text per reading, the left
''' and right levels in percent of full scale ("12.5 9.75", invariant culture, separated by spaces,
''' commas or semicolons). A lost connection counts as no sound and is retried every few seconds.
''' </summary>
Public Class AudioMonitorRemoteTCP
    Inherits AudioMonitorBase

    Private Shared ReadOnly ReconnectDelay As TimeSpan = TimeSpan.FromSeconds(5)

    Private _Cancel As CancellationTokenSource
    Private _Client As TcpClient

    Public Sub New(settings As AudioMonitorSettings)
        MyBase.New(settings)
    End Sub

    Protected Overrides Function DoStartup() As Boolean
        If String.IsNullOrWhiteSpace(Settings.Source.RemoteAddress) OrElse Settings.Source.RemotePort <= 0 Then
            ConnectionCaption = "No remote address and port set"
            Return False
        End If
        _Cancel = New CancellationTokenSource
        Dim ct = _Cancel.Token
        Task.Run(Function() ReceiveLevelsAsync(ct))
        Return True
    End Function

    Protected Overrides Sub DoShutdown()
        _Cancel?.Cancel()
        _Client?.Close()
    End Sub

    Private Async Function ReceiveLevelsAsync(ct As CancellationToken) As Task
        Do Until ct.IsCancellationRequested
            Try
                ConnectionCaption = $"Connecting to {Settings.Source}"
                _Client = New TcpClient
                Await _Client.ConnectAsync(Settings.Source.RemoteAddress, Settings.Source.RemotePort)
                IsConnected = True
                ConnectionCaption = $"Connected to {Settings.Source}"
                Using reader As New StreamReader(_Client.GetStream())
                    Do Until ct.IsCancellationRequested
                        Dim line As String = Await reader.ReadLineAsync()
                        If line Is Nothing Then Exit Do
                        Dim levels As LevelsStructure
                        If TryParseLevels(line, levels) Then UpdateLevels(levels, Date.UtcNow)
                    Loop
                End Using
                ConnectionCaption = $"{Settings.Source} closed the connection"
            Catch ex As Exception
                If Not ct.IsCancellationRequested Then
                    ReportError($"receiving audio levels from {Settings.Source}", ex, True)
                    ConnectionCaption = $"{Settings.Source}: {ex.Message}"
                End If
            Finally
                _Client?.Close()
                IsConnected = False
            End Try
            ' No connection means no sound reaches the monitor.
            UpdateLevels(New LevelsStructure, Date.UtcNow)
            Try
                Await Task.Delay(ReconnectDelay, ct)
            Catch ex As TaskCanceledException
            End Try
        Loop
    End Function

    ''' <summary>
    ''' Reads "left right" levels; a line with one value gives it to both channels. Values are
    ''' kept within 0 to 100.
    ''' </summary>
    Friend Shared Function TryParseLevels(line As String, ByRef levels As LevelsStructure) As Boolean
        Dim parts = line.Split({" "c, ","c, ";"c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length = 0 Then Return False
        Dim left, right As Single
        If Not Single.TryParse(parts(0), NumberStyles.Float, CultureInfo.InvariantCulture, left) Then Return False
        If parts.Length = 1 Then
            right = left
        ElseIf Not Single.TryParse(parts(1), NumberStyles.Float, CultureInfo.InvariantCulture, right) Then
            Return False
        End If
        levels = New LevelsStructure With {.LeftLevel = ModGeneral.ToRange(left, 0, 100), .RightLevel = ModGeneral.ToRange(right, 0, 100)}
        Return True
    End Function

End Class
