' Stand-in for the OneMusicAPI service: starts OneMusicApiServer on 127.0.0.1 and keeps it running.
' Arguments: [port (8791)] [catalogue JSON file ({"releases": [...], "artists": [...]})].
Module Program

    Sub Main(args As String())
        Dim Port As Integer = If(args.Length > 0, CInt(args(0)), 8791)
        Using Server As New OneMusicApiServer(Port)
            If args.Length > 1 Then Server.LoadCatalogue(IO.File.ReadAllText(args(1)))
            Console.WriteLine("OneMusicAPI stand-in at " & Server.BaseAddress & " (Ctrl+C stops it); set appSettings OneMusicApiBaseUrl to " & Server.BaseAddress & "20171116/. Add to the catalogue with:")
            Console.WriteLine("  curl -d '{""title"":""SBTRKT"",""artist"":""SBTRKT"",""year"":""2011"",""tracks"":[{""title"":""Wildfire"",""isrc"":""GBBKS1100123""}],""images"":[{""url"":""http://127.0.0.1/cover.jpg"",""width"":800,""height"":800}]}' " & Server.BaseAddress & "standin/release")
            Console.WriteLine("  curl -d '{""name"":""SBTRKT"",""uris"":[""https://en.wikipedia.org/wiki/SBTRKT""]}' " & Server.BaseAddress & "standin/artist")
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
    End Sub

End Module
