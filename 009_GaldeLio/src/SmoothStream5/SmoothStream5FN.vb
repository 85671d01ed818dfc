' Gathers module-wide constants for audio format, buffer lengths and registry paths. It also holds
' a debug helper that prefixes lines with a module name and reference, and declarations for the
' native level-scanning functions in psAudio.dll. TestForPsAudio calls one of those functions on a
' dummy buffer, so a missing or broken DLL shows up as a reported exception and a False result
' before other code relies on it. DigiHighPipeInfo records a pipe's handle, usage count, supported
' effects and which stream slots are in use.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Imports GaldeLio.Multimedia5

Namespace SmoothStream5

  Partial Friend Module SmoothStream5FN

#Region "Module Properties"

    ''' <summary>
    ''' SmoothStreamSettings.ReadLegacySettings reads the SmoothStream3 and SmoothStream4 keys under
    ''' HKEY_LOCAL_MACHINE when no settings file exists.
    ''' </summary>
    Friend Const APP_REG_SMOOTHSTREAM_KEY As String = "SOFTWARE\PrinoVik\SmoothStream"
    Friend Const APP_REG_SMOOTHSTREAM3_KEY As String = "SOFTWARE\PrinoVik\SmoothStream3"
    Friend Const APP_REG_SMOOTHSTREAM4_KEY As String = "SOFTWARE\PrinoVik\SmoothStream4"

    Friend Const MAX_CHANNELS As Short = 2
    Friend Const DEF_SILENT_BUFFER_LENGTH_MS As Integer = 100
    Friend Const MAX_NO_WAVEBUFFERS As Short = 250

    Friend Const DEFAULT_NUM_CHANNELS As AudioFormat.ChannelsEnum = AudioFormat.ChannelsEnum.Stereo
    Friend Const DEFAULT_SAMPLERATE As AudioFormat.SamplerateEnum = AudioFormat.SamplerateEnum.FQ_44_KHZ

    ''' <summary>
    ''' Play buffering defaults are 250 ms buffers within 8000 ms in total; SmoothStreamSettings
    ''' raises values below 10 and 20 ms to those minimums.
    ''' </summary>
    Friend Const DEF_PLAY_BUFFER_LENGTH_MS As Integer = 250
    Friend Const DEF_PLAY_TOTALBUFFER_LENGTH_MS As Integer = 8000
    Friend Const DEF_RECORD_BUFFER_LENGTH_MS As Integer = 50
    Friend Const DEF_RECORD_TOTALBUFFER_LENGTH_MS As Integer = 1000
    Friend Const DEF_RECORD_FILE_CACHE_NUMBER_BUFFERS As Integer = 20

    Friend Const VOLUME_STEPPING As Short = 48
    Friend Const CALLBACK_WINDOW As Integer = 65536
    Friend Const USR_DH_ENDFILE As Double = 1135

#End Region

    Public Sub AppendToSsDebugFile(moduleReference As String, reference As Integer, info As String,
                                      debugMode As DebugMode,
                                      Optional logFileIndent As DebugIndent = DebugIndent.None)
      If DebugEnabled Then
        Dim prompt As String = ""
        If moduleReference > "" Then prompt = moduleReference
        ' Same prefix format as SSDebugWriter but built on each call, e.g. "Mixer", 2 and "ready"
        ' log "Mixer(2):ready"; level and indent go straight to Append.
        If reference <> 0 Then prompt &= "(" & reference & ")"
        If prompt > "" Then prompt &= ":"
        info = prompt & info
        Append(info, debugMode, logFileIndent)
      End If
    End Sub

#Region "Helper Methods"

    Public Class DigiHighPipeInfo
      Public Property Handle As Integer
      Public Property UsageCount As Integer
      Public Property SupportsTimeStretch As Boolean
      Public Property SupportsPitchShift As Boolean
      Public Property SupportsFrequencyChange As Boolean
      ''' <summary>
      ''' The array is declared with upper bound 8, so it has indexes 0 to 8.
      ''' </summary>
      <VBFixedArray(MAX_NUM_STREAMSPERPIPE)>
      Public StreamIDsInUse(MAX_NUM_STREAMSPERPIPE) As Boolean
    End Class

    'Pipe management
    Private _PipeInfos As DigiHighPipeInfo()

    Const MAX_NUM_STREAMSPERPIPE As Short = 8

    Private _ToolRegistered As Boolean

    ''' <summary>
    ''' ExactSpelling means psAudio.dll must export exactly this name; the ByRef Singles let the
    ''' native code write back into the caller's variables.
    ''' </summary>
    <DllImport("psAudio.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)>
    Public Function AudioScanBufferForMaxLevel(pBuffer As Integer, BufLen As Integer, Channels As Short,
                                               ByRef pMaxLeftLevel As Single, ByRef pMaxRightLevel As Single, volStep As Short) As Single
    End Function

    <DllImport("psAudio.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)>
    Public Function AudioScanBufferForSampleAboveThreshold(pBuffer As Integer, BufLen As Integer, Channels As Short,
                                                           TriggerLevel As Single, volStep As Short, getLastSample As Boolean) As Integer
    End Function

    Public Function TestForPsAudio() As Boolean
      'check that the one C++ function exported from psAudio is there
      Try
        Dim buf1 As Byte() = New Byte(255) {} 'random block just to test interface
        Dim buf1ptr As Integer = CInt(Marshal.UnsafeAddrOfPinnedArrayElement(buf1, 0))
        Dim buf1len As Integer = 256
        Dim Channels As Integer = 2
        Dim l1 As Single = 0.0F
        Dim l2 As Single = 0.0F

        ' The result is discarded and only whether the call throws matters, e.g.
        ' DllNotFoundException when psAudio.dll cannot be loaded or EntryPointNotFoundException
        ' when the export is absent.
        AudioScanBufferForMaxLevel(buf1ptr, buf1len, CShort(Channels), l1, l2, VOLUME_STEPPING)
        Return True
      Catch ex As Exception
        ReportError("accessing a core component of GaldeLio SmoothStream (psAudio.dll)", ex)
        Return False
      End Try
    End Function

#End Region

#Region "Conversion Methods"

#Region "Display Methods"

#Region "Conditional Methods"

#End Region

#Region "Unconditional Methods"

#End Region

#End Region

#Region "Storage Methods"

#End Region

#End Region

  End Module 'SmoothStream5FN

End Namespace 'GaldeLio.SmoothStream5
