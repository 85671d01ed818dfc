''' <summary>
''' Checks a user-entered DayCode at login and rejects it by throwing ArgumentException instead of
''' returning a result. An evaluation license paired with the EVAL P-SQUID accepts one fixed code.
''' Any other license rebuilds the expected code from checksums of the license name and P-SQUID, the
''' product id and today's date, then compares it with the entry. Exceptions are logged and
''' rethrown, and entry and exit are logged on every path.
''' </summary>
Friend Class DayCodeValidater

    Public Shared Sub ValidateDayCode(dayCode As String, PSquid As String, licenseName As String, productId As Integer)
        ___BRDebug.EnterMethod2(DebugMode.Normal, "", "ValidateDayCode", "D:\Developer\Repos\Directory5\Directory5\Login\DayCodeValidater.vb", 15)
        Try
            If String.IsNullOrWhiteSpace(licenseName) Then Throw New ArgumentException("A DayCode cannot be used to login to this application because it is unlicensed.")
            If String.IsNullOrWhiteSpace(PSquid) Then Throw New ArgumentException("A DayCode cannot be used to login to this application because there is no P-SQUID.")
            If PSquid.Equals("EVAL", StringComparison.InvariantCultureIgnoreCase) _
                AndAlso licenseName.Equals("Evaluation", StringComparison.InvariantCultureIgnoreCase) Then
                If dayCode.Equals("1234", StringComparison.InvariantCultureIgnoreCase) Then Return
                Throw New ArgumentException(String.Format("The DayCode for Instant Evaluation Licenses is {0} - please enter this and try again.", "1234"))
            Else
                If String.IsNullOrWhiteSpace(dayCode) Then Throw New ArgumentException("The specified DayCode is not valid for this application.")
                ' Both values use the whole-day part of today's local OLE Automation date reduced
                ' Mod 255, so the expected code changes at local midnight.
                Dim val1 As Integer = SpreadBits(GetChecksum(PSquid.ToLower), False) Or SpreadBits(CByte(Math.Floor(Now.ToOADate) Mod 255), True)
                Dim val2 As Integer = SpreadBits(CByte(productId Mod 255), True) Or SpreadBits(CByte(Math.Floor(Now.ToOADate) Mod 255), False)
                Dim generatedCode As String = String.Concat(
                    PadHexString(GetChecksum(licenseName.ToUpper), 2),
                    PadHexString(val1, 4),
                    PadHexString(val2, 4)
                )
                ' Case and surrounding spaces in the entry are ignored.
                If dayCode.ToUpper.Trim() <> generatedCode.ToUpper.Trim Then Throw New ArgumentException("The specified DayCode is not valid for this application.")
            End If
        Catch ex As Exception
            ___BRDebug.Append(ex.Message, DebugMode.Normal, DebugIndent.None)
            Throw
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Normal, "", "ValidateDayCode", "D:\Developer\Repos\Directory5\Directory5\Login\DayCodeValidater.vb", 60)
        End Try
    End Sub

End Class
