Imports System.Globalization

''' <summary>
''' A monitor's source, when a quiet source counts as silent, and what is done when silence
''' begins and ends. Kept as an audioMonitorSettings element in the audioMonitor namespace.
''' </summary>
Public Class AudioMonitorSettings

    Public Shared ReadOnly XmlNamespace As XNamespace = "http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings"

    Public Const DEFAULT_SILENCE_THRESHOLD_PERCENT As Single = 2
    Public Const DEFAULT_SILENCE_SECONDS As Double = 10

    Public Property Source As New AudioMonitorSource

    ''' <summary>
    ''' Levels at or below this percentage of full scale (both channels) are quiet.
    ''' </summary>
    Public Property SilenceThresholdPercent As Single = DEFAULT_SILENCE_THRESHOLD_PERCENT

    ''' <summary>
    ''' How long the source must stay quiet before it is silent.
    ''' </summary>
    Public Property SilenceDuration As TimeSpan = TimeSpan.FromSeconds(DEFAULT_SILENCE_SECONDS)

    Public Property ApplicationOnSilenceStart As New AudioMonitorApplication
    Public Property ApplicationOnSilenceEnd As New AudioMonitorApplication
    Public Property UrlOnSilenceStart As String = ""
    Public Property UrlOnSilenceEnd As String = ""

    ''' <summary>
    ''' Reads the settings from an audioMonitorSettings element (in the audioMonitor namespace).
    ''' Returns False, leaving the settings as they were, for Nothing or another element; values
    ''' missing from the element take their defaults.
    ''' </summary>
    Public Function SetXml(x As XElement) As Boolean
        If x Is Nothing OrElse x.Name <> XmlNamespace + "audioMonitorSettings" Then Return False
        Try
            Dim sourceElement = x.Element(XmlNamespace + "source")
            Dim newSource As New AudioMonitorSource
            If sourceElement IsNot Nothing Then
                With newSource
                    .SourceType = CType([Enum].Parse(GetType(AudioMonitorSource.SourceTypeEnum), If(sourceElement.@type, "LineIn"), True), AudioMonitorSource.SourceTypeEnum)
                    .LineInDeviceNumber = ReadNumber(sourceElement.@deviceNumber, -1)
                    .RemoteAddress = If(sourceElement.@address, "")
                    .RemotePort = ReadNumber(sourceElement.@port, 0)
                    .ExternalMixerSourceReference = If(sourceElement.@externalMixerSourceReference, "program")
                End With
            End If
            Source = newSource
            SilenceThresholdPercent = ReadNumber(x.Element(XmlNamespace + "silenceThresholdPercent")?.Value, DEFAULT_SILENCE_THRESHOLD_PERCENT)
            SilenceDuration = TimeSpan.FromSeconds(ReadNumber(x.Element(XmlNamespace + "silenceSeconds")?.Value, DEFAULT_SILENCE_SECONDS))
            ApplicationOnSilenceStart = AudioMonitorApplication.FromXml(x.Element(XmlNamespace + "applicationOnSilenceStart"))
            ApplicationOnSilenceEnd = AudioMonitorApplication.FromXml(x.Element(XmlNamespace + "applicationOnSilenceEnd"))
            UrlOnSilenceStart = If(x.Element(XmlNamespace + "urlOnSilenceStart")?.Value, "")
            UrlOnSilenceEnd = If(x.Element(XmlNamespace + "urlOnSilenceEnd")?.Value, "")
            Return True
        Catch ex As Exception
            ReportError("reading the audio monitor settings", ex, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The settings as an audioMonitorSettings element. With includeDefaults False, the silence
    ''' actions and limits that still hold their defaults are left out (SetXml restores them).
    ''' </summary>
    Public Function GetXml(includeDefaults As Boolean) As XElement
        Dim ns = XmlNamespace
        Dim x As New XElement(ns + "audioMonitorSettings",
                              New XElement(ns + "source",
                                           New XAttribute("type", Source.SourceType.ToString),
                                           New XAttribute("deviceNumber", Source.LineInDeviceNumber),
                                           New XAttribute("address", If(Source.RemoteAddress, "")),
                                           New XAttribute("port", Source.RemotePort),
                                           New XAttribute("externalMixerSourceReference", If(Source.ExternalMixerSourceReference, ""))))
        If includeDefaults OrElse SilenceThresholdPercent <> DEFAULT_SILENCE_THRESHOLD_PERCENT Then x.Add(New XElement(ns + "silenceThresholdPercent", SilenceThresholdPercent.ToString(CultureInfo.InvariantCulture)))
        If includeDefaults OrElse SilenceDuration.TotalSeconds <> DEFAULT_SILENCE_SECONDS Then x.Add(New XElement(ns + "silenceSeconds", SilenceDuration.TotalSeconds.ToString(CultureInfo.InvariantCulture)))
        If includeDefaults OrElse ApplicationOnSilenceStart.Path > "" Then x.Add(ApplicationOnSilenceStart.GetXml(ns + "applicationOnSilenceStart"))
        If includeDefaults OrElse ApplicationOnSilenceEnd.Path > "" Then x.Add(ApplicationOnSilenceEnd.GetXml(ns + "applicationOnSilenceEnd"))
        If includeDefaults OrElse UrlOnSilenceStart > "" Then x.Add(New XElement(ns + "urlOnSilenceStart", UrlOnSilenceStart))
        If includeDefaults OrElse UrlOnSilenceEnd > "" Then x.Add(New XElement(ns + "urlOnSilenceEnd", UrlOnSilenceEnd))
        Return x
    End Function

    Private Shared Function ReadNumber(Of T As Structure)(text As String, defaultValue As T) As T
        If String.IsNullOrWhiteSpace(text) Then Return defaultValue
        Try
            Return CType(Convert.ChangeType(Double.Parse(text, CultureInfo.InvariantCulture), GetType(T), CultureInfo.InvariantCulture), T)
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Shows the settings in a dialog owned by owner. Returns the edited settings as XML, or
    ''' Nothing when the user cancels. The source type can be changed only when allowSourceChange
    ''' is set.
    ''' </summary>
    Public Shared Function ShowSettings(owner As Window, settingsXml As XElement, allowSourceChange As Boolean) As XElement
        Dim settings As New AudioMonitorSettings
        settings.SetXml(settingsXml)
        Dim settingsWindow As New AudioMonitorSettingsWindow(settings, allowSourceChange)
        If owner IsNot Nothing AndAlso owner.IsLoaded Then settingsWindow.Owner = owner
        If settingsWindow.ShowDialog() <> True Then Return Nothing
        Return settings.GetXml(True)
    End Function

End Class
