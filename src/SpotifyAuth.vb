' Signs a user in to Spotify with the authorization code flow using a PKCE verifier and challenge,
' and keeps the resulting tokens in two public module fields. LoginAsync opens the authorize page
' in the default browser and waits on a local HttpListener for the redirect. The code from that
' redirect goes to ExchangeCodeAsync, which posts it with the verifier to the token endpoint.
' RefreshAccessTokenAsync later trades the refresh token held by TokenStorage for a new access
' token without a browser. Both token calls write any new refresh token to the field and to
' TokenStorage, so the two stay in step.
Imports System.Net
Imports System.Net.Http
Imports System.Text.Json
Imports System.Diagnostics
Imports System.Text
Imports System.Windows

Module SpotifyAuth
    ''' <summary>
    ''' Space-separated permission list sent once in the authorize URL; escaping turns each space
    ''' into %20.
    ''' </summary>
    Private Const Scopes As String =
        "user-read-private user-read-email user-read-currently-playing user-read-playback-state user-modify-playback-state user-library-read playlist-read-private playlist-modify-private playlist-modify-public streaming"

    ''' <summary>
    ''' Read once, from SPOTIFY_ACCOUNTS_URL when it is set, so sign-in can be pointed at a stand-in
    ''' server.
    ''' </summary>
    Private ReadOnly AccountsBaseUrl As String =
        If(Environment.GetEnvironmentVariable("SPOTIFY_ACCOUNTS_URL"), "https://accounts.spotify.com")

    ''' <summary>
    ''' Both fields stay empty until a token call succeeds, and a failed call leaves their previous
    ''' values in place.
    ''' </summary>
    Public AccessToken As String = ""
    Public RefreshToken As String = ""

    ''' <summary>
    ''' 64 random bytes give 88 Base64 characters, two of them padding, so the verifier is 86
    ''' characters long.
    ''' </summary>
    Private Function GenerateCodeVerifier() As String
        Dim bytes(63) As Byte
        System.Security.Cryptography.RandomNumberGenerator.Fill(bytes)
        Return Base64UrlEncode(bytes)
    End Function

    ''' <summary>
    ''' The server hashes the verifier sent in ExchangeCodeAsync and compares it with this value, so
    ''' both must come from the same LoginAsync call. The 32-byte hash encodes to 43 characters.
    ''' </summary>
    Private Function GenerateCodeChallenge(verifier As String) As String
        Dim bytes = Encoding.UTF8.GetBytes(verifier)
        Dim hash = System.Security.Cryptography.SHA256.HashData(bytes)
        Return Base64UrlEncode(hash)
    End Function

    ''' <summary>
    ''' Turns Base64 into the URL-safe form by dropping padding and swapping two characters, so
    ''' "ab+/==" becomes "ab-_".
    ''' </summary>
    Private Function Base64UrlEncode(data As Byte()) As String
        Dim base64 = Convert.ToBase64String(data)
        Return base64.TrimEnd("="c).Replace("+", "-").Replace("/", "_")
    End Function

    Public Async Function RefreshAccessTokenAsync() As Task(Of Boolean)
        ' Reads the refresh token from TokenStorage rather than the field, so this works after a
        ' restart; with none stored it returns False without any request.
        Dim storedRefreshToken = TokenStorage.GetRefreshToken()
        If String.IsNullOrWhiteSpace(storedRefreshToken) Then Return False

        Using http As New HttpClient()
            Dim postData = New Dictionary(Of String, String) From {
                {"client_id", "YOUR_SPOTIFY_CLIENT_ID"},
                {"grant_type", "refresh_token"},
                {"refresh_token", storedRefreshToken}
            }
            Dim response = Await http.PostAsync(AccountsBaseUrl & "/api/token", New FormUrlEncodedContent(postData))
            ' A rejected refresh returns False and leaves both fields unchanged.
            If Not response.IsSuccessStatusCode Then Return False

            Dim json = Await response.Content.ReadAsStringAsync()
            Using doc = JsonDocument.Parse(json)
                ' GetProperty throws if the response has no access_token, and that exception
                ' reaches the caller.
                AccessToken = doc.RootElement.GetProperty("access_token").GetString()
                ' The field is set to the stored token first, so it still matches storage when the
                ' response carries no new refresh token.
                RefreshToken = storedRefreshToken
                Dim newRefresh As JsonElement
                If doc.RootElement.TryGetProperty("refresh_token", newRefresh) AndAlso newRefresh.ValueKind = JsonValueKind.String Then
                    Dim token = newRefresh.GetString()
                    If Not String.IsNullOrWhiteSpace(token) Then
                        RefreshToken = token
                        TokenStorage.SaveRefreshToken(token)
                    End If
                End If
            End Using

            ' True only when a non-blank access token came back.
            Return Not String.IsNullOrWhiteSpace(AccessToken)
        End Using
    End Function

    Public Async Function LoginAsync() As Task(Of Boolean)
        Dim codeVerifier = GenerateCodeVerifier()
        Dim codeChallenge = GenerateCodeChallenge(codeVerifier)
        ' 32 hex characters with no dashes, compared with the state on the callback to tie it to
        ' this request.
        Dim state = Guid.NewGuid().ToString("N")
        ' The authorize URL, the listener prefix and the literal in ExchangeCodeAsync must all use
        ' this exact address. HttpListener also requires the trailing slash.
        Const redirectUri = "http://127.0.0.1:8888/callback/"
        Dim authorizeUrl =
            AccountsBaseUrl + "/authorize" +
            "?client_id=" + Uri.EscapeDataString("YOUR_SPOTIFY_CLIENT_ID") +
            "&response_type=code" +
            "&redirect_uri=" + Uri.EscapeDataString(redirectUri) +
            "&scope=" + Uri.EscapeDataString(Scopes) +
            "&state=" + Uri.EscapeDataString(state) +
            "&code_challenge_method=S256" +
            "&code_challenge=" + Uri.EscapeDataString(codeChallenge)

        Using listener As New HttpListener()
            Try
                ' Start throws HttpListenerException when the address cannot be bound, such as
                ' when another process holds the port.
                listener.Prefixes.Add(redirectUri)
                listener.Start()
            Catch ex As HttpListenerException
                MessageBox.Show(
                    "EasySpotify non riesce ad avviare il servizio necessario per completare l'accesso a Spotify." + Environment.NewLine +
                    Environment.NewLine +
                    "Indirizzo: " + redirectUri + Environment.NewLine +
                    Environment.NewLine +
                    "Errore: " + ex.Message,
                    "EasySpotify - Accesso Spotify",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error)
                Return False
            Catch ex As Exception
                MessageBox.Show("Impossibile avviare l'accesso a Spotify." + Environment.NewLine +
                                Environment.NewLine +
                                ex.Message,
                                "EasySpotify",
                                MessageBoxButton.OK,
                                MessageBoxImage.Error)
                Return False
            End Try

            Try
                ' UseShellExecute lets the OS open the URL in the default browser instead of
                ' trying to run it as a program.
                Process.Start(New ProcessStartInfo(authorizeUrl) With {.UseShellExecute = True})

                ' Only the first request to the callback address is handled. Later ones go
                ' unanswered once the listener stops. Without a callback within five minutes, as
                ' when the browser tab is closed, the login fails and the port is released for a
                ' retry.
                Dim contextTask = listener.GetContextAsync()
                If Await Task.WhenAny(contextTask, Task.Delay(TimeSpan.FromMinutes(5))) IsNot contextTask Then Return False
                Dim context = Await contextTask
                Dim code = context.Request.QueryString("code")
                Dim returnedState = context.Request.QueryString("state")

                ' No code arrives when the user declines on the authorize page.
                If String.IsNullOrEmpty(code) Then
                    Await SendBrowserMessage(context, "Accesso a Spotify annullato.")
                    Return False
                End If

                ' With no state in the query the comparison still fails, because the expected
                ' state is never empty.
                If returnedState <> state Then
                    Await SendBrowserMessage(context, "Errore di sicurezza durante l'accesso.")
                    Return False
                End If

                ' The browser reports success before the exchange, so the page can say success
                ' even if ExchangeCodeAsync then returns False.
                Await SendBrowserMessage(context, "Accesso effettuato. Puoi chiudere questa finestra e tornare a EasySpotify.")

                Return Await ExchangeCodeAsync(code, codeVerifier)
            Catch ex As Exception
                MessageBox.Show("Errore durante l'accesso a Spotify." + Environment.NewLine +
                                Environment.NewLine +
                                ex.Message,
                                "EasySpotify",
                                MessageBoxButton.OK,
                                MessageBoxImage.Error)
                Return False
            Finally
                ' Runs on every exit, including timeouts and exceptions, so the port is free for
                ' the next attempt.
                If listener.IsListening Then
                    listener.Stop()
                End If
            End Try
        End Using
    End Function

    Private Async Function ExchangeCodeAsync(code As String, verifier As String) As Task(Of Boolean)
        Using http As New HttpClient()
            Dim postData As New FormUrlEncodedContent(New Dictionary(Of String, String) From {
                {"client_id", "YOUR_SPOTIFY_CLIENT_ID"},
                {"grant_type", "authorization_code"},
                {"code", code},
                {"redirect_uri", "http://127.0.0.1:8888/callback/"},
                {"code_verifier", verifier}
            })

            Dim response = Await http.PostAsync(AccountsBaseUrl & "/api/token", postData)
            Dim json = Await response.Content.ReadAsStringAsync()

            If Not response.IsSuccessStatusCode Then Return False

            Using doc = JsonDocument.Parse(json)
                AccessToken = doc.RootElement.GetProperty("access_token").GetString()
                Dim refresh As JsonElement
                ' A refresh token is saved only when the response has one, so a later
                ' RefreshAccessTokenAsync can find it in TokenStorage.
                If doc.RootElement.TryGetProperty("refresh_token", refresh) Then
                    RefreshToken = refresh.GetString()

                    TokenStorage.SaveRefreshToken(RefreshToken)
                End If
            End Using

            Return Not String.IsNullOrEmpty(AccessToken)
        End Using
    End Function

    ''' <summary>
    ''' Message text is HTML-encoded before it goes into the page.
    ''' </summary>
    Private Async Function SendBrowserMessage(context As HttpListenerContext, message As String) As Task
        Dim html =
            "<html><head><title>EasySpotify</title></head><body>" +
            "<h1>EasySpotify</h1><p>" +
            WebUtility.HtmlEncode(message) +
            "</p></body></html>"
        Dim body = Encoding.UTF8.GetBytes(html)

        context.Response.ContentType = "text/html; charset=utf-8"
        ' The length is counted in UTF-8 bytes, not characters, because accented letters such as
        ' "à" take two bytes.
        context.Response.ContentLength64 = body.Length
        Await context.Response.OutputStream.WriteAsync(body, 0, body.Length)
        ' Closing the response ends it so the browser stops waiting.
        context.Response.Close()
    End Function
End Module
