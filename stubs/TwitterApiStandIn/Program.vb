' Stand-in for the Twitter API: starts TwitterApiServer on 127.0.0.1 and keeps it running.
' Arguments: [port (8790)] [screen name of the account a PIN authorises ("capture")].
Module Program

    Sub Main(args As String())
        Dim Port As Integer = If(args.Length > 0, CInt(args(0)), 8790)
        Using Server As New TwitterApiServer(Port, If(args.Length > 1, args(1), "capture"))
            Console.WriteLine("Twitter API stand-in at " & Server.BaseAddress & " (Ctrl+C stops it). Add a tweet with:")
            Console.WriteLine("  curl -d ""screen_name=someone&text=Hello"" [-d ""photo=/path/picture.jpg""] " & Server.BaseAddress & "standin/tweet")
            Console.WriteLine("  curl -d ""screen_name=someone&text=Hello"" " & Server.BaseAddress & "standin/direct_message")
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
    End Sub

End Module
