''' <summary>
''' Stand-in for Spotify's accounts service and Web API (see StandInServer), run on the port given
''' on the command line until the process is stopped. Not part of the app.
''' </summary>
Module Program

    Sub Main(args As String())
        Dim port As Integer
        ' 8888 is refused because the app's own sign-in callback listens there.
        If args.Length <> 1 OrElse Not Integer.TryParse(args(0), port) OrElse port < 1 OrElse port > 65535 OrElse port = 8888 Then
            Console.Error.WriteLine("Uso: SpotifyStandIn PORTA (una porta libera diversa da 8888)")
            Environment.Exit(2)
        End If

        Using server As New StandInServer(port)
            Console.WriteLine("Sostituto di Spotify in ascolto. Avvia l'app con:")
            Console.WriteLine("  SPOTIFY_ACCOUNTS_URL=" & server.BaseUrl)
            Console.WriteLine("  SPOTIFY_API_URL=" & server.BaseUrl & "/v1")
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
    End Sub

End Module
