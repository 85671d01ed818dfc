Namespace Common5
Partial Public Module XmlFn
    ''' <summary>
    ''' ReadSettingFromXml on a whole document: a relative path starts at the root element, as the
    ''' settings files' paths are written (SmoothStreamSettings reads "./format/sampleRate").
    ''' </summary>
    Public Function ReadSettingFromXml(Of T)(document As XDocument, path As String, Optional defaultValue As T = Nothing) As T
        Return ReadSettingFromXml(Of T)(document?.Root, path, defaultValue)
    End Function
End Module
End Namespace
