''' <summary>
''' Stand-in for Spotify's accounts service and Web API, for running and testing the app where
''' Spotify's servers can't be had. Not part of the app. It answers only the calls the app makes,
''' from catalog.json beside it: the accounts service at BaseUrl, the Web API at BaseUrl & "/v1".
''' Each sign-in is a user of its own, with the catalog's playlists to start from; what the calls
''' change (tokens, created playlists, what is playing) lives in memory.
''' </summary>
Public Class StandInServer
    Implements IDisposable

    Private Class Account
        Public Playlists As List(Of JsonObject)
        Public PlayingUri As String
        Public PlayingSince As DateTime
    End Class

    ''' <summary>
    ''' Carries a reply that is not a success, so any handler can stop with it.
    ''' </summary>
    Private Class ApiError
        Inherits Exception
        Public ReadOnly Status As Integer
        Public ReadOnly Body As JsonNode
        Public Sub New(status As Integer, body As JsonNode)
            Me.Status = status
            Me.Body = body
        End Sub
    End Class

    Private ReadOnly _listener As New HttpListener()
    ''' <summary>
    ''' Requests are handled one at a time under this lock, so the in-memory state needs no other
    ''' guard.
    ''' </summary>
    Private ReadOnly _lock As New Object()

    Private ReadOnly _userName As String
    Private ReadOnly _catalogPlaylists As JsonArray
    Private ReadOnly _artists As New Dictionary(Of String, String)
    Private ReadOnly _albums As New Dictionary(Of String, JsonObject)
    Private ReadOnly _tracks As New Dictionary(Of String, JsonObject)
    Private ReadOnly _trackAlbums As New Dictionary(Of String, JsonObject)
    Private ReadOnly _shows As New Dictionary(Of String, JsonObject)
    Private ReadOnly _episodes As New Dictionary(Of String, JsonObject)

    ''' <summary>
    ''' A one-time authorization code gives the PKCE challenge and redirect address it was made
    ''' for.
    ''' </summary>
    Private ReadOnly _codes As New Dictionary(Of String, (Challenge As String, RedirectUri As String))
    Private ReadOnly _accessTokens As New Dictionary(Of String, Account)
    Private ReadOnly _refreshTokens As New Dictionary(Of String, Account)

    Public ReadOnly Property BaseUrl As String

    ''' <summary>
    ''' Starts listening on 127.0.0.1 at once. Port 0 takes a free port, as the tests do.
    ''' </summary>
    Public Sub New(Optional port As Integer = 0)
        Dim catalog = JsonNode.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "catalog.json")))
        _userName = Text(catalog, "user")
        _catalogPlaylists = catalog("playlists").AsArray()
        For Each artist In catalog("artists").AsArray()
            _artists(Text(artist, "id")) = Text(artist, "name")
        Next
        For Each album In catalog("albums").AsArray()
            _albums(Text(album, "id")) = album.AsObject()
            For Each track In album("tracks").AsArray()
                _tracks(Text(track, "id")) = track.AsObject()
                _trackAlbums(Text(track, "id")) = album.AsObject()
            Next
        Next
        For Each show In catalog("shows").AsArray()
            _shows(Text(show, "id")) = show.AsObject()
            For Each episode In show("episodes").AsArray()
                _episodes(Text(episode, "id")) = episode.AsObject()
            Next
        Next

        If port = 0 Then
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
        End If
        BaseUrl = "http://127.0.0.1:" & port
        _listener.Prefixes.Add(BaseUrl & "/")
        _listener.Start()
        Task.Run(AddressOf ServeAsync)
    End Sub

    ''' <summary>
    ''' Stands for a sign-in the user made earlier: a new user, and the refresh token the app
    ''' would have saved.
    ''' </summary>
    Public Function SignInUser() As String
        SyncLock _lock
            Dim refreshToken = NewToken()
            _refreshTokens(refreshToken) = NewAccount()
            Return refreshToken
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub

    Private Async Function ServeAsync() As Task
        Do
            Dim context As HttpListenerContext
            Try
                context = Await _listener.GetContextAsync()
            Catch When Not _listener.IsListening
                Return
            End Try
            Dim handling = Task.Run(Sub() Handle(context))
        Loop
    End Function

    Private Sub Handle(context As HttpListenerContext)
        Dim status As Integer
        Dim body As JsonNode
        Try
            Dim requestText = New StreamReader(context.Request.InputStream).ReadToEnd()
            SyncLock _lock
                Dim reply = Route(context, requestText)
                status = reply.Status
                body = reply.Body
            End SyncLock
        Catch ex As ApiError
            status = ex.Status
            body = ex.Body
        Catch ex As Exception When TypeOf ex Is JsonException OrElse TypeOf ex Is InvalidOperationException
            status = 400
            body = WebApiError(400, "Malformed json").Body
        End Try

        Dim response = context.Response
        response.StatusCode = status
        If body IsNot Nothing Then
            Dim bytes = Encoding.UTF8.GetBytes(body.ToJsonString())
            response.ContentType = "application/json; charset=utf-8"
            response.ContentLength64 = bytes.Length
            response.OutputStream.Write(bytes, 0, bytes.Length)
        End If
        response.Close()
    End Sub

    Private Function Route(context As HttpListenerContext, requestText As String) As (Status As Integer, Body As JsonNode)
        Dim request = context.Request
        Dim path = request.Url.AbsolutePath.TrimEnd("/"c)
        Dim method = request.HttpMethod

        If method = "GET" AndAlso path = "/authorize" Then Return Authorize(context)
        If method = "POST" AndAlso path = "/api/token" Then Return (200, Token(HttpUtility.ParseQueryString(requestText)))
        If Not path.StartsWith("/v1/") Then Throw WebApiError(404, "Service not found")

        Dim account = Authenticate(request)
        Dim segments = path.Substring(4).Split("/"c).Select(Function(s) Uri.UnescapeDataString(s)).ToArray()
        Select Case method & " " & path.Substring(3)
            Case "GET /search" : Return (200, Search(request))
            Case "GET /me/playlists" : Return (200, Page(account.Playlists.Select(Function(p) PlaylistJson(p, False)), request))
            Case "POST /me/playlists" : Return (201, CreatePlaylist(account, JsonNode.Parse(requestText)))
            Case "GET /me/shows"
                ' Saved shows come from the catalog's saved flag, which every account shares,
                ' while Spotify keeps a separate library for each user.
                Dim saved = _shows.Values.Where(Function(s) s("saved").GetValue(Of Boolean)())
                Return (200, Page(saved.Select(Function(s) New JsonObject From {{"show", ShowJson(s)}}), request))
            Case "PUT /me/player/play"
                ' An empty body ends in 400 here, because there is then no uri to play, while
                ' Spotify takes an empty play request as resuming the current playback.
                Play(account, request.QueryString("device_id"), JsonNode.Parse(If(requestText = "", "{}", requestText)))
                Return (204, Nothing)
            Case "GET /me/player/currently-playing" : Return CurrentlyPlaying(account)
        End Select

        If method = "GET" AndAlso segments.Length = 2 AndAlso segments(0) = "albums" Then Return (200, AlbumJson(Find(_albums, segments(1)), True))
        If method = "GET" AndAlso segments.Length = 2 AndAlso segments(0) = "playlists" Then
            Return (200, PlaylistJson(FindPlaylist(account, segments(1)), True))
        End If
        If method = "GET" AndAlso segments.Length = 2 AndAlso segments(0) = "shows" Then Return (200, ShowJson(Find(_shows, segments(1))))
        If method = "GET" AndAlso segments.Length = 3 AndAlso segments(0) = "shows" AndAlso segments(2) = "episodes" Then
            Dim episodes = Find(_shows, segments(1))("episodes").AsArray()
            Return (200, Page(episodes.Select(Function(e) EpisodeJson(e)), request))
        End If
        Throw WebApiError(404, "Service not found")
    End Function

    ' ── Accounts service ───────────────────────────────────────────────────

    ''' <summary>
    ''' Answers as a user who agrees would: straight back to redirect_uri with a new code.
    ''' </summary>
    Private Function Authorize(context As HttpListenerContext) As (Status As Integer, Body As JsonNode)
        Dim query = context.Request.QueryString
        Dim redirectUri = query("redirect_uri")
        ' No client_id is required or checked here, and any absolute redirect_uri is accepted,
        ' while Spotify requires the app's client_id and accepts only a redirect address
        ' registered for that app.
        If query("response_type") <> "code" OrElse query("code_challenge_method") <> "S256" OrElse
           String.IsNullOrEmpty(query("code_challenge")) OrElse Not Uri.IsWellFormedUriString(redirectUri, UriKind.Absolute) Then
            Throw New ApiError(400, New JsonObject From {{"error", "invalid_request"}})
        End If
        Dim code = NewToken()
        _codes(code) = (query("code_challenge"), redirectUri)
        context.Response.RedirectLocation =
            redirectUri & "?code=" & code & "&state=" & Uri.EscapeDataString(If(query("state"), ""))
        Return (302, Nothing)
    End Function

    ''' <summary>
    ''' A code is spent by its first use, right or wrong. A refresh gives no new refresh token, as
    ''' Spotify often does.
    ''' </summary>
    Private Function Token(form As Specialized.NameValueCollection) As JsonObject
        ' The form's client_id is ignored in this stub, while Spotify requires it both when a PKCE
        ' code is exchanged and when a token is refreshed.
        Select Case form("grant_type")
            Case "authorization_code"
                Dim pending As (Challenge As String, RedirectUri As String) = Nothing
                If _codes.Remove(If(form("code"), ""), pending) AndAlso pending.RedirectUri = form("redirect_uri") Then
                    Dim hash = SHA256.HashData(Encoding.UTF8.GetBytes(If(form("code_verifier"), "")))
                    Dim challenge = Convert.ToBase64String(hash).TrimEnd("="c).Replace("+", "-").Replace("/", "_")
                    If challenge = pending.Challenge Then
                        Dim account = NewAccount()
                        Dim refreshToken = NewToken()
                        _refreshTokens(refreshToken) = account
                        Dim reply = IssueAccessToken(account)
                        reply("refresh_token") = refreshToken
                        Return reply
                    End If
                End If
            Case "refresh_token"
                Dim account As Account = Nothing
                If _refreshTokens.TryGetValue(If(form("refresh_token"), ""), account) Then Return IssueAccessToken(account)
        End Select
        Throw New ApiError(400, New JsonObject From {{"error", "invalid_grant"}})
    End Function

    Private Function IssueAccessToken(account As Account) As JsonObject
        Dim accessToken = NewToken()
        _accessTokens(accessToken) = account
        ' The token never lapses in this stub, whatever expires_in says, while Spotify refuses an
        ' access token once that hour has passed.
        Return New JsonObject From {{"access_token", accessToken}, {"token_type", "Bearer"}, {"expires_in", 3600}}
    End Function

    Private Function Authenticate(request As HttpListenerRequest) As Account
        Dim header = If(request.Headers("Authorization"), "")
        If Not header.StartsWith("Bearer ") Then Throw WebApiError(401, "No token provided")
        Dim account As Account = Nothing
        If Not _accessTokens.TryGetValue(header.Substring(7), account) Then Throw WebApiError(401, "Invalid access token")
        Return account
    End Function

    Private Function NewAccount() As Account
        Return New Account With {.Playlists = _catalogPlaylists.Select(Function(p) p.DeepClone().AsObject()).ToList()}
    End Function

    ' ── Web API ────────────────────────────────────────────────────────────

    ''' <summary>
    ''' Matches the query, case-insensitive, in a name, an artist or a publisher.
    ''' </summary>
    Private Function Search(request As HttpListenerRequest) As JsonObject
        Dim query = If(request.QueryString("q"), "").Trim()
        If query = "" Then Throw WebApiError(400, "No search query")
        Dim matches = Function(t As String) t IsNot Nothing AndAlso t.Contains(query, StringComparison.OrdinalIgnoreCase)
        ' Only one type name is understood here, so a comma-separated list such as track,album
        ' gets 400, though Spotify searches several types in one call.
        Select Case request.QueryString("type")
            Case "track"
                Dim found = _tracks.Keys.Where(Function(id) matches(Text(_tracks(id), "name")) OrElse ArtistNames(_trackAlbums(id)).Any(matches))
                Return New JsonObject From {{"tracks", Page(found.Select(Function(id) TrackJson(id, True)), request)}}
            Case "album"
                Dim found = _albums.Values.Where(Function(a) matches(Text(a, "name")) OrElse ArtistNames(a).Any(matches))
                Return New JsonObject From {{"albums", Page(found.Select(Function(a) AlbumJson(a, False)), request)}}
            Case "show"
                Dim found = _shows.Values.Where(Function(s) matches(Text(s, "name")) OrElse matches(Text(s, "publisher")))
                Return New JsonObject From {{"shows", Page(found.Select(Function(s) ShowJson(s)), request)}}
        End Select
        Throw WebApiError(400, "Unsupported search type")
    End Function

    Private Function CreatePlaylist(account As Account, body As JsonNode) As JsonObject
        Dim name = Text(body, "name")
        If String.IsNullOrWhiteSpace(name) Then Throw WebApiError(400, "Missing required field: name")
        Dim playlist As New JsonObject From {
            {"id", NewToken().Substring(0, 22)},
            {"name", name},
            {"description", If(Text(body, "description"), "")},
            {"public", If(body("public")?.GetValue(Of Boolean)(), True)},
            {"tracks", New JsonArray()}
        }
        ' Newest first, as the user's playlists are listed.
        account.Playlists.Insert(0, playlist)
        Return PlaylistJson(playlist, False)
    End Function

    ''' <summary>
    ''' Plays the first of "uris", or the offset's track in the context (the first when no offset
    ''' is given), on the given device.
    ''' </summary>
    Private Sub Play(account As Account, deviceId As String, body As JsonNode)
        ' A missing device_id is refused in this stub, while Spotify plays on the user's active
        ' device when no device is named.
        If String.IsNullOrEmpty(deviceId) Then Throw WebApiError(404, "Device not found")
        Dim playUri As String
        Dim contextUri = Text(body, "context_uri")
        If contextUri IsNot Nothing Then
            Dim contextTracks As IEnumerable(Of String)
            Dim parts = contextUri.Split(":"c)
            If parts.Length = 3 AndAlso parts(1) = "album" Then
                contextTracks = Find(_albums, parts(2))("tracks").AsArray().Select(Function(t) Text(t, "id"))
            ElseIf parts.Length = 3 AndAlso parts(1) = "playlist" Then
                contextTracks = FindPlaylist(account, parts(2))("tracks").AsArray().Select(Function(t) t.GetValue(Of String)())
            Else
                Throw WebApiError(400, "Invalid context uri")
            End If
            Dim contextUris = contextTracks.Select(Function(id) "spotify:track:" & id).ToList()
            ' Only offset.uri is read: an offset given by position is ignored and the context's
            ' first track plays, while Spotify honours offset.position.
            playUri = If(Text(body("offset"), "uri"), contextUris.FirstOrDefault())
            If playUri Is Nothing OrElse Not contextUris.Contains(playUri) Then Throw WebApiError(400, "Invalid offset")
        Else
            ' The uris after the first are dropped, while Spotify plays the whole list in order.
            playUri = body("uris")?.AsArray().FirstOrDefault()?.GetValue(Of String)()
            If Duration(playUri) < 0 Then Throw WebApiError(400, "Invalid track uri")
        End If
        account.PlayingUri = playUri
        account.PlayingSince = DateTime.UtcNow
    End Sub

    ''' <summary>
    ''' Progress runs with the clock from the start of playback and stops at the end of the item.
    ''' An episode's "item" is null, as Spotify answers without additional_types.
    ''' </summary>
    Private Function CurrentlyPlaying(account As Account) As (Status As Integer, Body As JsonNode)
        If account.PlayingUri Is Nothing Then Return (204, Nothing)
        Dim durationMs = Duration(account.PlayingUri)
        Dim progressMs = CLng(Math.Min((DateTime.UtcNow - account.PlayingSince).TotalMilliseconds, durationMs))
        Dim isTrack = account.PlayingUri.StartsWith("spotify:track:")
        Return (200, New JsonObject From {
            {"progress_ms", progressMs},
            {"is_playing", progressMs < durationMs},
            {"currently_playing_type", If(isTrack, "track", "episode")},
            {"item", If(isTrack, TrackJson(account.PlayingUri.Substring(14), True), Nothing)}
        })
    End Function

    ''' <summary>
    ''' The length of a catalog track or episode, or -1 for any other uri.
    ''' </summary>
    Private Function Duration(playUri As String) As Long
        Dim parts = If(playUri, "").Split(":"c)
        Dim item As JsonObject = Nothing
        If parts.Length = 3 AndAlso parts(0) = "spotify" AndAlso
           ((parts(1) = "track" AndAlso _tracks.TryGetValue(parts(2), item)) OrElse
            (parts(1) = "episode" AndAlso _episodes.TryGetValue(parts(2), item))) Then
            Return item("duration_ms").GetValue(Of Long)()
        End If
        Return -1
    End Function

    ' ── JSON in Spotify's shapes ───────────────────────────────────────────

    Private Function ArtistNames(album As JsonObject) As IEnumerable(Of String)
        Return album("artists").AsArray().Select(Function(a) _artists(a.GetValue(Of String)()))
    End Function

    Private Function ArtistsJson(album As JsonObject) As JsonArray
        Return New JsonArray(album("artists").AsArray().Select(Function(a) CType(New JsonObject From {
            {"id", a.GetValue(Of String)()},
            {"name", _artists(a.GetValue(Of String)())},
            {"uri", "spotify:artist:" & a.GetValue(Of String)()}
        }, JsonNode)).ToArray())
    End Function

    ''' <summary>
    ''' Tracks inside an album reply carry no album of their own.
    ''' </summary>
    Private Function TrackJson(id As String, withAlbum As Boolean) As JsonObject
        Dim track = Find(_tracks, id)
        Dim album = _trackAlbums(id)
        Dim reply As New JsonObject From {
            {"id", id},
            {"name", Text(track, "name")},
            {"uri", "spotify:track:" & id},
            {"duration_ms", track("duration_ms").GetValue(Of Long)()},
            {"track_number", album("tracks").AsArray().IndexOf(track) + 1},
            {"artists", ArtistsJson(album)}
        }
        If withAlbum Then reply("album") = AlbumJson(album, False)
        Return reply
    End Function

    Private Function AlbumJson(album As JsonObject, withTracks As Boolean) As JsonObject
        Dim id = Text(album, "id")
        Dim trackIds = album("tracks").AsArray().Select(Function(t) Text(t, "id")).ToList()
        ' images is always an empty array in this stub, while Spotify lists the album's cover art
        ' in several sizes.
        Dim reply As New JsonObject From {
            {"id", id},
            {"name", Text(album, "name")},
            {"uri", "spotify:album:" & id},
            {"artists", ArtistsJson(album)},
            {"images", New JsonArray()},
            {"release_date", Text(album, "release_date")},
            {"total_tracks", trackIds.Count}
        }
        If withTracks Then reply("tracks") = Page(trackIds.Select(Function(t) TrackJson(t, False)))
        Return reply
    End Function

    Private Function PlaylistJson(playlist As JsonObject, withTracks As Boolean) As JsonObject
        Dim id = Text(playlist, "id")
        Dim trackIds = playlist("tracks").AsArray().Select(Function(t) t.GetValue(Of String)()).ToList()
        Dim tracks As New JsonObject From {{"total", trackIds.Count}}
        If withTracks Then
            tracks = Page(trackIds.Select(Function(t) New JsonObject From {{"track", TrackJson(t, True)}}))
        End If
        ' owner.id is the fixed "utente" for every account here, while Spotify gives the owning
        ' user's own id.
        Return New JsonObject From {
            {"id", id},
            {"name", Text(playlist, "name")},
            {"uri", "spotify:playlist:" & id},
            {"description", Text(playlist, "description")},
            {"public", playlist("public").GetValue(Of Boolean)()},
            {"owner", New JsonObject From {{"id", "utente"}, {"display_name", _userName}}},
            {"images", New JsonArray()},
            {"tracks", tracks}
        }
    End Function

    Private Function ShowJson(show As JsonObject) As JsonObject
        Dim id = Text(show, "id")
        Return New JsonObject From {
            {"id", id},
            {"name", Text(show, "name")},
            {"uri", "spotify:show:" & id},
            {"description", Text(show, "description")},
            {"publisher", Text(show, "publisher")},
            {"total_episodes", show("episodes").AsArray().Count},
            {"images", New JsonArray()}
        }
    End Function

    Private Function EpisodeJson(episode As JsonNode) As JsonObject
        Dim id = Text(episode, "id")
        ' explicit and is_playable are fixed at False and True for every episode here, while
        ' Spotify reports each episode's own values.
        Return New JsonObject From {
            {"id", id},
            {"name", Text(episode, "name")},
            {"uri", "spotify:episode:" & id},
            {"description", Text(episode, "description")},
            {"release_date", Text(episode, "release_date")},
            {"duration_ms", episode("duration_ms").GetValue(Of Long)()},
            {"explicit", False},
            {"is_playable", True},
            {"images", New JsonArray()}
        }
    End Function

    ''' <summary>
    ''' One page of a list, as the request's limit and offset ask (limit 1 to 50, 20 when not
    ''' given). "next" is the request's own absolute address with the following offset, and null
    ''' on the last page. Without a request, as for the tracks embedded in an album or playlist
    ''' reply, the page holds the whole list.
    ''' </summary>
    Private Function Page(items As IEnumerable(Of JsonObject), Optional request As HttpListenerRequest = Nothing) As JsonObject
        Dim all = items.ToList()
        Dim limit = Math.Max(all.Count, 1)
        Dim offset = 0
        If request IsNot Nothing Then
            If Not Integer.TryParse(If(request.QueryString("limit"), "20"), limit) OrElse limit < 1 OrElse limit > 50 Then
                Throw WebApiError(400, "Invalid limit")
            End If
            If Not Integer.TryParse(If(request.QueryString("offset"), "0"), offset) OrElse offset < 0 Then
                Throw WebApiError(400, "Invalid offset")
            End If
        End If
        Dim nextUrl As String = Nothing
        If offset + limit < all.Count Then
            Dim query = HttpUtility.ParseQueryString(request.Url.Query)
            query("offset") = (offset + limit).ToString()
            nextUrl = request.Url.GetLeftPart(UriPartial.Path) & "?" & query.ToString()
        End If
        Return New JsonObject From {
            {"items", New JsonArray(all.Skip(offset).Take(limit).ToArray())},
            {"limit", limit},
            {"offset", offset},
            {"total", all.Count},
            {"next", nextUrl}
        }
    End Function

    ' ── Helpers ────────────────────────────────────────────────────────────

    Private Function Find(items As Dictionary(Of String, JsonObject), id As String) As JsonObject
        Dim item As JsonObject = Nothing
        If Not items.TryGetValue(id, item) Then Throw WebApiError(404, "Non existing id")
        Return item
    End Function

    Private Function FindPlaylist(account As Account, id As String) As JsonObject
        Dim playlist = account.Playlists.FirstOrDefault(Function(p) Text(p, "id") = id)
        If playlist Is Nothing Then Throw WebApiError(404, "Non existing id")
        Return playlist
    End Function

    ''' <summary>
    ''' A string member of a JSON object, or Nothing when the object or member is missing.
    ''' </summary>
    Private Shared Function Text(node As JsonNode, name As String) As String
        Return node?(name)?.GetValue(Of String)()
    End Function

    Private Shared Function NewToken() As String
        Return Convert.ToHexString(RandomNumberGenerator.GetBytes(24)).ToLowerInvariant()
    End Function

    Private Shared Function WebApiError(status As Integer, message As String) As ApiError
        Return New ApiError(status, New JsonObject From {
            {"error", New JsonObject From {{"status", status}, {"message", message}}}
        })
    End Function

End Class
