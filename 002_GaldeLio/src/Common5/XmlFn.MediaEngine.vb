Namespace Common5
Partial Public Module XmlFn
    ''' <summary>An element named name holding value and the further content given (such as attributes).</summary>
    Public Function ToXElement(value As Object, name As XName, ParamArray content As Object()) As XElement
        Dim result As XElement = ToXElement(value, name)
        result.Add(content)
        Return result
    End Function

    ''' <summary>ReadSettingFromXml for text, so a Nothing default needs no type argument.</summary>
    Public Function ReadSettingFromXml(parent As XNode, path As String, defaultValue As String) As String
        Return ReadSettingFromXml(Of String)(parent, path, defaultValue)
    End Function
End Module
End Namespace
