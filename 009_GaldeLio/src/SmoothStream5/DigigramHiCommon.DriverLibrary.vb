' Loads the driver library into the shared handle hInstPCX, which FCT_PcxDll_Free later releases,
' and builds display names for output channel pairs from board names the driver reports.
Option Strict Off
Option Explicit On

imports System.Runtime.InteropServices

Namespace SmoothStream5
Partial Module DigigramHiCommon

'---------------- Misc ------------------

Public Const TOOL_ETHERSOUND_PRESENT_MASK As Decimal = 131072D
Public Const TOOL_MIC_IN_MIXED_PRESENT_MASK As Decimal = 65536D

Sub FCT_PcxDll_Free()
    FreeLibrary(hInstPCX)
End Sub

''' <summary>
''' Returns False on failure and warns the user only when SilentMode is False.
''' </summary>
Function FCT_PcxDll_Load(ByRef SilentMode As Boolean) As Boolean
    Dim Result As Integer
	Dim LibName As String = "PCXTL2NP.DLL"

    hInstPCX = LoadLibrary(LibName)
    If hInstPCX <> 0 Then
        FCT_PcxDll_Load = True
    Else
        If SilentMode = False Then
            MsgBox("The Digigram Driver Library '" & LibName & "' could not be loaded!", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation)
        End If
        Result = GetLastError()
        FCT_PcxDll_Load = False
    End If

End Function

Public Function GetDigigramOutputName(ByRef ChannelPair As Short) As String
	Dim strtmp As String = Strings.Space(256)

	' Pair numbers map to odd indexes, e.g. pair 3 gives (3-1)*2+1 = 5; strtmp supplies 256 spaces
	' to receive the name.
	If TOOLGetBoardName(CShort((ChannelPair - 1)*2+1), 0, Len(strtmp), strtmp) = 0 Then	' get output board pair name
		' A zero result falls back to a generic numbered name.
		strtmp = "Digigram Channel Out " & ChannelPair	' indicate programmatic names
	Else
		strtmp = "Digigram " & ParseLine(strtmp, 1, vbNullChar, 0, True, True) & " Out " & ChannelPair & " (Native)"	' Name introduced in DigigramLib
	End If
	GetDigigramOutputName = strtmp
End Function

End Module
End Namespace
