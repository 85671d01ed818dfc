Namespace Common5
Partial Public Module BRRegistry

    ''' <summary>Removes a stored value; a missing key or value is no error.</summary>
    Public Function DeleteValue(hive As HiveConstants, keyName As String, valueName As String) As Boolean
        Try
            Using baseKey = OpenHive(hive), key = baseKey.OpenSubKey(keyName, True)
                key?.DeleteValue(valueName, False)
            End Using
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError($"deleting the registry value {hive}\{keyName}\{valueName}", ex, True)
            Return False
        End Try
    End Function

End Module
End Namespace
