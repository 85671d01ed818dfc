''' <summary>General string helpers.</summary>
Friend Module ___BRGeneral

    ''' <summary>
    ''' Returns the value of Key in a list of Key=value pairs, e.g. the ScreenName of
    ''' "Action=ADDFEED ScreenName=""a b"" LastTweetID=5" is "a b". A value in quotes runs to its
    ''' closing quote, any other to the next Terminator. A key counts only at the start or after a
    ''' Terminator. Returns "" when the key is missing.
    ''' </summary>
    Friend Function GetStringSection2(ByVal Source As String, ByVal Key As String, ByVal Separator As String,
                                      ByVal CaseSensitive As Boolean, ByVal Terminator As String, ByVal RemoveQuotes As Boolean) As String

        Dim Comparison As StringComparison = If(CaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
        Dim KeyStart As Integer = -1

        Do
            KeyStart = Source.IndexOf(Key & Separator, KeyStart + 1, Comparison)
            If KeyStart < 0 Then Return ""
        Loop Until KeyStart = 0 OrElse Source.Substring(0, KeyStart).EndsWith(Terminator)

        Dim ValueStart As Integer = KeyStart + Key.Length + Separator.Length
        Dim ValueEnd As Integer

        If Source.Substring(ValueStart).StartsWith("""") Then
            ValueEnd = Source.IndexOf(""""c, ValueStart + 1) + 1
        Else
            ValueEnd = Source.IndexOf(Terminator, ValueStart, StringComparison.Ordinal)
        End If
        If ValueEnd <= 0 Then ValueEnd = Source.Length

        GetStringSection2 = Source.Substring(ValueStart, ValueEnd - ValueStart)

        If RemoveQuotes Then
            GetStringSection2 = GetStringSection2.Trim(""""c)
        End If

    End Function

End Module
