Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Xml
Imports System.Xml.XPath

Namespace Common5
''' <summary>
''' Reading and writing settings as XML elements. Values are written in XML form (dates round
''' trip with their kind, booleans as true/false, enums by name, other types through their own
''' text form) and read back into the type of the default value.
''' </summary>
Public Module XmlFn

    ''' <summary>An element named name holding value, followed by any further content (attributes, elements).</summary>
    Public Function ToXElement(Of T)(value As T, name As XName, ParamArray content As Object()) As XElement
        Dim element = If(value Is Nothing, New XElement(name), New XElement(name, value))
        element.Add(content)
        Return element
    End Function

    ''' <summary>An element named name holding the text as a CDATA section (kept as written, markup included).</summary>
    Public Function ToXElementCData(value As String, name As XName) As XElement
        Return New XElement(name, New XCData(If(value, "")))
    End Function

    ''' <summary>
    ''' Reads the element found by path (a child name, or an XPath such as "./startup/initialDatabase")
    ''' below parent as a T. Returns defaultValue when parent or the element is missing, or its
    ''' text is not a T.
    ''' </summary>
    <Extension>
    Public Function ReadSettingFromXml(Of T)(parent As XNode, path As String, defaultValue As T) As T
        Dim element = parent?.XPathSelectElement(path)
        If element Is Nothing Then Return defaultValue
        Return ConvertSettingText(element.Value, defaultValue)
    End Function

    ''' <summary>The text of the element found by path, or defaultValue when it is missing.</summary>
    <Extension>
    Public Function ReadSettingFromXml(parent As XNode, path As String, Optional defaultValue As String = "") As String
        Return ReadSettingFromXml(Of String)(parent, path, defaultValue)
    End Function

    <Extension>
    Public Function ReadXmlValue(Of T)(parent As XNode, path As String, defaultValue As T) As T
        Return ReadSettingFromXml(parent, path, defaultValue)
    End Function

    ''' <summary>The child element named name, added to parent first when it has none.</summary>
    Public Function GetOrCreateElement(parent As XContainer, name As XName) As XElement
        Dim element = parent.Element(name)
        If element Is Nothing Then
            element = New XElement(name)
            parent.Add(element)
        End If
        Return element
    End Function

    ''' <summary>
    ''' Converts a stored setting text to T (also used for settings kept in database tables);
    ''' a TimeSpan may be stored as XML duration, as "hh:mm:ss" or as a number of seconds.
    ''' Returns defaultValue when the text is not a T.
    ''' </summary>
    Friend Function ConvertSettingText(Of T)(text As String, defaultValue As T) As T
        Dim targetType = If(Nullable.GetUnderlyingType(GetType(T)), GetType(T))
        Try
            text = text.Trim()
            If targetType Is GetType(String) Then Return CType(CObj(text), T)
            If text = "" Then Return defaultValue
            Dim value As Object
            If targetType Is GetType(Boolean) Then
                value = text = "1" OrElse (text <> "0" AndAlso Boolean.Parse(text))
            ElseIf targetType Is GetType(Date) Then
                value = XmlConvert.ToDateTime(text, XmlDateTimeSerializationMode.RoundtripKind)
            ElseIf targetType Is GetType(TimeSpan) Then
                Dim seconds As Double
                If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, seconds) Then
                    value = TimeSpan.FromSeconds(seconds)
                ElseIf text.StartsWith("P") OrElse text.StartsWith("-P") Then
                    value = XmlConvert.ToTimeSpan(text)
                Else
                    value = TimeSpan.Parse(text, CultureInfo.InvariantCulture)
                End If
            ElseIf targetType.IsEnum Then
                value = [Enum].Parse(targetType, text, True)
            Else
                value = TypeDescriptor.GetConverter(targetType).ConvertFromInvariantString(text)
            End If
            Return CType(value, T)
        Catch ex As Exception
            ___BRDebug.Append($"Setting text '{text}' is not a {targetType.Name}: {ex.Message}", DebugMode.Maximum, DebugIndent.None)
            Return defaultValue
        End Try
    End Function

End Module
End Namespace
