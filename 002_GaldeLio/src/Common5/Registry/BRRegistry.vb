Imports Microsoft.Win32

Namespace Common5
''' <summary>
''' Reading and writing settings in the registry (HKEY_CURRENT_USER, HKEY_LOCAL_MACHINE, or the
''' 32-bit view of HKEY_LOCAL_MACHINE). Reads give the default when the key or value is missing
''' or cannot be read.
''' </summary>
Public Module BRRegistry

    ''' <summary>
    ''' HKEY_LOCAL_MACHINE_WOW selects the 32-bit registry view of the machine hive.
    ''' </summary>
    Public Enum HiveConstants As Integer
        HKEY_CURRENT_USER = 1
        HKEY_LOCAL_MACHINE = 2
        HKEY_LOCAL_MACHINE_WOW = 3
    End Enum

    ''' <summary>Result of KeyExists; every failure is negative.</summary>
    Public Enum KeyExistsReturnCode As Integer
        Exists = 0
        DoesNotExist = -1
        AccessDenied = -2
    End Enum

    ''' <summary>
    ''' OpenHive maps any value other than 1 and 3, including undefined ones such as 0, to the
    ''' machine hive in the default view. RegistryView.Default is the process's own bitness, while
    ''' Registry32 forces the 32-bit view even from a 64-bit process.
    ''' </summary>
    Private Function OpenHive(hive As HiveConstants) As RegistryKey
        Select Case hive
            Case HiveConstants.HKEY_CURRENT_USER : Return RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegistryView.Default)
            Case HiveConstants.HKEY_LOCAL_MACHINE_WOW : Return RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32)
            Case Else : Return RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Default)
        End Select
    End Function

    ''' <summary>
    ''' Only security and unauthorized-access exceptions become AccessDenied; any other exception
    ''' reaches the caller.
    ''' </summary>
    Public Function KeyExists(hive As HiveConstants, keyName As String) As KeyExistsReturnCode
        Try
            ' OpenSubKey returns Nothing for a missing key. Using accepts Nothing, so both handles
            ' are released on every path.
            Using baseKey = OpenHive(hive), key = baseKey.OpenSubKey(keyName)
                Return If(key Is Nothing, KeyExistsReturnCode.DoesNotExist, KeyExistsReturnCode.Exists)
            End Using
        Catch ex As Exception When TypeOf ex Is Security.SecurityException OrElse TypeOf ex Is UnauthorizedAccessException
            Return KeyExistsReturnCode.AccessDenied
        End Try
    End Function

    ''' <summary>
    ''' ReadValue returns Nothing both for a missing key or value and for any exception, which is
    ''' logged at maximum debug level. The typed readers therefore fall back to their defaults
    ''' without telling these cases apart.
    ''' </summary>
    Private Function ReadValue(hive As HiveConstants, keyName As String, valueName As String) As Object
        Try
            Using baseKey = OpenHive(hive), key = baseKey.OpenSubKey(keyName)
                Return key?.GetValue(valueName)
            End Using
        Catch ex As Exception
            ___BRDebug.Append($"Registry {hive}\{keyName}\{valueName} not read: {ex.Message}", DebugMode.Maximum, DebugIndent.None)
            Return Nothing
        End Try
    End Function

    Public Function ReadString(hive As HiveConstants, keyName As String, valueName As String, Optional defaultValue As String = "") As String
        Dim value = ReadValue(hive, keyName, valueName)
        Return If(value Is Nothing, defaultValue, value.ToString())
    End Function

    Public Function ReadDWord(hive As HiveConstants, keyName As String, valueName As String, Optional defaultValue As Integer = 0) As Integer
        Dim value = ReadValue(hive, keyName, valueName)
        ' Only a boxed Integer, which is how a DWORD value comes back, is accepted. A string "5"
        ' or a QWORD (Long) yields defaultValue.
        Return If(TypeOf value Is Integer, CInt(value), defaultValue)
    End Function

    ''' <summary>Writes a string value; a value equal to defaultValue removes the stored value instead.</summary>
    Public Function WriteString(hive As HiveConstants, keyName As String, valueName As String, value As String, Optional defaultValue As String = Nothing) As Boolean
        ' Nothing is written as "". In VB, "" = Nothing is True, so with the default defaultValue,
        ' writing "" or Nothing deletes the stored value rather than storing an empty string.
        Return WriteValue(hive, keyName, valueName, If(value, ""), If(value, "") = defaultValue, RegistryValueKind.String)
    End Function

    ''' <summary>Writes a DWORD value; a value equal to defaultValue removes the stored value instead.</summary>
    Public Function WriteDWord(hive As HiveConstants, keyName As String, valueName As String, value As Integer, Optional defaultValue As Integer = -1) As Boolean
        ' With the default defaultValue of -1, writing -1 deletes the value, so a caller that
        ' needs -1 stored must pass another default.
        Return WriteValue(hive, keyName, valueName, value, value = defaultValue, RegistryValueKind.DWord)
    End Function

    Private Function WriteValue(hive As HiveConstants, keyName As String, valueName As String, value As Object, isDefault As Boolean, kind As RegistryValueKind) As Boolean
        Try
            ' CreateSubKey creates any missing part of the key path, even when the call only
            ' deletes a value.
            Using baseKey = OpenHive(hive), key = baseKey.CreateSubKey(keyName)
                ' DeleteValue with False does not throw when the value is already absent.
                If isDefault Then key.DeleteValue(valueName, False) Else key.SetValue(valueName, value, kind)
            End Using
            Return True
        Catch ex As Exception
            ' Failures are reported through the debug helper and return False instead of
            ' propagating.
            ___BRDebug.ReportError($"writing the registry value {hive}\{keyName}\{valueName}", ex, True)
            Return False
        End Try
    End Function

End Module
End Namespace
