''' <summary>
''' Wraps the Win32 private profile API so callers can read and write single keys and whole sections
''' of one INI file, whose path is fixed at construction. Each write calls a kernel32 declaration in
''' the nested NativeMethods class. It then logs the API result and the last error code through
''' ___BRDebug, and calls Flush so the system writes its cached copy of the file out. Reads go
''' straight to the same API. A section read returns the raw null-separated text, which
''' ReadSectionAsStringArray splits into entries, and booleans are stored as the integers 1 and 0.
''' </summary>
Public Class cINIFile
    ''' <summary>
    ''' Data replaces the whole section: the API expects key=value entries separated by null
    ''' characters, and keys not present in Data are removed from the section.
    ''' </summary>
    Public Function WriteSection(ByRef SectionName As String, ByRef Data As String) As Boolean
        Dim nReturn As Integer = 0
        ' Any null characters in the section name show up in the log as a run of dots.
        ___BRDebug.EnterMethod(SectionName.Replace(vbNullChar, "....."))
        'Don't have to specify the size of the section data
        nReturn = NativeMethods.WritePrivateProfileSection(SectionName, Data, mstrFilename)
        ___BRDebug.Append("Return value : " & nReturn.ToString() & ",error code : " & NativeMethods.GetLastError().ToString())
        Flush()
        ___BRDebug.ExitMethod()
        ' The API returns zero when the write fails, so any other value is reported as True.
        Return nReturn <> 0
    End Function
    Public Function WriteString(ByRef Section As String, ByRef Key As String, ByRef Value As String) As Boolean
        Dim nReturn As Integer = 0

        ___BRDebug.EnterMethod(Section & "," & Key & "," & Value)
        nReturn = NativeMethods.WritePrivateProfileString(Section, Key, Value, mstrFilename)

        ___BRDebug.Append("Return value : " & nReturn.ToString() & ",error code : " & NativeMethods.GetLastError().ToString())
        ' Flushing after every write makes the change reach the file before the method returns.
        Flush()
        ___BRDebug.ExitMethod()

        Return nReturn <> 0
    End Function
    Public Function ReadString(ByRef Section As String, ByRef Key As String, ByRef [Default] As String) As String
        Dim sReturn As String = ""
        Dim nResult As Integer
        Dim sb As System.Text.StringBuilder
        ___BRDebug.EnterMethod(Section & "," & Key & "," & [Default])
        nResult = 0
        sb = New System.Text.StringBuilder(256)

        ' The API copies at most Capacity characters including its terminating null, so values
        ' longer than 255 characters come back cut short; a missing key yields the Default text
        ' instead.
        nResult = NativeMethods.GetPrivateProfileString(Section, Key, [Default], sb, sb.Capacity, mstrFilename)
        ___BRDebug.Append("Read " & nResult.ToString() & " chars, error code : " & NativeMethods.GetLastError().ToString())
        ' The count excludes the terminating null, so an empty value, or a missing key with an
        ' empty Default, leaves sReturn as the empty string.
        If (nResult > 0) Then
            sReturn = Left(sb.ToString, nResult)
        End If
        ___BRDebug.ExitMethod(sReturn)

        Return sReturn
    End Function
    Public Function WriteInteger(ByRef Section As String, ByRef Key As String, ByRef Value As Integer) As Boolean
        Dim nReturn As Integer = 0
        ___BRDebug.EnterMethod(Section & "," & Key & "," & Value)
        nReturn = NativeMethods.WritePrivateProfileString(Section, Key, Value.ToString(), mstrFilename)
        ___BRDebug.Append("Return value : " & nReturn.ToString() & ",error code : " & NativeMethods.GetLastError().ToString())
        Flush()
        ___BRDebug.ExitMethod()
        Return nReturn <> 0
    End Function
    Public Function ReadInteger(ByRef Section As String, ByRef Key As String, ByRef [Default] As Integer) As Integer
        ' The API returns Default only when the key is absent; unlike the other methods, this one
        ' does no logging.
        Return NativeMethods.GetPrivateProfileInt(Section, Key, [Default], mstrFilename)
    End Function
    Public Function WriteBoolean(ByRef Section As String, ByRef Key As String, ByRef Value As Boolean) As Boolean
        Dim nReturn As Integer = 0
        ___BRDebug.EnterMethod(Section & "," & Key & "," & Value)
        ' In Visual Basic True is -1, so -(Value = True) gives 1 for True and 0 for False; the
        ' integer becomes the text "1" or "0" for the string parameter.
        nReturn = NativeMethods.WritePrivateProfileString(Section, Key, (-(Value = True)), mstrFilename)
        ___BRDebug.Append("Return value : " & nReturn.ToString() & ",error code : " & NativeMethods.GetLastError().ToString())
        Flush()
        ___BRDebug.ExitMethod()
        Return nReturn <> 0
    End Function
    Public Function ReadBoolean(ByRef Section As String, ByRef Key As String, ByRef [Default] As Boolean) As Boolean
        Dim Ret As Boolean
        ___BRDebug.EnterMethod(Section & "," & Key & "," & [Default])
        ' The default goes through the same 1/0 conversion, and only a stored value of exactly 1
        ' reads as True, so a value such as 2 gives False.
        Ret = NativeMethods.GetPrivateProfileInt(Section, Key, (-([Default] = True)), mstrFilename) = 1
        ___BRDebug.ExitMethod()
        Return Ret
    End Function
    Public Function ReadSectionAsStringArray(ByRef Section As String) As String()
        Dim sData As String
        Dim saReturn() As String

        sData = ReadSectionAsString(Section)
        ' Adjacent null pairs are removed before splitting, so for "a=1", null, "b=2" the split
        ' gives two elements, while an empty section gives one empty string.
        sData = sData.Replace(vbNullChar & vbNullChar, "")
        saReturn = Split(sData, vbNullChar)

        Return saReturn
    End Function
    Public Function ReadSectionAsString(ByRef Section As String) As String
        Dim nResult As Integer
        Dim bReadByte As Byte
        Dim chReadChar As Char
        Dim hBuffer As IntPtr
        Dim sBuffer As String = ""
        Dim sReturn As String = ""
        Dim baReturn() As Byte
        'Allocate enough ram
        hBuffer = Runtime.InteropServices.Marshal.AllocHGlobal(Runtime.InteropServices.Marshal.SystemDefaultCharSize * 10000)
        'We could have used Pointer object and more code, but this is easier
        nResult = NativeMethods.GetPrivateProfileSection(Section, hBuffer, 10000, mstrFilename)
        ' nResult counts characters, including the nulls between entries.
        sBuffer = Runtime.InteropServices.Marshal.PtrToStringAuto(hBuffer, nResult)

        ReDim baReturn(Runtime.InteropServices.Marshal.SizeOf(chReadChar) * 20000)
        'Characters are returned as read, without converting the encoding
        sReturn = sBuffer
        'Free ram
        Runtime.InteropServices.Marshal.FreeHGlobal(hBuffer)
        Return sReturn
    End Function
    Private Sub Flush()
        Dim sSection As String = Nothing
        Dim sKey As String = Nothing
        Dim sValue As String = Nothing
        Dim sFileName As String = mstrFilename
        ' Passing Nothing for section, key and value asks the API to flush its cached copy of the
        ' file rather than write an entry.
        NativeMethods.WritePrivateProfileString(sSection, sKey, sValue, sFileName)
    End Sub
    Public Sub New(ByVal Filename As String)
        ' If the path has no directory, the profile API looks for the file in the Windows
        ' directory, not the current directory.
        mstrFilename = Filename
    End Sub
    Public ReadOnly Property FileName() As String
        Get
            Return mstrFilename
        End Get
    End Property
    Private mstrFilename As String
    ''' <summary>
    ''' Declare Auto lets the runtime pick the ANSI or Unicode entry point and marshal strings to
    ''' match; the StringBuilder and IntPtr parameters are buffers owned by the caller that the API
    ''' fills.
    ''' </summary>
    Private Class NativeMethods
        Public Declare Auto Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileString" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As Text.StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Public Declare Auto Function WritePrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileString" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
        Public Declare Auto Function GetPrivateProfileInt Lib "kernel32.dll" Alias "GetPrivateProfileInt" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer

        Public Declare Auto Function GetPrivateProfileSection Lib "kernel32.dll" Alias "GetPrivateProfileSection" (ByVal lpAppName As String, ByVal lpReturnedString As IntPtr, ByVal nSize As Integer, ByVal lpFilename As String) As Integer
        ' Write data to the INI File
        Public Declare Auto Function WritePrivateProfileSection Lib "kernel32.dll" Alias "WritePrivateProfileSection" (ByVal lpAppName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
        ' Used to get last error code from the system
        Public Declare Function GetLastError Lib "kernel32" () As Integer
    End Class
End Class
