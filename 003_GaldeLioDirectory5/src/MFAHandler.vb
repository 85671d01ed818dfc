Imports OtpNet


Public Class MFAHandler

    Public Shared Function GenerateOTPKey() As String
        ' 20 random bytes (160 bits) Base32-encode to 32 characters, the secret that VerifyOTPCode
        ' later decodes.
        Dim key = KeyGeneration.GenerateRandomKey(20)
        Return Base32Encoding.ToString(key)
    End Function

	Public Shared Function VerifyOTPCode(otpKey as String, code as String) As Boolean
        If String.IsNullOrWhiteSpace(otpKey) Then
            Return False
        End If
        If String.IsNullOrWhiteSpace(code) Then
            Return False
        End If
        Dim totp = New OtpNet.Totp(Base32Encoding.ToBytes(otpKey))
        ' Accepts the current time step plus one step before and one after, tolerating clock drift
        ' between the two sides.
        Dim window = OtpNet.VerificationWindow.RfcSpecifiedNetworkDelay
        Dim timeWindowUsed As Long
        Return totp.VerifyTotp(code, timeWindowUsed, window)
    End Function
End Class
