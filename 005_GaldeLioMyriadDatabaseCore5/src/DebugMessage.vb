Imports System.Text
Imports GaldeLio.Common5

''' <summary>
''' A debug-log line built up while a method runs (its parameters, then what happened) and
''' written once, at the method's end, with its outcome.
''' </summary>
Friend Class DebugMessage

    Private ReadOnly _Text As New StringBuilder
    Private ReadOnly _MethodName As String

    Public Sub New(text As String, Optional methodName As String = "")
        _Text.Append(text)
        _MethodName = methodName
    End Sub

    Public Sub Append(text As String)
        If _Text.Length > 0 Then _Text.Append(", ")
        _Text.Append(text)
    End Sub

    ''' <summary>Writes the line at the given level, naming the method (this one's when given) and the outcome.</summary>
    Public Sub ToOutput(mode As Integer, methodName As String, Optional result As String = "")
        Dim name As String = If(String.IsNullOrEmpty(methodName), _MethodName, methodName)
        ___BRDebug.Append($"{name}: {_Text}{If(String.IsNullOrEmpty(result), "", " - " & result)}", mode)
    End Sub

End Class
