' Turns a DataTable of name/value rows into a string dictionary once, at construction, and serves
' typed settings from it with fallback defaults. The constructor checks the table and both column
' indexes, then calls ReadDictionary. Later edits to the table are not seen. The generic
' GetSetting picks a parser by target type. Any missing name or failed conversion yields the
' caller's default rather than an exception.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media

Public Class SettingsReader
    Private _table As DataTable
    Private _dictionary As Dictionary(Of String, String)
    Private _nameIndex As Integer
    Private _valueIndex As Integer

    Public Sub New(Byval table As DataTable, Byval nameIndex As Integer, Byval valueIndex As Integer)
        If (table Is Nothing) Then Throw New ArgumentNullException(NameOf(table))
        _table = table

        ' An index equal to Columns.Count is rejected. With three columns, only 0, 1 and 2 are
        ' accepted.
        If (nameIndex < 0 OrElse nameIndex >= table.Columns.Count) Then Throw New ArgumentOutOfRangeException(NameOf(nameIndex))
        If (valueIndex < 0 OrElse valueIndex >= table.Columns.Count) Then Throw New ArgumentOutOfRangeException(NameOf(valueIndex))
        _nameIndex = nameIndex
        _valueIndex = valueIndex

        ReadDictionary()
    End Sub

    Private Sub ReadDictionary()
        _dictionary = New Dictionary(Of String, String)
        For Each row As DataRow in _table.Rows
            Dim vName As Object = row(_nameIndex)
            ' Rows whose name is Nothing or DBNull are skipped. For a repeated name the first row
            ' wins, because later duplicates are skipped here rather than overwriting. Keys are
            ' case-sensitive.
            If (vName Is Nothing) OrElse (Object.Equals(DBNull.Value, vName)) OrElse (_dictionary.ContainsKey(CStr(vName))) Then Continue For
            Dim vValue As Object = row(_valueIndex)
            ' A DBNull value is stored as Nothing. A non-string name or value is converted with
            ' CStr, so an integer 5 becomes "5".
            _dictionary.Add(Cstr(vName), CStr(If(vValue Is DBNull.Value, Nothing, vValue)))
        Next
    End Sub

    Public Function GetSetting(itemName As String, defaultValue As String) As String
        Dim value As String = Nothing
        ' Only a missing name returns the default. A name stored with a DBNull value returns
        ' Nothing instead.
        If (Not _dictionary.TryGetValue(itemName, value)) then Return defaultValue
        If Value Is Nothing OrElse (Object.Equals(DBNull.Value, Value)) Then Return Nothing
        Return Value.ToString()
    End Function

    Public Function GetSetting(Of T As Structure)(itemName As String, defaultValue As T) As T
        Dim value As String = Nothing
        If (Not _dictionary.TryGetValue(itemName, value)) then Return defaultValue
        Dim type = GetType(T)
        Try
            ' Unlike the string overload, a stored Nothing falls back to the default here.
            If   Value Is Nothing OrElse (Object.Equals(DBNull.Value, Value)) Then
                Return defaultValue
            elseif type.IsEnum Then
                Dim result As T = nothing
                ' Enum.TryParse is case-sensitive and also accepts numeric text, so "2" gives the
                ' member whose value is 2.
                If [Enum].TryParse(Value, result) Then Return result
                Return defaultValue
            elseif type Is GetType(TimeSpan) Then
                Dim converter = TypeDescriptor.GetConverter(type)
                ' For example, a stored "00:00:05" gives five seconds. A stored "abc" makes the
                ' converter throw, and the catch returns the default.
                Return DirectCast(converter.ConvertFromString(Value), T)
            elseif type Is GetType(Size) Then
                dim converter =    TypeDescriptor.GetConverter(type)
                Return DirectCast(Converter.ConvertFromString(value), T)
            ElseIf type Is GetType(color) Then
                ' Accepts named colours such as "Red" as well as hex forms such as "#FF0000".
                Return CType(ColorConverter.ConvertFromString(Value), T)
            ElseIf type Is GetType(Guid) Then
                Dim converter = TypeDescriptor.GetConverter(type)
                Return CType(converter.ConvertFromString(Value), T)
            ElseIf type Is GetType(Boolean) Then
                Dim Result = CType(Value, Object)
                Return CTYPE(Result, T)
            End If
            Return  cType(TypeDescriptor.GetConverter(type).ConvertFromString(Value), T)
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function
End Class
