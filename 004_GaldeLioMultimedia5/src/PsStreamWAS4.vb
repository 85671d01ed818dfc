' Wraps a native streaming-audio library through P/Invoke declarations and adds one-shot library
' start-up plus helpers that name playback devices, count available players and map a device to a
' waveOut index. The module-level flags _Initialised and _InitFailed are checked by every helper
' before any native call, and InitialiseWasLibrary is called on demand, so the native library is
' started at most once and a failed start is not retried. GetWasNumberPlayers and
' FindMatchingWaveOutDeviceWas both get device names through GetWasPlayerName, then filter them by
' substring or compare them against waveOut device names. Native calls return an integer code,
' which InitialiseWasLibrary treats as success only when it is zero.
Imports System.Runtime.InteropServices

Public Module PsStreamWas4

	' Constants
	Public Const PLAYBACK As Short = 0
	Public Const RECORD As Short = 1

	''' <summary>
	''' Channel-pair indices: GetWasPlayerName turns index n into the output numbers 2n+1 and 2n+2,
	''' so CHANNELS_56 = 2 gives "Outputs 5+6".
	''' </summary>
	Public Const CHANNELS_12 As Short = 0
	Public Const CHANNELS_34 As Short = 1
	Public Const CHANNELS_56 As Short = 2
	Public Const CHANNELS_78 As Short = 3

	' Types
	Public Enum WasPlayer4StateEnum
		Empty
		Closed
		Initialised
		[Open]
		Cued
		Playing
		Paused
		Stopped
		Terminated
		''' <summary>
		''' Unknown shares the value 0 with Empty, so a state of 0 read back from the library
		''' matches both names.
		''' </summary>
		Unknown = Empty
	End Enum

	Public Enum WASPlayer4ErrorEnum
		Ok = 0
		''' <summary>
		''' NoError is an alias with the same value as Ok, so either name can be compared against a
		''' zero result.
		''' </summary>
		NoError = Ok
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

	Public Enum WasPlayer4LoopPositionEnum As Short
		psBeforeStart = 1
		psDuring = 2
		psAfterEnd = 3
		''' <summary>
		''' The names without the ps prefix are aliases holding the same values, so the two naming
		''' styles compare equal.
		''' </summary>
		BeforeStart = psBeforeStart
		During = psDuring
		AfterEnd = psAfterEnd
	End Enum

	Public Enum WasPlayer4LoopExitTypeEnum As Integer
		psNone = 0
		psPlayedToEnd = 1
		psExited = 2
	End Enum

	' Variables
	Private _Initialised As Boolean
	''' <summary>
	''' Set to True at the start of each initialisation attempt and cleared only on full success, so
	''' any early return leaves it True and every later helper call exits at once.
	''' </summary>
	Private _InitFailed As Boolean

	' Dll imports
	<DllImport("PSSStream4WAS", EntryPoint:="InitialiseLibrary", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_InitialiseLibrary() As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="TerminateLibrary", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_TerminateLibrary() As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="SetDebugMode", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_SetDebugMode(DebugMode As Short) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="CreatePlayer", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_CreatePlayer() As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="InitialisePlayer", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_InitialisePlayer(PlayerNumber As Short, DeviceNumber As Short, ChannelsIndex As Short) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="ClosePlayer", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_ClosePlayer(PlayerNumber As Short) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="TerminatePlayer", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_TerminatePlayer(PlayerNumber As Short) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="GetPlayerSampleRate", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_GetSampleRate(PlayerNumber As Short, ByRef Rate As Int32) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="GetPlayerNumSamples", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_GetNumSamples(PlayerNumber As Short, ByRef NumSamples As Int32) As Integer
	End Function

	''' <summary>
	''' Start and end are passed ByRef, so the native side receives pointers to the two Int32 values
	''' rather than the values themselves.
	''' </summary>
	<DllImport("PSSStream4WAS", EntryPoint:="SetLoopMarks", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_SetLoopMarks(PlayerNumber As Short, ByRef StartMs As Int32, ByRef EndMs As Int32, NumRepeats As Int32) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="ExitLoop", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_ExitLoop(PlayerNumber As Short) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="ClearLoopMarks", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_ClearLoopMarks(PlayerNumber As Short) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="GetLoopInfo", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_GetLoopInformation(PlayerNumber As Short, ByRef Status As Short, ByRef loopsDone As Short, ByRef loopsRemaining As Short, ByRef exitType As Short) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="OpenPlayer", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_OpenPlayer(PlayerNumber As Short, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef Filepath As String) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="CuePlayer", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_CuePlayer(PlayerNumber As Short) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="PlayPlayer", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_PlayPlayer(PlayerNumber As Short) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="PausePlayer", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_PausePlayer(PlayerNumber As Short) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="StopPlayer", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_StopPlayer(PlayerNumber As Short) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="SeekMsPlayer", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_SeekMsPlayer(PlayerNumber As Short, Milliseconds As Int32) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="SetVolumePlayer", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_SetVolumePlayer(PlayerNumber As Short, VolumePercent As Short) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="GetPlayerDevicePeak", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_GetPlayerDevicePeak(PlayerNumber As Short, ByRef PeakLeft As Single, ByRef PeakRight As Single) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="GetPlayerBufferPeak", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_GetPlayerBufferPeak(PlayerNumber As Short, ByRef PeakLeft As Single, ByRef PeakRight As Single) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="GetPlayerState", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_GetPlayerState(PlayerNumber As Short, ByRef State As Short) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="GetPlaybackDeviceCount", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_GetPlaybackDeviceCount() As Integer
	End Function

	''' <summary>
	''' GetWasPlayerName passes a 255-character buffer pre-filled with Chr(0) together with its
	''' length, then crops the result at the first null.
	''' </summary>
	<DllImport("PSSStream4WAS", EntryPoint:="GetDeviceName", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_GetDeviceName(DeviceNumber As Short, <MarshalAs(UnmanagedType.AnsiBStr)> ByRef buf As String, BufLen As Short) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="GetDeviceGUID", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_GetDeviceGUID(index As Short, <MarshalAs(UnmanagedType.AnsiBStr)> ByRef buf As String, BufLen As Short) As Integer
	End Function


	''' <summary>
	''' Unlike the other device calls, the device index here is returned as the function result
	''' instead of through a ByRef argument.
	''' </summary>
	<DllImport("PSSStream4WAS", EntryPoint:="GetDeviceIndex", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_GetDeviceIndex(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef GUID As String) As Integer
	End Function

	''' <summary>
	''' The output count comes back as the function result; GetWasNumberPlayers adds only positive
	''' results, so zero or negative values add nothing.
	''' </summary>
	<DllImport("PSSStream4WAS", EntryPoint:="GetDeviceNumOutputs", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_GetDeviceNumOutputs(DeviceNumber As Short) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="GetDeviceFormat", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_GetDeviceFormat(DeviceNumber As Short, ByRef Freq As Int32, ByRef Bitrate As Int32, ByRef Channels As Int32) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="GetPlayerPositionMs", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_GetPlayerPositionMs(PlayerNumber As Short, ByRef Position As Int32) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="GetTotalLengthPlayer", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_GetTotalLengthPlayer(PlayerNumber As Short, ByRef Length As Int32) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="GetPlayerBufferCount", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_GetBufferCount(PlayerNumber As Short, ByRef BufferCount As Short) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="GetPlayerBufferSize", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_GetBufferSize(PlayerNumber As Short, ByRef BufferSize As Int32) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="SetPlayerBufferCount", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_SetBufferCount(PlayerNumber As Short, BufferCount As Short) As Integer
	End Function

	<DllImport("PSSStream4WAS", EntryPoint:="SetPlayerBufferSize", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
	Public Function SS4WAS_SetBufferSize(PlayerNumber As Short, BufferSize As Int32) As Integer
	End Function

	' Initialisation
	Public Function InitialiseWasLibrary(requestedDebugMode As DebugMode, silentMode As Boolean) As Boolean
		' Returns True when the native library is ready and False otherwise, passing silentMode to
		' ReportError when the native call fails or throws.
		Const THIS_PROC As String = "modPSSStream4WAS:InitialiseWasLibrary"

		' Initialise only once
		___BRDebug.Append("Start " & THIS_PROC, DebugMode.Normal, DebugIndent.Indent)

		' A repeat call after success returns at once without touching the native library, so
		' requestedDebugMode from a later call is ignored.
		If _Initialised Then
			___BRDebug.Append("Exit " & THIS_PROC & " - Already initialised", DebugMode.Normal, DebugIndent.Outdent)
			Return True
		End If

		If _InitFailed Then
			___BRDebug.Append("Exit " & THIS_PROC & " - Initialise already failed", DebugMode.Normal, DebugIndent.Outdent)
			Return False
		End If

		' Setting the failure flag before the checks means every Return False below leaves the
		' module in the failed state; it is cleared again only at the end.
		_InitFailed = True

		' Bail if VS2015 runtime libraries are not installed
		If Not ___BRGeneral.CheckAndPromptForVS2015Runtimes("PSSStream4WAS") Then
			___BRDebug.Append("Exit modPSSStream4WAS:VS 2015 runtimes not detected", DebugMode.Normal, DebugIndent.Outdent)
			Return False
		End If

		' Check to see whether the OS is compatible
		With Environment.OSVersion()
			If .Platform <> PlatformID.Win32NT Then
				___BRDebug.Append("Exit " & THIS_PROC & " - Not Windows NT based", DebugMode.Normal, DebugIndent.Outdent)
				Return False
			End If

			' Version gate: any major version above 6 passes, major 6 needs minor 1 or higher, and
			' anything lower is rejected; for example 6.0 fails, while 6.1 and 10.0 pass.
			Select Case .Version.Major
				Case Is > 6
					___BRDebug.Append("Newer than Windows 7/8, assume yes", DebugMode.Normal, DebugIndent.None)
				Case 6
					___BRDebug.Append("Windows 7/8/2008r2/2012", DebugMode.Normal, DebugIndent.None)

					If .Version.Minor < 1 Then
						___BRDebug.Append("Exit " & THIS_PROC & " - Windows Vista not allowed", DebugMode.Normal, DebugIndent.Outdent)
						Return False
					End If

				Case Else
					___BRDebug.Append("Exit " & THIS_PROC & " - Pre-Windows (v6) so not supported", DebugMode.Normal, DebugIndent.Outdent)
					Return False
			End Select

		End With

		' Initialise
		Try
			' The native call sits inside Try so that a missing DLL or entry point, which surfaces
			' as an exception at the first call, is reported and turned into False instead of
			' propagating.
			Dim result As Integer = SS4WAS_InitialiseLibrary()
			If result <> 0 Then
				___BRDebug.ReportError("initialising the PrinoVik SmoothStream WAS Library",
									  " Error Code " & CStr(result), silentMode)

				___BRDebug.Append("Exit " & THIS_PROC & " - Error initialising", DebugMode.Normal, DebugIndent.Outdent)
				Return False
			End If
		Catch ex As Exception
			___BRDebug.ReportError("initialising the PrinoVik SmoothStream WAS Library", ex, silentMode)
			___BRDebug.Append("Exit " & THIS_PROC & " - Error during initialise call", DebugMode.Normal, DebugIndent.Outdent)
			Return False
		End Try

		' Set debug mode if needed
		If requestedDebugMode <> DebugMode.Off Then SS4WAS_SetDebugMode(CShort(requestedDebugMode))

		' Both flags change only here, after every check and the native call have succeeded.
		_Initialised = True
		_InitFailed = False

		___BRDebug.Append("Finish " & THIS_PROC, DebugMode.Normal, DebugIndent.Outdent)
		Return True
	End Function

	Public Function GetWasPlayerName(deviceNumber As Short, channelsIndex As Short,
									 Optional includeSMXPrefix As Boolean = True,
									 Optional cropLongNames As Boolean = True) As String

		' Returns "" when initialisation has failed, a placeholder built from the two indices when
		' the native name lookup fails, and otherwise the cropped device name with an optional
		' prefix and an outputs suffix.
		Const THIS_PROC As String = "modPSSStream4WAS:GetWasPlayerName"

		' Is player name read?
		___BRDebug.Append("Start " & THIS_PROC, DebugMode.Normal, DebugIndent.Indent)

		If _InitFailed Then
			___BRDebug.Append("Exit " & THIS_PROC & " - WAS Init Had failed", DebugMode.Normal, DebugIndent.Outdent)
			Return ""
		End If

		' Initialises lazily with the current debug mode and silentMode False, so a failure here
		' is reported to the user.
		If Not _Initialised AndAlso Not InitialiseWasLibrary(___BRDebug.DebugMode, False) Then
			___BRDebug.Append("Exit modPSSStream4WAS:GetWasNumberPlayers - WAS init failed.", DebugMode.Normal, DebugIndent.Outdent)
			Return ""
		End If

		Dim name As String = New String(Chr(0), 255)
		' CShort(name.Length) is 255, which tells the native side how much room the buffer has.
		Dim result As Integer = SS4WAS_GetDeviceName(deviceNumber, name, CShort(name.Length))

		' Didn't get the name
		If result <> 0 Then
			' For example, device 3 with channel index 1 gives "<Unknown (3:1)>"; no prefix is
			' added on this path.
			Dim notfound As String = "<Unknown (" & deviceNumber.ToString & ":" & channelsIndex.ToString & ")>"

			___BRDebug.Append("Exit " & THIS_PROC & " - Couldn't get Device Name " & notfound, DebugMode.Normal, DebugIndent.Outdent)
			Return notfound
		End If

		' Crop at first char(0)
		If name.IndexOf(Chr(0)) >= 0 Then
			name = name.Substring(0, name.IndexOf(Chr(0)))
		End If
		' The placeholder is applied before the prefix, so an empty name with the prefix enabled
		' becomes "SMX: <Unknown Device>".
		If name = "" Then name = "<Unknown Device>"
		If includeSMXPrefix Then name = "SMX: " & name

		' Now add the output channel numbers
		Dim numOutputs As Short = CShort(SS4WAS_GetDeviceNumOutputs(deviceNumber))
		' Single-output devices get no suffix and are never cropped.
		If numOutputs > 1 Then
			' Crop if necessary
			If cropLongNames And name.Length > 35 Then
				name = name.Substring(0, 32) & "..."
			End If

			' Add channel numbers
			Select Case channelsIndex
				' The only branch is Case Else, so every channel index gets a suffix; for example,
				' index 1 gives " - Outputs 3+4".
				Case Else : name = name & " - Outputs " & (channelsIndex * 2 + 1) & "+" & (channelsIndex * 2 + 2)
			End Select
		End If

		___BRDebug.Append("Finish " & THIS_PROC & " - " & name, DebugMode.Normal, DebugIndent.Outdent)
		Return name
	End Function

	Public ReadOnly Property WasInitialised As Boolean
		Get
			Return _Initialised
		End Get
	End Property

	''' <summary>
	''' Returns -1 if an earlier initialisation failed, 0 if initialisation fails now, and otherwise
	''' the summed output counts of the matching devices.
	''' </summary>
	Public ReadOnly Property GetWasNumberPlayers(Optional firstString As String = "", Optional secondString As String = "", Optional excludeString As String = "") As Integer
		Get
			Const THIS_PROC As String = "modPSSStream4WAS:GetWasNumberPlayers"

			___BRDebug.Append("Start " & THIS_PROC, DebugMode.Normal, DebugIndent.Indent)

			' Has it already been setup and is just unchanged
			If _InitFailed Then
				___BRDebug.Append("Exit " & THIS_PROC & " - WAS Init Had failed", DebugMode.Normal, DebugIndent.Outdent)
				Return -1
			End If

			' Initialise library here?
			If Not _Initialised AndAlso Not InitialiseWasLibrary(___BRDebug.DebugMode, False) Then
				___BRDebug.Append("Exit " & THIS_PROC & " - WAS init failed.", DebugMode.Normal, DebugIndent.Outdent)
				Return 0
			End If

			Dim playerCount As Integer
			Dim DeviceNames As String
			Dim outputCount As Integer
			' The device count is read once when the loop starts; a count of zero or less means
			' the loop body never runs and the result is 0.
			For DeviceCount As Integer = 0 To SS4WAS_GetPlaybackDeviceCount() - 1
				' Names are built with channel index 0 and the default prefix and cropping, so the
				' filter strings are matched against text such as "SMX: " plus a possibly cropped
				' name plus " - Outputs 1+2".
				DeviceNames = GetWasPlayerName(CShort(DeviceCount), 0)

				' Check to see if we only want certain matching names
				If firstString = "" OrElse DeviceNames.IndexOf(firstString, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
					' So only needs to match one of the strings
					If secondString = "" OrElse DeviceNames.IndexOf(secondString, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
						' Exclude certain strings
						If excludeString = "" OrElse DeviceNames.IndexOf(excludeString, StringComparison.CurrentCultureIgnoreCase) < 0 Then
							outputCount = SS4WAS_GetDeviceNumOutputs(CShort(DeviceCount))
							' Each device adds its whole output count, so a device reporting 4
							' outputs raises the total by 4.
							If outputCount > 0 Then playerCount = playerCount + outputCount
						End If
					End If
				End If ' First string
			Next

			___BRDebug.Append("Finish " & THIS_PROC, DebugMode.Normal, DebugIndent.Outdent)
			Return playerCount

		End Get
	End Property

	''' <summary>
	''' Returns the first waveOut index whose name appears inside the device's full name, or -1 when
	''' initialisation fails, the device number is out of range or nothing matches.
	''' </summary>
	Public Function FindMatchingWaveOutDeviceWas(wasDeviceNumber As Int32) As Int32
		Const THIS_PROC As String = "modPSSStream4WAS:FindMatchingWaveOutDeviceWas"
		___BRDebug.Append("Start " & THIS_PROC, DebugMode.Normal, DebugIndent.Indent)

		If _InitFailed Then
			___BRDebug.Append("Exit " & THIS_PROC & " - WAS Init Had failed", DebugMode.Normal, DebugIndent.Outdent)
			Return -1
		End If

		' Numbers of 1000 and above are reduced by integer division before use; for example, 1205
		' gives (1205 - 1000) \ 100 = 2. This runs before the initialisation check.
		If wasDeviceNumber >= 1000 Then wasDeviceNumber = (wasDeviceNumber - 1000) \ 100
		If Not _Initialised AndAlso Not InitialiseWasLibrary(___BRDebug.DebugMode, False) Then
			___BRDebug.Append("Exit " & THIS_PROC & " - WAS init failed.", DebugMode.Normal, DebugIndent.Outdent)
			Return -1
		End If

		' Deal with invalid passed device i.e from non-settings app like JukeBox5
		If wasDeviceNumber >= SS4WAS_GetPlaybackDeviceCount() Then
			___BRDebug.Append("Exit " & THIS_PROC & " - Invalid device number", DebugMode.Normal, DebugIndent.Outdent)
			Return -1
		End If

		' Prefix and cropping are turned off so the comparison sees the full native name.
		Dim wasName As String = GetWasPlayerName(CShort(wasDeviceNumber), 0, False, False)
		Dim waveOutName As String

		For counter As Int32 = 0 To MultimediaApi.waveOutGetNumDevs() - 1
			' Get the name of the waveOut device and also which one is the default,
			' so the selective waveOut menu can highlight it.
			waveOutName = MultimediaApi.GetWaveOutDeviceName(counter)

			' An empty waveOut name is skipped, because an empty string would match any name; the
			' comparison ignores case using the invariant culture, and the lowest matching index
			' wins.
			If waveOutName > "" AndAlso wasName.IndexOf(waveOutName, 0, StringComparison.InvariantCultureIgnoreCase) >= 0 Then
				___BRDebug.Append("Finish " & THIS_PROC & ": Matching Waveout " & counter.ToString & " : " & waveOutName, DebugMode.Normal, DebugIndent.Outdent)
				Return counter
			End If
		Next

		___BRDebug.Append("Finish " & THIS_PROC, DebugMode.Normal, DebugIndent.Outdent)
		Return -1

	End Function

	''' <summary>
	''' Only the WAS device type is resolved, with the sub-index used as the channel index and no
	''' prefix or cropping; every other type returns "".
	''' </summary>
	Public Function GetPlayerDeviceName(deviceType As Multimedia5Shared.MediaDeviceTypeEnum, deviceIndex As Short, deviceSubIndex As Short) As String
		Select Case deviceType
			Case Multimedia5Shared.MediaDeviceTypeEnum.WAS : Return GetWasPlayerName(deviceIndex, deviceSubIndex, False, False)
		End Select

		Return ""
	End Function

End Module
