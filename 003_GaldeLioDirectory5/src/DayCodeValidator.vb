''' <summary>
''' Checks a login DayCode against a code built from the P-SQUID, the license name, the product id
''' and the current day. Every failure surfaces as an ArgumentException with a message meant for the
''' user, and a normal return means the code was accepted. Exceptions are logged through BRDebug and
''' rethrown, and entry and exit are traced in every case.
''' </summary>
Public Class DayCodeValidator

    Public Shared Sub ValidateDayCode(ByVal dayCode As String, ByVal PSquid As String, ByVal licenseName As String, ByVal productId As Integer)

        BRDebug.EnterMethod2(DebugMode.Normal, "", "ValidateDayCode", "D:\Developer\Repos\Directory5\Directory5\Login\DayCodeValidator.vb", 15)

        Try

            If String.IsNullOrWhiteSpace(licenseName) Then
                Throw New ArgumentException("A DayCode cannot be used to login to this application because it is unlicensed.")
            End If

            If String.IsNullOrWhiteSpace(PSquid) Then
                Throw New ArgumentException("A DayCode cannot be used to login to this application because there is no P-SQUID.")
            End If

            ' Evaluation licenses skip the computed code entirely and accept only one fixed value,
            ' compared case-insensitively.
            If PSquid.Equals("EVAL", StringComparison.InvariantCultureIgnoreCase) AndAlso licenseName.Equals("Evaluation", StringComparison.InvariantCultureIgnoreCase) Then
                'Instant Evaluation licenses use a fixed DayCode check
                If dayCode.Equals("1234", StringComparison.InvariantCultureIgnoreCase) Then
                    Exit Sub
                Else
                    Throw New ArgumentException($"The DayCode for Instant Evaluation Licenses is {"1234"} - please enter this and try again.")
                End If
            End If

            If String.IsNullOrWhiteSpace(dayCode) Then
                Throw New ArgumentException("The specified DayCode is not valid for this application.")
            End If

            ' Math.Floor of Now.ToOADate gives a whole local day number, and Mod 255 keeps it
            ' within a byte. The expected code therefore changes from one day to the next, and the
            ' same code computed on different days generally differs.
            Dim hsChk As Integer = SpreadBits(GetChecksum(PSquid.ToLower), False) Or SpreadBits(CByte(Math.Floor(Now.ToOADate()) Mod 255), True)
            Dim prdCHK As Integer = SpreadBits(CByte(productId Mod 255), True) Or SpreadBits(CByte(Math.Floor(Now.ToOADate()) Mod 255), False)
            ' The license name is uppercased and the P-SQUID is lowercased before checksumming, so
            ' the letter case of either input does not change the expected code.
            Dim newHW As String = PadHexString(GetChecksum(licenseName.ToUpper), 2) & PadHexString(hsChk, 4) & PadHexString(prdCHK, 4)

            ' Surrounding spaces and letter case in the entered code are ignored.
            If dayCode.ToUpper.Trim <> newHW.ToUpper.Trim Then
                Throw New ArgumentException("The specified DayCode is not valid for this application.")
            End If


        Catch ex As Exception
            BRDebug.Append(ex.Message, DebugMode.Normal, DebugIndent.None)
            ' The bare Throw rethrows the original exception with its stack trace intact, after it
            ' has been logged.
            Throw
        Finally
            BRDebug.ExitMethod2(DebugMode.Normal, "", "ValidateDayCode", "D:\Developer\Repos\Directory5\Directory5\Login\DayCodeValidator.vb", 60)
        End Try
    End Sub

End Class
