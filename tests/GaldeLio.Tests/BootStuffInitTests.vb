Imports GaldeLio.Common5

Namespace BootStuffInitTests

    ''' <summary>
    ''' Application_Startup (a WPF method) lowercases the command line and reads the action
    ''' totals /pAcTot=N, /pBrAcTot=N (and the /a… forms) with these GetStringSection2 calls.
    ''' </summary>
    Public Class CommandLineTests
        Private Shared Function ReadTotal(commandLine As String, letter As String, name As String) As Double
            Return Val(GetStringSection2(commandLine.ToLower, "/" & letter & name, "=", False, " ", True))
        End Function

        <Fact>
        Public Sub ActionTotalsAreReadFromTheLowercasedCommandLine()
            Dim commandLine = "C:\Program Files\GaldeLio\GaldeLioBootStuffInit.exe /pp /pBrAcTot=3 /pAcTot=12 /aAcTot=7x"
            Assert.Equal(12.0, ReadTotal(commandLine, "p", "AcTot"))
            Assert.Equal(3.0, ReadTotal(commandLine, "p", "BrAcTot"))
            Assert.Equal(7.0, ReadTotal(commandLine, "a", "AcTot"))
            Assert.Equal(0.0, ReadTotal(commandLine, "a", "BrAcTot"))
        End Sub
    End Class

End Namespace
