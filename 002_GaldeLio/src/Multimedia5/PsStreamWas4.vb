' Declares the native WAS streaming library's entry points for the rest of the program and wraps
' its start-up and device naming. Callers first go through InitialiseWasLibrary, which runs once
' per process and records the outcome in two shared flags. GetWasPlayerName, GetWasNumberPlayers
' and FindMatchingWaveOutDeviceWas check those flags and start the library on demand before they
' make any device query. Device names read from the library are trimmed, prefixed and given an
' output-pair suffix, and the counting and wave-out matching code both search within those built
' names. GetPlayerDeviceName passes only WAS device requests on to the naming routine.
Imports System.Runtime.InteropServices


Namespace Multimedia5

''' <summary>
''' Module members are shared process-wide, so the two initialisation flags below hold for every
''' caller and player.
''' </summary>
Public Module PsStreamWas4

#Region "Enums & Constants"

    ''' <summary>
    ''' Zero means success and every failure is negative. The declarations below return plain
    ''' Integers, so a caller has to compare a result against these members itself.
    ''' </summary>
    Public Enum WASPlayer4ErrorEnum
        Ok = 0
        NotUnlocked = -1
        InvalidInSafemode = -2
        Unexpected = -3
        BadMfStartupVersion = -4
        InvalidKey = -5
        InvalidPath = -6
        NoMorePlayers = -7
        InvalidPlayer = -8
        NotInitialised = -9
        AlreadyInitialised = -10
        InvalidState = -11
        PlayerTerminated = -12
        PlayerClosed = -13
        PlayerCued = -14
        PlayerStopped = -15
        PlayerPaused = -16
        LibraryNotInitialised = -17
        NoDevices = -18
        InvalidDevice = -19
        DeviceStateInvalid = -20
        ChannelsNotAvailable = -22
        HardwareFormat = -23
        UnsupportedArrayFormat = -24
        NoData = -25
    End Enum

    ''' <summary>
    ''' Declared As Short, the same width as the ByRef Short status that GetLoopInformation fills.
    ''' </summary>
    Public Enum WasPlayer4LoopPositionEnum As Short
        psBeforeStart = 1
        psDuring = 2
        psAfterEnd = 3
    End Enum


    Public Enum WasPlayer4LoopExitTypeEnum
        psNone = 0
        psPlayedToEnd = 1
        psExited = 2
    End Enum


    ''' <summary>
    ''' Players move through these states as they are opened, cued, played, paused and stopped;
    ''' Terminated marks a cue that ended before it played.
    ''' </summary>
    Public Enum WasPlayer4StateEnum
        Empty = 0       ' Player not initialised
        Closed = 1      ' Initialised but closed
        Initialised = 2
        Open = 3
        Cued = 4
        Playing = 5
        Paused = 6
        Stopped = 7     ' Stopped at beginning
        Terminated = 8  ' Was cued but then terminated before time
    End Enum


    ''' <summary>
    ''' Direction flags stored as Short, the width the native calls use for their small integer
    ''' arguments.
    ''' </summary>
    Public Const RECORD As Short = 1
    Public Const PLAYBACK As Short = 0

    ''' <summary>
    ''' Each index picks one stereo output pair; GetWasPlayerName turns index n into outputs 2n+1
    ''' and 2n+2, so CHANNELS_56 (2) is shown as "Outputs 5+6".
    ''' </summary>
    Public Const CHANNELS_12 As Short = 0
    Public Const CHANNELS_34 As Short = 1
    Public Const CHANNELS_56 As Short = 2
    Public Const CHANNELS_78 As Short = 3

#End Region


#Region "DLL Declarations"

    'note: the general setup routines are loaded in the main module
    ' that routine is called after the license and sets the initial mode.
    ' if needed, can be called later to re-try or at the request of the user.

    ' General Startup and Close Routines

    Declare Function SS4WAS_InitialiseLibrary Lib "PSSStream4WAS" Alias "InitialiseLibrary" () As Integer

    ''' <summary>
    ''' Call only after InitialiseLibrary has succeeded; nothing in this module calls it or resets
    ''' _Initialised.
    ''' </summary>
    Declare Function SS4WAS_TerminateLibrary Lib "PSSStream4WAS" Alias "TerminateLibrary" () As Integer


    ' Debugging options for PSSWasPlay32

    Declare Function SS4WAS_SetDebugMode Lib "PSSStream4WAS" Alias "SetDebugMode" (
                                                             ByVal DebugMode As Short
                                                             ) As Integer

    '*****************
    'Player Functions
    '*****************

    'Create Player of specified type

    Declare Function SS4WAS_CreatePlayer Lib "PSSStream4WAS" Alias "CreatePlayer" () As Integer


    ' Specify an empty player

    Declare Function SS4WAS_InitialisePlayer Lib "PSSStream4WAS" Alias "InitialisePlayer" (
                                                                 ByVal PlayerNumber As Short,
                                                                 ByVal DeviceNumber As Short,
                                                                 ByVal ChannelsIndex As Short
                                                                 ) As Integer

    ' Close the player but do not destroy

    Declare Function SS4WAS_ClosePlayer Lib "PSSStream4WAS" Alias "ClosePlayer" (
                                                            ByVal PlayerNumber As Short
                                                            ) As Integer

    ' Removes player
    ' may be more code in the background

    Declare Function SS4WAS_TerminatePlayer Lib "PSSStream4WAS" Alias "TerminatePlayer" (
                                                                ByVal PlayerNumber As Short
                                                                ) As Integer

    ' Player Information routines
    Declare Function SS4WAS_GetSampleRate Lib "PSSStream4WAS" Alias "GetPlayerSampleRate" (
                                                              ByVal PlayerNumber As Short,
                                                              ByRef Rate As Integer
                                                              ) As Integer

    ''' <summary>
    ''' Like most calls here, the Integer return is a status code and the actual value comes back
    ''' through the ByRef argument.
    ''' </summary>
    Declare Function SS4WAS_GetNumSamples Lib "PSSStream4WAS" Alias "GetPlayerNumSamples" (
                                                              ByVal PlayerNumber As Short,
                                                              ByRef NumSamples As Integer
                                                              ) As Integer

    ' Set Loop Routines

    Declare Function SS4WAS_SetLoopMarks Lib "PSSStream4WAS" Alias "SetLoopMarks" (
                                                             ByVal PlayerNumber As Short,
                                                             ByRef StartMs As Integer,
                                                             ByRef EndMs As Integer,
                                                             ByVal NumRepeats As Integer
                                                             ) As Integer

    ''' <summary>
    ''' Playback leaves the active loop; GetLoopInformation reports how the loop ended through its
    ''' exitType value.
    ''' </summary>
    Declare Function SS4WAS_ExitLoop Lib "PSSStream4WAS" Alias "ExitLoop" (
                                                         ByVal PlayerNumber As Short
                                                         ) As Integer

    ''' <summary>
    ''' Loop marks are removed from the player.
    ''' </summary>
    Declare Function SS4WAS_ClearLoopMarks Lib "PSSStream4WAS" Alias "ClearLoopMarks" (
                                                               ByVal PlayerNumber As Short
                                                               ) As Integer

    ''' <summary>
    ''' The four ByRef Shorts are written by the library; exitType lines up with
    ''' WasPlayer4LoopExitTypeEnum and Status with WasPlayer4LoopPositionEnum.
    ''' </summary>
    Declare Function SS4WAS_GetLoopInformation Lib "PSSStream4WAS" Alias "GetLoopInfo" (
                                                                   ByVal PlayerNumber As Short,
                                                                   ByRef Status As Short,
                                                                   ByRef loopsDone As Short,
                                                                   ByRef loopsRemaining As Short,
                                                                   ByRef exitType As Short
                                                                   ) As Integer

    ' Playback Control Routines

    Declare Function SS4WAS_OpenPlayer Lib "PSSStream4WAS" Alias "OpenPlayer" (
                                                           ByVal PlayerNumber As Short,
                                                           ByVal Filepath As String
                                                           ) As Integer

    ''' <summary>
    ''' Open, cue and play follow the order of the state enum; the returned status code tells
    ''' whether the player was in a state that allows the call.
    ''' </summary>
    Declare Function SS4WAS_CuePlayer Lib "PSSStream4WAS" Alias "CuePlayer" (
                                                          ByVal PlayerNumber As Short
                                                          ) As Integer

    ''' <summary>
    ''' Playback starts on this player.
    ''' </summary>
    Declare Function SS4WAS_PlayPlayer Lib "PSSStream4WAS" Alias "PlayPlayer" (
                                                           ByVal PlayerNumber As Short
                                                           ) As Integer

    ''' <summary>
    ''' The player is paused.
    ''' </summary>
    Declare Function SS4WAS_PausePlayer Lib "PSSStream4WAS" Alias "PausePlayer" (
                                                            ByVal PlayerNumber As Short
                                                            ) As Integer

    ''' <summary>
    ''' The player is stopped.
    ''' </summary>
    Declare Function SS4WAS_StopPlayer Lib "PSSStream4WAS" Alias "StopPlayer" (
                                                           ByVal PlayerNumber As Short
                                                           ) As Integer

    ' Note this can be called when playing paused or cued,
    ' but cannot be reversed if run when stopped or cued...

    Declare Function SS4WAS_SeekMsPlayer Lib "PSSStream4WAS" Alias "SeekMsPlayer" (
                                                             ByVal PlayerNumber As Short,
                                                             ByVal Milliseconds As Integer
                                                             ) As Integer


    ' Control Running options

    Declare Function SS4WAS_SetVolumePlayer Lib "PSSStream4WAS" Alias "SetVolumePlayer" (
                                                                ByVal PlayerNumber As Short,
                                                                ByVal VolumePercent As Short
                                                                ) As Integer

    ''' <summary>
    ''' Both peaks are returned as Singles through ByRef arguments; the device and buffer variants
    ''' share the same signature.
    ''' </summary>
    Declare Function SS4WAS_GetPlayerDevicePeak Lib "PSSStream4WAS" Alias "GetPlayerDevicePeak" (
                                                                    ByVal PlayerNumber As Short,
                                                                    ByRef PeakLeft As Single,
                                                                    ByRef PeakRight As Single
                                                                    ) As Integer

    ''' <summary>
    ''' Same signature as GetPlayerDevicePeak.
    ''' </summary>
    Declare Function SS4WAS_GetPlayerBufferPeak Lib "PSSStream4WAS" Alias "GetPlayerBufferPeak" (
                                                                    ByVal PlayerNumber As Short,
                                                                    ByRef PeakLeft As Single,
                                                                    ByRef PeakRight As Single
                                                                    ) As Integer

    ''' <summary>
    ''' State comes back as a Short, so it must be converted before it is compared with
    ''' WasPlayer4StateEnum.
    ''' </summary>
    Declare Function SS4WAS_GetPlayerState Lib "PSSStream4WAS" Alias "GetPlayerState" (
                                                               ByVal PlayerNumber As Short,
                                                               ByRef State As Short
                                                               ) As Integer

    ' New routines
    Declare Function SS4WAS_GetPlaybackDeviceCount Lib "PSSStream4WAS" Alias "GetPlaybackDeviceCount" (
                                                                       ) As Integer

    ''' <summary>
    ''' The AnsiBStr ByRef string is marshalled as an ANSI BSTR and copied back, so the caller must
    ''' hand in a string already sized to BufLen, as GetWasPlayerName does with 255 nulls.
    ''' </summary>
    Declare Function SS4WAS_GetDeviceName Lib "PSSStream4WAS" Alias "GetDeviceName" (
                                                              ByVal DeviceNumber As Short,
                                                              <MarshalAs(UnmanagedType.AnsiBStr)> ByRef buf As String,
                                                              ByVal BufLen As Short
                                                              ) As Integer

    ''' <summary>
    ''' Same buffer rules as GetDeviceName: pre-size the string and pass its length.
    ''' </summary>
    Declare Function SS4WAS_GetDeviceGUID Lib "PSSStream4WAS" Alias "GetDeviceGUID" (
                                                              ByVal index As Short,
                                                              <MarshalAs(UnmanagedType.AnsiBStr)> ByRef buf As String,
                                                              ByVal BufLen As Short
                                                              ) As Integer

    ''' <summary>
    ''' Resolves a device GUID string back to a device index, the opposite of GetDeviceGUID.
    ''' </summary>
    Declare Function SS4WAS_GetDeviceIndex Lib "PSSStream4WAS" Alias "GetDeviceIndex" (
                                                               ByVal GUID As String
                                                               ) As Integer

    ''' <summary>
    ''' Returns the count directly rather than through a ByRef argument; the code below treats a
    ''' value above 1 as having several output pairs.
    ''' </summary>
    Declare Function SS4WAS_GetDeviceNumOutputs Lib "PSSStream4WAS" Alias "GetDeviceNumOutputs" (
                                                                    ByVal DeviceNumber As Short
                                                                    ) As Integer

    ''' <summary>
    ''' Frequency, bit rate and channel count are all written through ByRef Integers.
    ''' </summary>
    Declare Function SS4WAS_GetDeviceFormat Lib "PSSStream4WAS" Alias "GetDeviceFormat" (
                                                                ByVal DeviceNumber As Short,
                                                                ByRef Freq As Integer,
                                                                ByRef Bitrate As Integer,
                                                                ByRef Channels As Integer
                                                                ) As Integer

    'New procedures
    Declare Function SS4WAS_GetPlayerPositionMs Lib "PSSStream4WAS" Alias "GetPlayerPositionMs" (
                                                                    ByVal PlayerNumber As Short,
                                                                    ByRef Position As Integer
                                                                    ) As Integer

    ''' <summary>
    ''' Length comes back through the ByRef argument, while the return value is the status.
    ''' </summary>
    Declare Function SS4WAS_GetTotalLengthPlayer Lib "PSSStream4WAS" Alias "GetTotalLengthPlayer" (
                                                                     ByVal PlayerNumber As Short,
                                                                     ByRef Length As Integer
                                                                     ) As Integer

    ''' <summary>
    ''' The buffer count is a Short while the buffer size is an Integer; the matching setters below
    ''' use the same widths.
    ''' </summary>
    Declare Function SS4WAS_GetBufferCount Lib "PSSStream4WAS" Alias "GetPlayerBufferCount" (
                                                               ByVal PlayerNumber As Short,
                                                               ByRef BufferCount As Short
                                                               ) As Integer

    ''' <summary>
    ''' The buffer size comes back through the ByRef argument.
    ''' </summary>
    Declare Function SS4WAS_GetBufferSize Lib "PSSStream4WAS" Alias "GetPlayerBufferSize" (
                                                              ByVal PlayerNumber As Short,
                                                              ByRef BufferSize As Integer
                                                              ) As Integer

    ''' <summary>
    ''' Sets how many buffers the player uses.
    ''' </summary>
    Declare Function SS4WAS_SetBufferCount Lib "PSSStream4WAS" Alias "SetPlayerBufferCount" (
                                                               ByVal PlayerNumber As Short,
                                                               ByVal BufferCount As Short
                                                               ) As Integer

    ''' <summary>
    ''' Sets the size of each player buffer.
    ''' </summary>
    Declare Function SS4WAS_SetBufferSize Lib "PSSStream4WAS" Alias "SetPlayerBufferSize" (
                                                              ByVal PlayerNumber As Short,
                                                              ByVal BufferSize As Integer
                                                              ) As Integer

#End Region

#Region "Declarations"
    '----------------------------------------------------------------------
    ' Name:     modPSSStream4WAS
    ' Inputs:   None
    ' Returns:  None
    ' Purpose:  Code to link to PSSStream4WAS.dll to control WAS devices
    '               PSes4WAS    exposes objects to use this
    '               PSes4        exposes functions to use the objects
    '
    ' Assumes:
    '           PSSStream4WAS.dll is in the system path. Ideally put in a system32 folder
    '           Otherwise you need to 'Register' the .dll using REGSVR32.exe program

    '           Uses fixed string lengths for all parameters passed to and from the routine
    '           so there is always space created for them to fill.

    '           This is because it will allocate a block of memory and pass the address of it from STRING
    '           datatype. So we have to do this in VB6 as well otherwise all hell will break loose
    '----------------------------------------------------------------------

    Private _Initialised As Boolean    ' Indicates whether OK to run WAS routines - all initialised, VS runtimes available as required 
    ''' <summary>
    ''' Once true, every wrapper here returns at once and does not retry the library start; only a
    ''' successful InitialiseWasLibrary clears it.
    ''' </summary>
    Private _InitFailed As Boolean     ' The initialisation had failed earlier - don't try it again as it always fail later

#End Region

    ' General Initialise Routines for the Library

    Public Function InitialiseWasLibrary(ByVal debugmode As DebugMode, ByVal silentMode As Boolean) As Boolean
        Dim strMsg As String
        Const ROUTINE_NAME As String = "modPSSStream4WAS:InitialiseWasLibrary"
        Dim iRet As Integer
        Dim osvi As OperatingSystem

        ' Check whether run before or we already know we cannot run it at all
        ' either of which means we cannot set it running again
        strMsg = "Start " & ROUTINE_NAME
        ' Each exit path below logs with Outdent, which balances this Indent so the debug log
        ' stays nested correctly.
        ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Indent)

        ' A second call after success does nothing and reports success, so start-up runs at most
        ' once.
        If _Initialised Then
            strMsg = "Exit " & ROUTINE_NAME & " - Already initialised"
            ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Outdent)
            Return True
        End If

        ' Skips all checks and the native call after an earlier failure.
        If _InitFailed Then
            strMsg = "Exit " & ROUTINE_NAME & " - Initialise already failed"
            ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Outdent)
            Return False
        End If
        ' Set before any check so that every early return below leaves the library marked as
        ' failed; it is cleared again only on the success path at the end.
        _InitFailed = True

        ' The native library needs these runtimes; if they are missing the routine stops here and
        ' never reaches the DLL.
        If Not CheckAndPromptForVS2015Runtimes("PSSStream4WAS") Then
            strMsg = "Exit modPSSStream4WAS:VS 2015 runtimes not detected"
            ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Outdent)
            Return False
        End If

        ' Environment.OSVersion supplies both the platform and the version numbers checked below.
        osvi = Environment.OSVersion

        ' Only allow Windows based systems
        If osvi.Platform <> PlatformID.Win32NT Then
            strMsg = "Exit " & ROUTINE_NAME & " - Not Windows NT based"
            ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Outdent)
            Return False
        End If

        ' For Windows 7/8 or higher only
        ' We no longer check for 64 bit OS as the PSSS32 (32 bit version) also works on 64 bit systems
        Select Case osvi.Version.Major
            ' Any major version above 6 is accepted without looking at the minor number.
            Case Is > 6
                strMsg = "Newer than Windows 7/8, assume yes"
                ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.None)

            ' For major version 6 the minor number decides: 6.0 is refused and 6.1 or higher is
            ' accepted.
            Case 6
                strMsg = "Windows 7/8/2008r2/2012"
                ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.None)

                ' With a version of 6.0 this returns False, leaving _InitFailed set.
                If osvi.Version.Minor < 1 Then
                    strMsg = "Exit " & ROUTINE_NAME & " - Windows Vista not allowed"
                    ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Outdent)
                    Return False
                End If

            ' Major versions below 6 are refused.
            Case Else
                strMsg = "Exit " & ROUTINE_NAME & " - Pre-Windows (v6) so not supported"
                ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Outdent)
                Return False
        End Select

        osvi = Nothing

        Try
            ' Inside the Try, a missing DLL or entry point shows up as an exception such as
            ' DllNotFoundException and goes to the Catch, not to a status code.
            iRet = SS4WAS_InitialiseLibrary()

            ' Any nonzero status is a failure; silentMode is passed to ReportError to control how
            ' the error is shown.
            If iRet <> 0 Then
                ' Signal error in a way that will be logged
                ReportError("initialising the Northwind SmoothStream WAS Library", " Error Code " & iRet, silentMode)
                strMsg = "Exit " & ROUTINE_NAME & " - Error initialising"
                ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Outdent)
                Return False
            End If

        Catch ex As Exception
            ' Failure through an exception is handled the same way as a nonzero status, and
            ' _InitFailed remains true.
            ReportError("initialising the Northwind SmoothStream WAS Library", ex, silentMode)
            strMsg = "Exit " & ROUTINE_NAME & " - Error during initialise call"
            ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Outdent)
            Return False
        End Try

        ' Debug mode is sent to the library only when it is not zero, and the status the call
        ' returns is ignored, so a failure here does not undo initialisation.
        If debugmode <> 0 Then
            iRet = SS4WAS_SetDebugMode(CShort(debugmode))
        End If

        ' WAS does not require a call to an 'application' dll
        _Initialised = True
        ' Only this success path clears the failure flag that was set on entry.
        _InitFailed = False
        strMsg = "Finish " & ROUTINE_NAME
        ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Outdent)

        Return True

    End Function

#Region "WAS Player Subclass"

    ''' <summary>
    ''' Builds a display name for a device and output pair: it reads the raw name from the library,
    ''' then may add a prefix, crop it and append the output pair.
    ''' </summary>
    Public Function GetWasPlayerName(ByVal deviceNumber As Short, ByVal channelsIndex As Short, Optional ByVal includeSMXPrefix As Boolean = True, Optional ByVal cropLongNames As Boolean = True) As String
        Dim strMsg As String
        Const ROUTINE_NAME As String = "modPSSStream4WAS:GetWasPlayerName"
        Dim iRet As Integer
        Dim bufName As String

        strMsg = "Start " & ROUTINE_NAME
        ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Indent)

        ' A failed start-up returns an empty string, which differs from the "<Unknown ...>" text
        ' returned when only the name lookup fails.
        If _InitFailed Then
            strMsg = "Exit " & ROUTINE_NAME & " - WAS Init Had failed"
            ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Outdent)
            Return ""
        End If

        ' Initialise player library if not done already
        If _Initialised = False Then
            ' The library is started on demand with the current debug mode, and silentMode False
            ' so that errors are reported.
            If InitialiseWasLibrary(___BRDebug.DebugMode, False) = False Then
                strMsg = "Exit modPSSStream4WAS:GetWasNumberPlayers - WAS init failed."
                ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Outdent)
                Return ""
            End If

        End If

        ' The native call writes into this buffer, so the string must already have 255 characters;
        ' its length is passed as the limit.
        bufName = New String(Chr(0), 255)
        iRet = SS4WAS_GetDeviceName(deviceNumber, bufName, CType(bufName.Length, Short))

        ' A nonzero status counts as failure. For example, device 3 with index 1 gives "<Unknown
        ' (3:1)>", with no prefix and no suffix.
        If iRet Then
            Dim devName As String = "<Unknown (" & deviceNumber.ToString() & ":" & channelsIndex.ToString() & ")>"

            strMsg = "Exit " & ROUTINE_NAME & " - Couldn't get Device Name " & devName
            ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Outdent)
            Return devName
        End If

        ' The name is cut at the first null character, wherever it is found.
        If bufName.IndexOf(Chr(0)) >= 0 Then
            bufName = bufName.Substring(0, bufName.IndexOf(Chr(0)))
        End If

        ' A name that was all nulls, or empty, is replaced by a placeholder so the result is never
        ' an empty string here.
        If bufName = "" Then
            bufName = "<Unknown Device>"
        End If

        ' The prefix is added before the crop check, so its five characters count toward the
        ' 35-character limit.
        If includeSMXPrefix Then
            bufName = "SMX: " & bufName
        End If

        ' Devices with one output, or a negative status converted to Short, get no crop and no
        ' output suffix; the crop applies only to multi-output devices.
        If CShort(SS4WAS_GetDeviceNumOutputs(deviceNumber)) > 1 Then
            ' Names longer than 35 characters become their first 32 characters plus "...", which
            ' makes them exactly 35 long.
            If cropLongNames And bufName.Length > 35 Then
                bufName = bufName.Substring(0, 32) & "..."
            End If

            ' Channels index *2 +1 and 2
            Dim chIndex As Short = channelsIndex
            ' Short times an Integer literal gives an Integer, so there is no Short overflow;
            ' channelsIndex 0 adds " - Outputs 1+2" and 3 adds " - Outputs 7+8".
            bufName = bufName & " - Outputs " & (chIndex * 2 + 1) & "+" & (chIndex * 2 + 2)

        End If

        strMsg = "Finish " & ROUTINE_NAME & " - " & bufName
        ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Outdent)

        Return bufName

    End Function

    ''' <summary>
    ''' Reports only whether start-up succeeded; it does not start the library.
    ''' </summary>
    Public ReadOnly Property WasInitialised As Boolean
        Get
            Return _Initialised
        End Get
    End Property

    ''' <summary>
    ''' Despite the name, this returns the total number of outputs on matching devices, not a count
    ''' of devices. A device matches when it contains both firstString and secondString and does not
    ''' contain excludeString, each compared case-insensitively in the current culture; an empty
    ''' filter always passes.
    ''' </summary>
    Public ReadOnly Property GetWasNumberPlayers(Optional ByVal firstString As String = "", Optional ByVal secondString As String = "", Optional ByVal excludeString As String = "") As Integer
        Get
            Dim strMsg As String
            Const ROUTINE_NAME As String = "modPSSStream4WAS:GetWasNumberPlayers"
            Dim iPlayer, iOutputs, iOutputCount As Integer

            Dim playerName As String

            strMsg = "Start " & ROUTINE_NAME
            ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Indent)

            ' Returns -1 after an earlier failure but 0 if start-up fails on this call, so callers
            ' see two different failure values.
            If _InitFailed Then
                strMsg = "Exit " & ROUTINE_NAME & " - WAS Init Had failed"
                ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Outdent)
                Return -1
            End If

            ' Initialise player library if not done already
            If _Initialised = False Then
                If InitialiseWasLibrary(___BRDebug.DebugMode, False) = False Then
                    strMsg = "Exit " & ROUTINE_NAME & " - WAS init failed."
                    ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Outdent)
                    Return 0
                End If

            End If

            iOutputCount = 0

            ' The loop runs over every playback device the library reports; a count of zero means
            ' the loop body never runs and 0 is returned.
            For iPlayer = 0 To SS4WAS_GetPlaybackDeviceCount() - 1
                ' The name uses the default prefix, crop and output suffix, so a filter such as
                ' "SMX" or "Outputs" matches against that added text too.
                playerName = GetWasPlayerName(CShort(iPlayer), 0)

                If (firstString = "" OrElse playerName.IndexOf(firstString, StringComparison.CurrentCultureIgnoreCase) >= 0) _
                   AndAlso (secondString = "" OrElse playerName.IndexOf(secondString, StringComparison.CurrentCultureIgnoreCase) >= 0) _
                   AndAlso (excludeString = "" OrElse playerName.IndexOf(excludeString, StringComparison.CurrentCultureIgnoreCase) < 0) Then

                    ' We have a matching player - check the outputs
                    iOutputs = SS4WAS_GetDeviceNumOutputs(CShort(iPlayer))
                    ' Zero or negative output counts are skipped. For example, matching devices
                    ' with 2 and 4 outputs give 6.
                    If iOutputs > 0 Then
                        iOutputCount = iOutputCount + iOutputs
                    End If
                End If

            Next


            strMsg = "Finish " & ROUTINE_NAME
            ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Outdent)

            Return iOutputCount
        End Get
    End Property

    ''' <summary>
    ''' Finds the wave-out device whose name appears inside a WAS device's name, and returns the
    ''' first matching wave-out index or -1.
    ''' </summary>
    Public Function FindMatchingWaveOutDeviceWas(ByVal wasDeviceNumber As Integer) As Integer
        Dim strMsg As String
        Const ROUTINE_NAME As String = "modPSSStream4WAS:FindMatchingWaveOutDeviceWas"

        Dim iDevice As Integer
        Dim wavePlayerName As String

        strMsg = "Start " & ROUTINE_NAME
        ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Indent)

        If _InitFailed Then
            strMsg = "Exit " & ROUTINE_NAME & " - WAS Init Had failed"
            ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Outdent)
            Return -1
        End If

        ' Numbers of 1000 or more are encoded: subtracting 1000 and integer-dividing by 100 gives
        ' the device, so 1203 becomes 203 \ 100 = 2.
        If wasDeviceNumber >= 1000 Then
            wasDeviceNumber = CInt(wasDeviceNumber - 1000) \ 100
        End If

        ' Initialise player library if not done already
        If _Initialised = False Then
            If InitialiseWasLibrary(___BRDebug.DebugMode, False) = False Then
                strMsg = "Exit " & ROUTINE_NAME & " - WAS init failed."
                ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Outdent)
                Return -1
            End If

        End If

        ' Only the upper bound is checked here; a number equal to or above the device count
        ' returns -1.
        If wasDeviceNumber >= SS4WAS_GetPlaybackDeviceCount() Then
            strMsg = "Exit " & ROUTINE_NAME & " - Device number out of range"
            ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Outdent)
            Return -1
        End If


        ' No prefix and no cropping, so the full library name is compared; a multi-output device
        ' still has the " - Outputs 1+2" suffix for index 0.
        wavePlayerName = GetWasPlayerName(CShort(wasDeviceNumber), 0, False, False)

        ' Wave-out devices are tried in index order, and the first whose name is contained in the
        ' WAS name wins.
        For iDevice = 0 To MultimediaApi.waveOutGetNumDevs() - 1
            ' The wave-out name is searched for inside the WAS name, not the other way round, so a
            ' short wave name can match a longer WAS name.
            Dim waveInName As String = MultimediaApi.GetWaveOutDeviceName(iDevice)

            ' Make sure we have a player name
            If waveInName > "" Then

                ' get the player name, minus the device and output bits
                ' Look for a match in the player name @ start (position 0) WAS device can be shorter tha Wave device
                ' check if the player name from Wave in the portion of the WAS name in the first N characters (length of Player Name)
                ' need to adjust it as Wave names are limited to 32 characters wheras WAS names can be longer

                If (wavePlayerName.IndexOf(waveInName, 0, StringComparison.InvariantCultureIgnoreCase) >= 0) Then
                    strMsg = "Finish " & ROUTINE_NAME & ": Matching Waveout " & iDevice.ToString() & " : " & waveInName
                    ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Outdent)
                    Return iDevice
                End If

            End If

        Next iDevice

        strMsg = "Finish " & ROUTINE_NAME
        ___BRDebug.Append(strMsg, DebugMode.Normal, DebugIndent.Outdent)

        Return -1

    End Function

    ''' <summary>
    ''' Only WAS devices are supported; each other device type returns an empty string, and WAS
    ''' names come back without prefix or cropping.
    ''' </summary>
    Public Function GetPlayerDeviceName(ByVal deviceType As Multimedia5Shared.MediaDeviceTypeEnum, ByVal deviceIndex As Short, ByVal deviceSubIndex As Short) As String

        Select Case deviceType
            Case Multimedia5Shared.MediaDeviceTypeEnum.WasDevice
                Return GetWasPlayerName(deviceIndex, deviceSubIndex, False, False)

            Case Else
                Return ""
        End Select

    End Function


#End Region

End Module
End Namespace
