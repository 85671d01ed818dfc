Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Common5
''' <summary>
''' General value, string and parsing helpers shared by every part.
''' </summary>
Public Module ModGeneral

#Region "Ranges and comparisons"
    ''' <summary>Limits value to the range min..max (numbers, times…).</summary>
    <Extension>
    Public Function ToRange(Of T As Structure)(value As T, min As T, max As T) As T
        If Comparer(Of T).Default.Compare(value, min) < 0 Then Return min
        If Comparer(Of T).Default.Compare(value, max) > 0 Then Return max
        Return value
    End Function

    Public Function Min(Of T)(value1 As T, value2 As T) As T
        Return If(Comparer(Of T).Default.Compare(value1, value2) <= 0, value1, value2)
    End Function

    Public Function Max(Of T)(value1 As T, value2 As T) As T
        Return If(Comparer(Of T).Default.Compare(value1, value2) >= 0, value1, value2)
    End Function

    ''' <summary>True when value lies within min..max, both ends included.</summary>
    <Extension>
    Public Function IsInRange(Of T As Structure)(value As T, min As T, max As T) As Boolean
        Return Comparer(Of T).Default.Compare(value, min) >= 0 AndAlso Comparer(Of T).Default.Compare(value, max) <= 0
    End Function

    ''' <summary>True when the two times are no more than toleranceSeconds apart.</summary>
    Public Function IsTimeNear(time1 As TimeSpan, time2 As TimeSpan, toleranceSeconds As Double) As Boolean
        Return Math.Abs((time1 - time2).TotalSeconds) <= toleranceSeconds
    End Function

    Public Function IsDateNear(date1 As Date, date2 As Date, toleranceSeconds As Single) As Boolean
        Return Math.Abs((date1 - date2).TotalSeconds) <= toleranceSeconds
    End Function

    Public Function IsNumberNear(number1 As Double, number2 As Double, tolerance As Double) As Boolean
        Return Math.Abs(number1 - number2) <= tolerance
    End Function

    ''' <summary>Rounds a time up to the next whole second (a whole second stays as it is).</summary>
    <Extension>
    Public Function RoundUpToSecond(time As TimeSpan) As TimeSpan
        Return TimeSpan.FromSeconds(Math.Ceiling(time.Ticks / TimeSpan.TicksPerSecond))
    End Function
#End Region

#Region "Strings"
    ''' <summary>
    ''' The value as culture-independent text; an enum gives its number, so it reads back with Val.
    ''' </summary>
    <Extension>
    Public Function ToInvariantString(Of T As IConvertible)(value As T) As String
        If TypeOf value Is [Enum] Then Return Convert.ToInt64(value, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
        Return Convert.ToString(CObj(value), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A date and time in the short formats of the current culture.</summary>
    Public Function ToShortDateTimeString(value As Date) As String
        Return value.ToShortDateString() & " " & value.ToShortTimeString()
    End Function

    ''' <summary>The text without control characters (such as the NUL padding of fixed fields), trimmed.</summary>
    Public Function SanitiseString(text As String) As String
        If text Is Nothing Then Return ""
        Return New String(text.Where(Function(c) Not Char.IsControl(c)).ToArray()).Trim()
    End Function

    Public Function StringLeft(text As String, length As Integer) As String
        text = If(text, "")
        Return If(text.Length > length, text.Substring(0, length), text)
    End Function

    ''' <summary>True when every character of the text is plain ASCII (so e.g. a native API taking ANSI names can use it).</summary>
    Public Function StringWillConvertToASCII(text As String) As Boolean
        Return If(text, "").All(Function(c) AscW(c) < 128)
    End Function

    ''' <summary>The file path without its extension.</summary>
    Public Function RemoveFilenameExtension(filename As String) As String
        filename = If(filename, "")
        Return filename.Substring(0, filename.Length - IO.Path.GetExtension(filename).Length)
    End Function

    Private ReadOnly _Typographics As String()() = {
        New String() {"\", "\\"}, New String() {"""", "\q"}, New String() {vbTab, "\t"}, New String() {vbCr, "\r"}, New String() {vbLf, "\n"}}

    ''' <summary>
    ''' Replaces the characters that cannot stand inside a quoted protocol or settings value
    ''' (backslash, quote, tab, CR, LF) by backslash codes; RestoreTypographics2 reverses it.
    ''' </summary>
    Public Function ReplaceTypographics2(text As String) As String
        Dim result As New StringBuilder
        For Each c In If(text, "")
            Dim code = _Typographics.FirstOrDefault(Function(p) p(0) = c)
            result.Append(If(code Is Nothing, c.ToString(), code(1)))
        Next
        Return result.ToString()
    End Function

    Public Function RestoreTypographics2(text As String) As String
        Return Regex.Replace(If(text, ""), "\\[\\qtrn]", Function(m) _Typographics.First(Function(p) p(1) = m.Value)(0))
    End Function
#End Region

#Region "Sections and parsing"
    ''' <summary>
    ''' Reads the value of key from text made of key/value sections, e.g.
    ''' GetStringSection2("Rate=44100 Channels=2", "Channels", "=", False, " ", True) gives "2".
    ''' The value runs to the terminator or the end of the text. encoded values (written by
    ''' AddStringSection2 with encode) are decoded; ignoreCase finds the key in any case.
    ''' Returns "" when the key is missing.
    ''' </summary>
    Public Function GetStringSection2(text As String, key As String, separator As String, encoded As Boolean, terminator As String, ignoreCase As Boolean) As String
        If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(key) Then Return ""
        Dim comparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        Dim keyPosition = FindSection(text, key & separator, terminator, comparison)
        If keyPosition < 0 Then Return ""
        Dim valueStart = keyPosition + key.Length + separator.Length
        Dim valueEnd = If(String.IsNullOrEmpty(terminator), -1, text.IndexOf(terminator, valueStart, comparison))
        Dim value = If(valueEnd < 0, text.Substring(valueStart), text.Substring(valueStart, valueEnd - valueStart))
        Return If(encoded, DecodeSection(value), value)
    End Function

    ''' <summary>
    ''' Sets key to value in text made of key/value sections (see GetStringSection2), replacing
    ''' an existing value or appending a new section. With encode, the separator, terminator,
    ''' "%" and line breaks in the value are written as %XX codes so any text can be stored.
    ''' </summary>
    Public Function AddStringSection2(text As String, key As String, value As String, separator As String, encode As Boolean, terminator As String) As String
        text = If(text, "")
        value = If(value, "")
        If encode Then value = EncodeSection(value, separator & terminator)
        Dim keyPosition = FindSection(text, key & separator, terminator, StringComparison.Ordinal)
        If keyPosition >= 0 Then
            Dim valueStart = keyPosition + key.Length + separator.Length
            Dim valueEnd = If(String.IsNullOrEmpty(terminator), -1, text.IndexOf(terminator, valueStart, StringComparison.Ordinal))
            Return text.Substring(0, valueStart) & value & If(valueEnd < 0, "", text.Substring(valueEnd))
        End If
        Dim joiner = If(text = "" OrElse String.IsNullOrEmpty(terminator) OrElse text.EndsWith(terminator), "", terminator)
        Return text & joiner & key & separator & value
    End Function

    Public Sub AddStringSection2(text As StringBuilder, key As String, value As String, separator As String, encode As Boolean, terminator As String)
        Dim result = AddStringSection2(text.ToString(), key, value, separator, encode, terminator)
        text.Clear().Append(result)
    End Sub

    ' A section starts at the beginning of the text or right after a terminator; a plain match
    ' elsewhere (e.g. "Name=" inside "DBName=") is used only when no such section exists.
    Private Function FindSection(text As String, keyAndSeparator As String, terminator As String, comparison As StringComparison) As Integer
        Dim first = text.IndexOf(keyAndSeparator, comparison)
        Dim position = first
        While position > 0
            If Not String.IsNullOrEmpty(terminator) AndAlso position >= terminator.Length AndAlso
                String.Compare(text, position - terminator.Length, terminator, 0, terminator.Length, comparison) = 0 Then Exit While
            position = text.IndexOf(keyAndSeparator, position + 1, comparison)
        End While
        Return If(position < 0, first, position)
    End Function

    Private Function EncodeSection(value As String, specialCharacters As String) As String
        Dim result As New StringBuilder
        For Each c In value
            If c = "%"c OrElse c = vbCr OrElse c = vbLf OrElse specialCharacters.IndexOf(c) >= 0 Then
                result.Append(If(AscW(c) < 256, "%" & AscW(c).ToString("X2"), "%u" & AscW(c).ToString("X4")))
            Else
                result.Append(c)
            End If
        Next
        Return result.ToString()
    End Function

    Private Function DecodeSection(value As String) As String
        Return Regex.Replace(value, "%u([0-9A-Fa-f]{4})|%([0-9A-Fa-f]{2})", Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value & m.Groups(2).Value, 16)).ToString())
    End Function

    ''' <summary>
    ''' Reads the next item of line, starting at the 1-based position start (0 also means the
    ''' first character), up to delimiter. Leading spaces are skipped when the delimiter is a
    ''' space. nextPosition is set to the 0-based index just after the delimiter (the 1-based
    ''' position to continue from), or 0 when the item ran to the end of the line. stripQuotes
    ''' reads a "quoted item" whole, delimiters included, without its quotes;
    ''' allowSpaceAfterSemiColonRemoval drops a trailing ";" and the spaces before it.
    ''' </summary>
    Public Function ParseLine(line As String, start As Integer, delimiter As String, Optional ByRef nextPosition As Integer = 0,
                              Optional stripQuotes As Boolean = False, Optional allowSpaceAfterSemiColonRemoval As Boolean = False) As String
        nextPosition = 0
        line = If(line, "")
        Dim position = Math.Max(start, 1) - 1
        If position >= line.Length OrElse String.IsNullOrEmpty(delimiter) Then Return ""
        If delimiter.Trim() = "" Then
            While position < line.Length AndAlso line(position) = " "c
                position += 1
            End While
        End If
        Dim searchFrom = position
        If stripQuotes AndAlso position < line.Length AndAlso line(position) = """"c Then
            Dim closing = line.IndexOf(""""c, position + 1)
            searchFrom = If(closing < 0, line.Length, closing + 1)
        End If
        Dim delimiterPosition = If(searchFrom >= line.Length, -1, line.IndexOf(delimiter, searchFrom, StringComparison.Ordinal))
        Dim item = If(delimiterPosition < 0, line.Substring(position), line.Substring(position, delimiterPosition - position))
        If delimiterPosition >= 0 Then nextPosition = delimiterPosition + delimiter.Length
        If stripQuotes AndAlso item.StartsWith("""") Then item = item.Trim(""""c)
        If allowSpaceAfterSemiColonRemoval AndAlso item.TrimEnd().EndsWith(";") Then item = item.TrimEnd().TrimEnd(";"c).TrimEnd()
        Return item
    End Function
#End Region

#Region "Codes"
    ''' <summary>The sum of the character codes of the text, modulo 256.</summary>
    Public Function GetChecksum(text As String) As Byte
        Return CByte(If(text, "").Sum(Function(c) CLng(AscW(c))) Mod 256)
    End Function

    ''' <summary>
    ''' Spreads the 8 bits of value over a 16-bit number, into the odd bit positions (1, 3, … 15)
    ''' when odd is set, else the even ones (0, 2, … 14), so two spread bytes can be Or-ed together.
    ''' </summary>
    Public Function SpreadBits(value As Byte, odd As Boolean) As Integer
        Dim result = 0
        For bit = 0 To 7
            If (value And (1 << bit)) <> 0 Then result = result Or (1 << (2 * bit + If(odd, 1, 0)))
        Next
        Return result
    End Function

    ''' <summary>The value in hexadecimal, padded with leading zeroes to at least digits characters.</summary>
    Public Function PadHexString(value As Integer, digits As Integer) As String
        Return Hex(value).PadLeft(digits, "0"c)
    End Function
#End Region

End Module
End Namespace
