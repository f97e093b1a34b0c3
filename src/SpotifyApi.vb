' Wraps calls to the Spotify Web API. It reads the user's saved shows and playlists, searches
' tracks, albums and shows, loads podcast, album and playlist details, creates playlists, and
' starts playback. Each method builds its address from ApiBaseUrl and sends the bearer token from
' SpotifyAuth.AccessToken. A non-2xx reply becomes a plain Exception carrying the status and the
' raw body; otherwise the JSON is parsed with JsonDocument into the app's item types. The playback
' calls need SpotifyPlayer.DeviceId to be set before they are called. The shared state is Client
' and ApiBaseUrl, and SearchTracksAsync also writes the token into Client's default headers.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json

Module SpotifyApi

    ''' <summary>
    ''' A single HttpClient serves the methods that send through Client; the rest create and dispose
    ''' their own client on each call. Most users of Client put the Authorization header on each
    ''' HttpRequestMessage, so the token current at send time goes out. HttpClient adds a default
    ''' header only when the request lacks one, so a token left in DefaultRequestHeaders by
    ''' SearchTracksAsync does not override these per-request headers.
    ''' </summary>
    Private ReadOnly Client As New HttpClient()

    ''' <summary>
    ''' Read once, from SPOTIFY_API_URL when it is set, so the app can be pointed at a stand-in
    ''' server; every request address is built from it.
    ''' </summary>
    Private ReadOnly ApiBaseUrl As String =
        If(Environment.GetEnvironmentVariable("SPOTIFY_API_URL"), "https://api.spotify.com/v1")

    ''' <summary>
    ''' Sends one GET for the user's saved shows and turns each entry's nested show object into a
    ''' PodcastItem. It does not read a next link, so at most one page of 50 comes back. A missing
    ''' or non-array items property returns an empty list instead of an error.
    ''' </summary>
    Public Async Function GetSavedPodcastsAsync() As Task(Of List(Of PodcastItem))
        Dim podcasts As New List(Of PodcastItem)

        Dim url As String = ApiBaseUrl & "/me/shows?limit=50"

        Using req As New HttpRequestMessage(HttpMethod.Get, url)
            req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", SpotifyAuth.AccessToken)

            Using resp = Await Client.SendAsync(req)
                ' The body is read before the status check so that a failure message can include
                ' the server's own error text.
                Dim json As String = Await resp.Content.ReadAsStringAsync()

                ' Any non-2xx status throws a plain Exception whose message holds the numeric
                ' status code, a line break and then the raw body. Callers get no typed error to
                ' branch on.
                If Not resp.IsSuccessStatusCode Then
                    Throw New Exception(
                    "Errore caricamento podcast salvati: " &
                    CInt(resp.StatusCode).ToString() & Environment.NewLine &
                    json
                )
                End If

                Using doc = JsonDocument.Parse(json)
                    Dim root = doc.RootElement

                    ' Passing Nothing as the out argument only tests whether the key is present.
                    ' The element is looked up again with GetProperty on the next step.
                    If Not root.TryGetProperty("items", Nothing) Then
                        Return podcasts
                    End If

                    Dim items = root.GetProperty("items")

                    If items.ValueKind <> JsonValueKind.Array Then
                        Return podcasts
                    End If

                    For Each entry In items.EnumerateArray()

                        ' In /me/shows, l'oggetto podcast è dentro la proprietà "show"
                        Dim showObj As JsonElement
                        ' An entry without a show property, or with show set to JSON null, is
                        ' skipped, so one malformed entry does not stop the rest of the list.
                        If Not entry.TryGetProperty("show", showObj) Then
                            Continue For
                        End If

                        If showObj.ValueKind = JsonValueKind.Null Then
                            Continue For
                        End If

                        Dim podcast As New PodcastItem()
                        Dim p As JsonElement

                        ' Each string field is copied only when the key is present and not JSON
                        ' null, so absent fields keep the PodcastItem defaults. GetString still
                        ' throws InvalidOperationException if the value is a number, object or
                        ' array.
                        If showObj.TryGetProperty("id", p) AndAlso p.ValueKind <> JsonValueKind.Null Then
                            podcast.Id = p.GetString()
                        End If

                        If showObj.TryGetProperty("uri", p) AndAlso p.ValueKind <> JsonValueKind.Null Then
                            podcast.Uri = p.GetString()
                        End If

                        If showObj.TryGetProperty("name", p) AndAlso p.ValueKind <> JsonValueKind.Null Then
                            podcast.Name = p.GetString()
                        End If

                        If showObj.TryGetProperty("description", p) AndAlso p.ValueKind <> JsonValueKind.Null Then
                            podcast.Description = p.GetString()
                        End If

                        If showObj.TryGetProperty("publisher", p) AndAlso p.ValueKind <> JsonValueKind.Null Then
                            podcast.Publisher = p.GetString()
                        End If

                        ' total_episodes is read only when it is a JSON number. GetInt32 throws if
                        ' that number cannot be represented as an Int32.
                        If showObj.TryGetProperty("total_episodes", p) AndAlso p.ValueKind = JsonValueKind.Number Then
                            podcast.TotalEpisodes = p.GetInt32()
                        End If

                        Dim images As JsonElement
                        ' The first element of images is used as the cover. For images [ {url:A},
                        ' {url:B} ] ImageUrl becomes A. An empty array, or a first entry without a
                        ' non-null url, leaves ImageUrl unset.
                        If showObj.TryGetProperty("images", images) AndAlso
                       images.ValueKind = JsonValueKind.Array AndAlso
                       images.GetArrayLength() > 0 Then

                            Dim firstImage As JsonElement = images(0)
                            Dim imageUrl As JsonElement

                            If firstImage.TryGetProperty("url", imageUrl) AndAlso imageUrl.ValueKind <> JsonValueKind.Null Then
                                podcast.ImageUrl = imageUrl.GetString()
                            End If
                        End If

                        ' Every show that passed the show checks is added, even when all its
                        ' fields stayed unset.
                        podcasts.Add(podcast)

                    Next

                End Using
            End Using
        End Using

        Return podcasts
    End Function

    ''' <summary>
    ''' Starts one episode on the device whose id SpotifyPlayer.DeviceId holds, so that player must
    ''' already have reported its id. The URI is checked first and the device second, and neither
    ''' check contacts the server.
    ''' </summary>
    Public Async Function PlayEpisodeAsync(episodeUri As String) As Task

        If String.IsNullOrWhiteSpace(episodeUri) Then
            Throw New ArgumentException("URI episodio non valida.")
        End If

        If String.IsNullOrWhiteSpace(SpotifyPlayer.DeviceId) Then
            Throw New Exception("Il player Spotify non è ancora pronto.")
        End If

        ' The device id is percent-escaped because it goes into the query string; only the URI
        ' list travels in the body.
        Dim url As String =
        ApiBaseUrl & "/me/player/play?device_id=" &
        Uri.EscapeDataString(SpotifyPlayer.DeviceId)

        ' Serializing the anonymous object gives {"uris":["<episodeUri>"]}, a one-element list
        ' holding just the given URI.
        Dim body As String = JsonSerializer.Serialize(New With {
        .uris = New String() {episodeUri}
    })

        Using req As New HttpRequestMessage(HttpMethod.Put, url)
            req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", SpotifyAuth.AccessToken)
            req.Content = New StringContent(body, Encoding.UTF8, "application/json")

            ' On success the response body is never read and the function completes with no value.
            ' On failure the body is read only to build the exception message.
            Using resp As HttpResponseMessage = Await Client.SendAsync(req)

                If Not resp.IsSuccessStatusCode Then
                    Dim details As String = Await resp.Content.ReadAsStringAsync()
                    Throw New Exception(
                    "Errore riproduzione episodio Spotify: " &
                    CInt(resp.StatusCode).ToString() & Environment.NewLine &
                    details
                )
                End If

            End Using
        End Using

    End Function

    ''' <summary>
    ''' Fetches one show by id and maps it with the same null and kind rules as
    ''' GetSavedPodcastsAsync. The difference is that the fields are read from the root object
    ''' instead of a nested show property.
    ''' </summary>
    Public Async Function GetPodcastAsync(podcastId As String) As Task(Of PodcastItem)

        If String.IsNullOrWhiteSpace(podcastId) Then
            Throw New ArgumentException("ID podcast non valido.")
        End If

        ' The id is escaped before it is placed in the path, so characters such as / or ? inside
        ' it cannot change the request path or start a query.
        Dim url As String =
        ApiBaseUrl & "/shows/" &
        Uri.EscapeDataString(podcastId) &
        "?market=from_token"

        Using req As New HttpRequestMessage(HttpMethod.Get, url)
            req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", SpotifyAuth.AccessToken)

            Using resp As HttpResponseMessage = Await Client.SendAsync(req)
                Dim json As String = Await resp.Content.ReadAsStringAsync()

                If Not resp.IsSuccessStatusCode Then
                    Throw New Exception(
                    "Errore caricamento podcast: " &
                    CInt(resp.StatusCode).ToString() & Environment.NewLine &
                    json
                )
                End If

                ' If the body is not valid JSON, JsonDocument.Parse throws a JsonException, which
                ' reaches the caller unchanged.
                Using doc = JsonDocument.Parse(json)
                    Dim root = doc.RootElement

                    Dim podcast As New PodcastItem()
                    Dim p As JsonElement

                    If root.TryGetProperty("id", p) AndAlso p.ValueKind <> JsonValueKind.Null Then
                        podcast.Id = p.GetString()
                    End If

                    If root.TryGetProperty("uri", p) AndAlso p.ValueKind <> JsonValueKind.Null Then
                        podcast.Uri = p.GetString()
                    End If

                    If root.TryGetProperty("name", p) AndAlso p.ValueKind <> JsonValueKind.Null Then
                        podcast.Name = p.GetString()
                    End If

                    If root.TryGetProperty("description", p) AndAlso p.ValueKind <> JsonValueKind.Null Then
                        podcast.Description = p.GetString()
                    End If

                    If root.TryGetProperty("publisher", p) AndAlso p.ValueKind <> JsonValueKind.Null Then
                        podcast.Publisher = p.GetString()
                    End If

                    If root.TryGetProperty("total_episodes", p) AndAlso p.ValueKind = JsonValueKind.Number Then
                        podcast.TotalEpisodes = p.GetInt32()
                    End If

                    Dim images As JsonElement
                    If root.TryGetProperty("images", images) AndAlso
                   images.ValueKind = JsonValueKind.Array AndAlso
                   images.GetArrayLength() > 0 Then

                        Dim firstImage As JsonElement = images(0)
                        Dim imageUrl As JsonElement

                        If firstImage.TryGetProperty("url", imageUrl) AndAlso imageUrl.ValueKind <> JsonValueKind.Null Then
                            podcast.ImageUrl = imageUrl.GetString()
                        End If
                    End If

                    ' Returning from inside the nested Using blocks still disposes the document,
                    ' then the response, then the request, before the value reaches the caller.
                    Return podcast

                End Using
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Collects every episode of a show by following next links page by page, asking for 50 per
    ''' page, until the reply carries no string next. EpisodeNumber is a running position in the
    ''' order the pages arrive, starting at 1; it is not read from the server.
    ''' </summary>
    Public Async Function GetPodcastEpisodesAsync(podcastId As String) As Task(Of List(Of EpisodeItem))

        If String.IsNullOrWhiteSpace(podcastId) Then
            Throw New ArgumentException("ID podcast non valido.")
        End If

        Dim episodes As New List(Of EpisodeItem)

        Dim nextUrl As String =
        ApiBaseUrl & "/shows/" &
        Uri.EscapeDataString(podcastId) &
        "/episodes?market=from_token&limit=50"

        ' The counter lives outside the loop so that numbering continues across pages. With 120
        ' episodes in pages of 50, 50 and 20, the third page starts at 101 and the last episode
        ' gets 120.
        Dim episodeNumber As Integer = 1

        ' The loop ends when nextUrl becomes Nothing or whitespace. An error on any page throws,
        ' and the episodes gathered from earlier pages are lost with it.
        Do While Not String.IsNullOrWhiteSpace(nextUrl)

            Using req As New HttpRequestMessage(HttpMethod.Get, nextUrl)
                ' The token is read again for every page, so a value replaced in SpotifyAuth
                ' between pages is used for the pages that follow.
                req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", SpotifyAuth.AccessToken)

                Using resp As HttpResponseMessage = Await Client.SendAsync(req)
                    Dim json As String = Await resp.Content.ReadAsStringAsync()

                    If Not resp.IsSuccessStatusCode Then
                        Throw New Exception(
                        "Errore caricamento episodi: " &
                        CInt(resp.StatusCode).ToString() & Environment.NewLine &
                        json
                    )
                    End If

                    Using doc = JsonDocument.Parse(json)
                        Dim root = doc.RootElement

                        Dim items As JsonElement
                        If root.TryGetProperty("items", items) AndAlso items.ValueKind = JsonValueKind.Array Then
                            For Each entry In items.EnumerateArray()

                                ' Null entries are skipped before the counter moves, so they use
                                ' up no number. Items [A, null, B] give A number 1 and B number 2.
                                If entry.ValueKind = JsonValueKind.Null Then
                                    Continue For
                                End If

                                Dim episode As New EpisodeItem()
                                episode.EpisodeNumber = episodeNumber

                                Dim p As JsonElement

                                If entry.TryGetProperty("id", p) AndAlso p.ValueKind <> JsonValueKind.Null Then
                                    episode.Id = p.GetString()
                                End If

                                If entry.TryGetProperty("uri", p) AndAlso p.ValueKind <> JsonValueKind.Null Then
                                    episode.Uri = p.GetString()
                                End If

                                If entry.TryGetProperty("name", p) AndAlso p.ValueKind <> JsonValueKind.Null Then
                                    episode.Name = p.GetString()
                                End If

                                If entry.TryGetProperty("description", p) AndAlso p.ValueKind <> JsonValueKind.Null Then
                                    episode.Description = p.GetString()
                                End If

                                If entry.TryGetProperty("release_date", p) AndAlso p.ValueKind <> JsonValueKind.Null Then
                                    episode.ReleaseDate = p.GetString()
                                End If

                                ' duration_ms is read into an Int64 with GetInt64 and only when it
                                ' is a JSON number; a string or null leaves DurationMs at its
                                ' default.
                                If entry.TryGetProperty("duration_ms", p) AndAlso p.ValueKind = JsonValueKind.Number Then
                                    episode.DurationMs = p.GetInt64()
                                End If

                                ' A boolean is copied only when the value is literally true or
                                ' false, because GetBoolean throws on any other kind. Null or a
                                ' missing key leaves the default.
                                If entry.TryGetProperty("explicit", p) Then
                                    If p.ValueKind = JsonValueKind.True OrElse p.ValueKind = JsonValueKind.False Then
                                        episode.Explicit = p.GetBoolean()
                                    End If
                                End If

                                If entry.TryGetProperty("is_playable", p) Then
                                    If p.ValueKind = JsonValueKind.True OrElse p.ValueKind = JsonValueKind.False Then
                                        episode.IsPlayable = p.GetBoolean()
                                    End If
                                End If

                                Dim images As JsonElement
                                If entry.TryGetProperty("images", images) AndAlso
                                    images.ValueKind = JsonValueKind.Array AndAlso
                                    images.GetArrayLength() > 0 Then

                                    Dim firstImage As JsonElement = images(0)
                                    Dim imageUrl As JsonElement

                                    If firstImage.TryGetProperty("url", imageUrl) AndAlso imageUrl.ValueKind <> JsonValueKind.Null Then
                                        episode.ImageUrl = imageUrl.GetString()
                                    End If
                                End If

                                Dim resumePoint As JsonElement
                                ' resume_point is read only when it is an object. Its position and
                                ' its fully_played flag are each optional inside it, so an episode
                                ' can get one without the other.
                                If entry.TryGetProperty("resume_point", resumePoint) AndAlso resumePoint.ValueKind = JsonValueKind.Object Then

                                    Dim resumePositionMs As JsonElement
                                    If resumePoint.TryGetProperty("resume_position_ms", resumePositionMs) AndAlso resumePositionMs.ValueKind = JsonValueKind.Number Then
                                        episode.ResumePositionMs = resumePositionMs.GetInt64()
                                    End If

                                    Dim fullyPlayed As JsonElement
                                    If resumePoint.TryGetProperty("fully_played", fullyPlayed) Then
                                        If fullyPlayed.ValueKind = JsonValueKind.True OrElse fullyPlayed.ValueKind = JsonValueKind.False Then
                                            episode.FullyPlayed = fullyPlayed.GetBoolean()
                                        End If
                                    End If
                                End If

                                episodes.Add(episode)
                                episodeNumber += 1

                            Next
                        End If

                        Dim nextProp As JsonElement
                        ' next must be a JSON string for paging to continue; null, a missing key
                        ' or any other kind ends the loop. The address is used exactly as the
                        ' server sent it and does not pass through ApiBaseUrl again.
                        If root.TryGetProperty("next", nextProp) AndAlso nextProp.ValueKind = JsonValueKind.String Then
                            nextUrl = nextProp.GetString()
                        Else
                            nextUrl = Nothing
                        End If
                    End Using
                End Using
            End Using

        Loop

        Return episodes

    End Function

    ''' <summary>
    ''' Lists the user's playlists by following next links at 50 per page, with the same loop shape
    ''' as GetPodcastEpisodesAsync. Unlike the podcast parsers, string fields here are copied only
    ''' when their kind is String, so null or non-string values are ignored instead of reaching
    ''' GetString.
    ''' </summary>
    Public Async Function GetMyPlaylistsAsync() As Task(Of List(Of PlaylistItem))

        Dim playlists As New List(Of PlaylistItem)

        Dim nextUrl As String = ApiBaseUrl & "/me/playlists?limit=50"

        Do While Not String.IsNullOrWhiteSpace(nextUrl)

            Using req As New HttpRequestMessage(HttpMethod.Get, nextUrl)
                req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", SpotifyAuth.AccessToken)

                Using resp As HttpResponseMessage = Await Client.SendAsync(req)
                    Dim json As String = Await resp.Content.ReadAsStringAsync()

                    If Not resp.IsSuccessStatusCode Then
                        Throw New Exception(
                        "Errore caricamento playlist Spotify: " &
                        CInt(resp.StatusCode).ToString() & Environment.NewLine &
                        json
                    )
                    End If

                    Using doc = JsonDocument.Parse(json)
                        Dim root = doc.RootElement

                        Dim items As JsonElement
                        If root.TryGetProperty("items", items) AndAlso items.ValueKind = JsonValueKind.Array Then
                            For Each entry In items.EnumerateArray()

                                ' Entries that are not objects, such as null, are skipped before
                                ' any TryGetProperty call, because TryGetProperty throws
                                ' InvalidOperationException on a non-object element.
                                If entry.ValueKind <> JsonValueKind.Object Then
                                    Continue For
                                End If

                                Dim playlist As New PlaylistItem()
                                Dim p As JsonElement

                                If entry.TryGetProperty("id", p) AndAlso p.ValueKind = JsonValueKind.String Then
                                    playlist.Id = p.GetString()
                                End If

                                If entry.TryGetProperty("uri", p) AndAlso p.ValueKind = JsonValueKind.String Then
                                    playlist.Uri = p.GetString()
                                End If

                                If entry.TryGetProperty("name", p) AndAlso p.ValueKind = JsonValueKind.String Then
                                    playlist.Name = p.GetString()
                                End If

                                If entry.TryGetProperty("description", p) AndAlso p.ValueKind = JsonValueKind.String Then
                                    playlist.Description = p.GetString()
                                End If

                                ' IsPublic is set whenever the key exists. It is True only for
                                ' JSON true, so both false and null give False, while a missing
                                ' key leaves the default.
                                If entry.TryGetProperty("public", p) Then
                                    playlist.IsPublic = (p.ValueKind = JsonValueKind.True)
                                End If

                                Dim owner As JsonElement
                                If entry.TryGetProperty("owner", owner) AndAlso owner.ValueKind = JsonValueKind.Object Then
                                    If owner.TryGetProperty("display_name", p) AndAlso p.ValueKind = JsonValueKind.String Then
                                        playlist.Owner = p.GetString()
                                    End If
                                End If

                                Dim images As JsonElement
                                If entry.TryGetProperty("images", images) AndAlso images.ValueKind = JsonValueKind.Array AndAlso images.GetArrayLength() > 0 Then
                                    Dim firstImage As JsonElement = images(0)

                                    If firstImage.TryGetProperty("url", p) AndAlso p.ValueKind = JsonValueKind.String Then
                                        playlist.ImageUrl = p.GetString()
                                    End If
                                End If

                                ' The track count is taken from the tracks.total summary object,
                                ' so this method never loads the tracks themselves.
                                Dim tracks As JsonElement
                                If entry.TryGetProperty("tracks", tracks) AndAlso tracks.ValueKind = JsonValueKind.Object Then
                                    If tracks.TryGetProperty("total", p) AndAlso p.ValueKind = JsonValueKind.Number Then
                                        playlist.TrackCount = p.GetInt32()
                                    End If
                                End If

                                ' Playlists without a usable id are dropped, so every returned
                                ' item has a non-blank Id even though its other fields may be
                                ' empty.
                                If Not String.IsNullOrWhiteSpace(playlist.Id) Then
                                    playlists.Add(playlist)
                                End If

                            Next
                        End If

                        Dim nextProp As JsonElement
                        If root.TryGetProperty("next", nextProp) AndAlso nextProp.ValueKind = JsonValueKind.String Then
                            nextUrl = nextProp.GetString()
                        Else
                            nextUrl = Nothing
                        End If

                    End Using
                End Using
            End Using

        Loop

        Return playlists

    End Function

    ''' <summary>
    ''' Creates a playlist for the current user with a POST and maps the server's reply into a
    ''' PlaylistItem. The name is required and is trimmed before sending; a Nothing description is
    ''' sent as an empty string.
    ''' </summary>
    Public Async Function CreatePlaylistAsync(
    name As String,
    description As String,
    isPublic As Boolean
) As Task(Of PlaylistItem)

        If String.IsNullOrWhiteSpace(name) Then
            Throw New ArgumentException("Il nome della playlist è obbligatorio.")
        End If

        Dim url As String = ApiBaseUrl & "/me/playlists"

        ' The brackets in .[public] let a VB keyword serve as the member name, so the body gets a
        ' public key. Name "  Mix  ", description Nothing and isPublic True give
        ' {"name":"Mix","description":"","public":true}.
        Dim body As String = JsonSerializer.Serialize(New With {
        .name = name.Trim(),
        .description = If(description, "").Trim(),
        .[public] = isPublic
    })

        Using req As New HttpRequestMessage(HttpMethod.Post, url)
            req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", SpotifyAuth.AccessToken)
            req.Content = New StringContent(body, Encoding.UTF8, "application/json")

            Using resp As HttpResponseMessage = Await Client.SendAsync(req)
                Dim json As String = Await resp.Content.ReadAsStringAsync()

                If Not resp.IsSuccessStatusCode Then
                    Throw New Exception(
                    "Errore creazione playlist Spotify: " &
                    CInt(resp.StatusCode).ToString() &
                    Environment.NewLine & json
                )
                End If

                ' The reply is parsed with the same String-kind checks used by
                ' GetMyPlaylistsAsync, and public follows the same rule that only JSON true gives
                ' True.
                Using doc As JsonDocument = JsonDocument.Parse(json)
                    Dim root As JsonElement = doc.RootElement
                    Dim playlist As New PlaylistItem()
                    Dim p As JsonElement

                    If root.TryGetProperty("id", p) AndAlso p.ValueKind = JsonValueKind.String Then
                        playlist.Id = p.GetString()
                    End If

                    If root.TryGetProperty("uri", p) AndAlso p.ValueKind = JsonValueKind.String Then
                        playlist.Uri = p.GetString()
                    End If

                    If root.TryGetProperty("name", p) AndAlso p.ValueKind = JsonValueKind.String Then
                        playlist.Name = p.GetString()
                    End If

                    If root.TryGetProperty("description", p) AndAlso p.ValueKind = JsonValueKind.String Then
                        playlist.Description = p.GetString()
                    End If

                    If root.TryGetProperty("public", p) Then
                        playlist.IsPublic = (p.ValueKind = JsonValueKind.True)
                    End If

                    Dim owner As JsonElement
                    If root.TryGetProperty("owner", owner) AndAlso owner.ValueKind = JsonValueKind.Object Then
                        If owner.TryGetProperty("display_name", p) AndAlso p.ValueKind = JsonValueKind.String Then
                            playlist.Owner = p.GetString()
                        End If
                    End If

                    ' TrackCount is fixed at 0 instead of being read from the reply. Images are
                    ' not read either, so ImageUrl keeps its default.
                    playlist.TrackCount = 0
                    Return playlist

                End Using
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Searches tracks by free text and returns up to 20 TrackItems. A blank query returns an empty
    ''' list without any request, and a blank token throws before any request. Parsing uses
    ''' GetProperty throughout, so a missing field in any result throws KeyNotFoundException and no
    ''' partial list is returned.
    ''' </summary>
    Public Async Function SearchTracksAsync(query As String) As Task(Of List(Of TrackItem))
        Dim tracks As New List(Of TrackItem)
        If String.IsNullOrWhiteSpace(query) Then Return tracks
        If String.IsNullOrWhiteSpace(SpotifyAuth.AccessToken) Then Throw New Exception("Access token non disponibile.")
        ' The token goes onto the shared Client's default headers instead of onto a request
        ' message. The GetAsync below picks it up from there, and it stays on Client after this
        ' method returns.
        Client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", SpotifyAuth.AccessToken)
        ' The query is percent-escaped, so rock & roll becomes rock%20%26%20roll and cannot add
        ' parameters of its own to the URL.
        Dim url As String = ApiBaseUrl & "/search?q=" & Uri.EscapeDataString(query) & "&type=track&limit=20"
        Dim json As String
        ' The body is kept in json so that the response is disposed before parsing begins.
        Using resp As HttpResponseMessage = Await Client.GetAsync(url)
            json = Await resp.Content.ReadAsStringAsync()
            If Not resp.IsSuccessStatusCode Then Throw New Exception("Errore Spotify: " & resp.StatusCode & " - " & json)
        End Using
        Using doc = JsonDocument.Parse(json)
            Dim root = doc.RootElement.GetProperty("tracks").GetProperty("items")
            For Each item In root.EnumerateArray()
                Dim artists As New List(Of String)
                ' All artist names are joined with a comma and a space, so artists A and B give
                ' "A, B".
                For Each a In item.GetProperty("artists").EnumerateArray()
                    artists.Add(a.GetProperty("name").GetString())
                Next
                Dim imageUrl As String = ""
                Dim album = item.GetProperty("album")
                Dim images = album.GetProperty("images")
                ' The cover comes from the album's first image. An empty images array leaves
                ' ImageUrl as the empty string, not Nothing.
                If images.GetArrayLength() > 0 Then imageUrl = images(0).GetProperty("url").GetString()
                tracks.Add(New TrackItem With {
                .Id = item.GetProperty("id").GetString(),
                .Name = item.GetProperty("name").GetString(),
                .Artist = String.Join(", ", artists),
                .AlbumName = album.GetProperty("name").GetString(),
                .Uri = item.GetProperty("uri").GetString(),
                .ImageUrl = imageUrl,
                .DurationMs = item.GetProperty("duration_ms").GetInt64()
            })
            Next
        End Using
        Return tracks
    End Function

    ''' <summary>
    ''' Starts one track on the app's player device with a PUT carrying a one-element uris list. It
    ''' uses its own HttpClient, which is disposed at the end of the call, rather than the shared
    ''' Client. trackUri itself is not checked before it is sent.
    ''' </summary>
    Public Async Function PlayTrackAsync(trackUri As String) As Task
        If String.IsNullOrWhiteSpace(SpotifyAuth.AccessToken) Then Throw New Exception("Access token non disponibile.")
        If String.IsNullOrWhiteSpace(SpotifyPlayer.DeviceId) Then Throw New Exception("Il player EasySpotify non è ancora pronto.")
        Using httpClient As New HttpClient()
            httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", SpotifyAuth.AccessToken)
            Dim body As String = JsonSerializer.Serialize(New With {.uris = New String() {trackUri}})
            Dim content As New StringContent(body, Encoding.UTF8, "application/json")
            Dim url As String = ApiBaseUrl & "/me/player/play?device_id=" & Uri.EscapeDataString(SpotifyPlayer.DeviceId)
            Dim resp As HttpResponseMessage = Await httpClient.PutAsync(url, content)
            ' A non-2xx reply has its body read into the exception message. On success nothing is
            ' read and the method returns.
            If Not resp.IsSuccessStatusCode Then
                Dim errorDetails As String = Await resp.Content.ReadAsStringAsync()
                Throw New Exception("Impossibile avviare il brano." & Environment.NewLine & "Spotify: " & resp.StatusCode & Environment.NewLine & errorDetails)
            End If
        End Using
    End Function

    ''' <summary>
    ''' Reports what is playing now, or returns Nothing in four cases: no token, a 204 No Content
    ''' reply, a reply without item, or item set to null. Once item is present, the other fields are
    ''' read with GetProperty, so a missing album, artists, progress_ms or is_playing throws.
    ''' </summary>
    Public Async Function GetCurrentlyPlayingAsync() As Task(Of CurrentlyPlaying)
        If String.IsNullOrWhiteSpace(SpotifyAuth.AccessToken) Then Return Nothing
        Using httpClient As New HttpClient()
            httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", SpotifyAuth.AccessToken)
            Dim response As HttpResponseMessage = Await httpClient.GetAsync(ApiBaseUrl & "/me/player/currently-playing")
            ' The 204 check runs before the body is read, because that status carries no JSON to
            ' parse.
            If response.StatusCode = HttpStatusCode.NoContent Then Return Nothing
            Dim json As String = Await response.Content.ReadAsStringAsync()
            If Not response.IsSuccessStatusCode Then Throw New Exception("Errore Spotify: " & response.StatusCode & " - " & json)
            Using doc = JsonDocument.Parse(json)
                Dim root = doc.RootElement
                Dim itemProp As JsonElement
                If Not root.TryGetProperty("item", itemProp) Then Return Nothing
                If itemProp.ValueKind = JsonValueKind.Null Then Return Nothing
                Dim artists As New List(Of String)
                For Each a In itemProp.GetProperty("artists").EnumerateArray()
                    artists.Add(a.GetProperty("name").GetString())
                Next
                Dim albumProp = itemProp.GetProperty("album")
                Dim imageUrlStr As String = ""
                Dim imagesProp = albumProp.GetProperty("images")
                If imagesProp.GetArrayLength() > 0 Then imageUrlStr = imagesProp(0).GetProperty("url").GetString()
                ' DurationMs and ProgressMs are read with GetInt32 here, so a value above
                ' Int32.MaxValue, 2147483647 ms or about 24.8 days, would throw.
                Return New CurrentlyPlaying With {
                .Title = itemProp.GetProperty("name").GetString(),
                .Artist = String.Join(", ", artists),
                .Album = albumProp.GetProperty("name").GetString(),
                .Uri = itemProp.GetProperty("uri").GetString(),
                .ImageUrl = imageUrlStr,
                .DurationMs = itemProp.GetProperty("duration_ms").GetInt32(),
                .ProgressMs = root.GetProperty("progress_ms").GetInt32(),
                .IsPlaying = root.GetProperty("is_playing").GetBoolean()
            }
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Searches albums by free text and returns up to 20 AlbumItems. It uses the same guard order
    ''' and strict GetProperty parsing as SearchTracksAsync, but with its own HttpClient per call
    ''' and a per-client Authorization header.
    ''' </summary>
    Public Async Function SearchAlbumsAsync(query As String) As Task(Of List(Of AlbumItem))
        Dim albums As New List(Of AlbumItem)
        If String.IsNullOrWhiteSpace(query) Then Return albums
        If String.IsNullOrWhiteSpace(SpotifyAuth.AccessToken) Then Throw New Exception("Access token non disponibile.")
        Using httpClient As New HttpClient()
            httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", SpotifyAuth.AccessToken)
            Dim url As String = ApiBaseUrl & "/search?q=" & Uri.EscapeDataString(query) & "&type=album&limit=20"
            Dim response As HttpResponseMessage = Await httpClient.GetAsync(url)
            Dim json As String = Await response.Content.ReadAsStringAsync()
            If Not response.IsSuccessStatusCode Then Throw New Exception("Errore Spotify: " & response.StatusCode & " - " & json)
            Using doc = JsonDocument.Parse(json)
                ' The results sit under albums.items because type=album was requested. A reply
                ' missing either key throws.
                Dim root = doc.RootElement.GetProperty("albums").GetProperty("items")
                For Each item In root.EnumerateArray()
                    Dim artists As New List(Of String)
                    For Each a In item.GetProperty("artists").EnumerateArray()
                        artists.Add(a.GetProperty("name").GetString())
                    Next
                    Dim imageUrl As String = ""
                    Dim images = item.GetProperty("images")
                    ' The cover is the album's own first image, not a track's, and all artist
                    ' names are joined with ", ".
                    If images.GetArrayLength() > 0 Then imageUrl = images(0).GetProperty("url").GetString()
                    albums.Add(New AlbumItem With {
                    .Id = item.GetProperty("id").GetString(),
                    .Name = item.GetProperty("name").GetString(),
                    .Artist = String.Join(", ", artists),
                    .Uri = item.GetProperty("uri").GetString(),
                    .ImageUrl = imageUrl,
                    .ReleaseDate = item.GetProperty("release_date").GetString(),
                    .TotalTracks = item.GetProperty("total_tracks").GetInt32()
                })
                Next
            End Using
        End Using
        Return albums
    End Function

    ''' <summary>
    ''' Loads one album and its track listing into an AlbumDetail. The album fields are set first so
    ''' that each track can copy detail.Name and the album cover. As a result every TrackItem here
    ''' shares the album's ImageUrl, and DurationMs is not set for these tracks.
    ''' </summary>
    Public Async Function GetAlbumAsync(albumId As String) As Task(Of AlbumDetail)
        If String.IsNullOrWhiteSpace(albumId) Then Throw New ArgumentException("ID album non valido.")
        If String.IsNullOrWhiteSpace(SpotifyAuth.AccessToken) Then Throw New Exception("Access token non disponibile.")
        Using httpClient As New HttpClient()
            httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", SpotifyAuth.AccessToken)
            Dim url As String = ApiBaseUrl & "/albums/" & Uri.EscapeDataString(albumId)
            Dim response As HttpResponseMessage = Await httpClient.GetAsync(url)
            Dim json As String = Await response.Content.ReadAsStringAsync()
            If Not response.IsSuccessStatusCode Then Throw New Exception("Errore Spotify: " & response.StatusCode & " - " & json)
            Using doc = JsonDocument.Parse(json)
                Dim root = doc.RootElement
                Dim artists As New List(Of String)
                For Each a In root.GetProperty("artists").EnumerateArray()
                    artists.Add(a.GetProperty("name").GetString())
                Next
                Dim artistStr = String.Join(", ", artists)
                Dim imageUrl As String = ""
                Dim images = root.GetProperty("images")
                If images.GetArrayLength() > 0 Then imageUrl = images(0).GetProperty("url").GetString()
                Dim detail As New AlbumDetail With {
                .Id = root.GetProperty("id").GetString(),
                .Name = root.GetProperty("name").GetString(),
                .Artist = artistStr,
                .ImageUrl = imageUrl,
                .ReleaseDate = root.GetProperty("release_date").GetString(),
                .TotalTracks = root.GetProperty("total_tracks").GetInt32(),
                .Uri = root.GetProperty("uri").GetString()
            }
                ' Tracks are read only from tracks.items in this one reply and are added to
                ' detail.Tracks in the order given; no next link is followed.
                Dim tracksObj = root.GetProperty("tracks")
                Dim items = tracksObj.GetProperty("items")
                For Each item In items.EnumerateArray()
                    Dim trackArtists As New List(Of String)
                    For Each a In item.GetProperty("artists").EnumerateArray()
                        trackArtists.Add(a.GetProperty("name").GetString())
                    Next
                    detail.Tracks.Add(New TrackItem With {
                    .Id = item.GetProperty("id").GetString(),
                    .Name = item.GetProperty("name").GetString(),
                    .Artist = String.Join(", ", trackArtists),
                    .AlbumName = detail.Name,
                    .Uri = item.GetProperty("uri").GetString(),
                    .ImageUrl = imageUrl
                })
                Next
                Return detail
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Plays a context, such as an album, starting at the given track on the app's player device.
    ''' The token and device checks come first and throw before any request is made.
    ''' </summary>
    Public Async Function PlayTrackInContextAsync(contextUri As String, trackUri As String) As Task
        If String.IsNullOrWhiteSpace(SpotifyAuth.AccessToken) Then Throw New Exception("Access token non disponibile.")
        If String.IsNullOrWhiteSpace(SpotifyPlayer.DeviceId) Then Throw New Exception("Il player EasySpotify non è ancora pronto.")
        Using httpClient As New HttpClient()
            httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", SpotifyAuth.AccessToken)
            ' With contextUri C and trackUri T, the body is
            ' {"context_uri":"C","offset":{"uri":"T"},"position_ms":0}. The nested anonymous
            ' object becomes the offset object that chooses the starting track by its URI.
            Dim body As String = JsonSerializer.Serialize(New With {
            .context_uri = contextUri,
            .offset = New With {.uri = trackUri},
            .position_ms = 0
        })
            Dim content As New StringContent(body, Encoding.UTF8, "application/json")
            Dim url As String = ApiBaseUrl & "/me/player/play?device_id=" & Uri.EscapeDataString(SpotifyPlayer.DeviceId)
            Dim resp As HttpResponseMessage = Await httpClient.PutAsync(url, content)
            If Not resp.IsSuccessStatusCode Then
                Dim errorDetails As String = Await resp.Content.ReadAsStringAsync()
                Throw New Exception("Impossibile avviare l'album." & Environment.NewLine & "Spotify: " & resp.StatusCode & Environment.NewLine & errorDetails)
            End If
        End Using
    End Function

    ''' <summary>
    ''' Loads one playlist and its tracks into a PlaylistDetail with a single request. Each key is
    ''' first tested with TryGetProperty(name, Nothing) and then read again with GetProperty, so
    ''' every present key is looked up twice.
    ''' </summary>
    Public Async Function GetPlaylistAsync(playlistId As String) As Task(Of PlaylistDetail)

        If String.IsNullOrWhiteSpace(playlistId) Then
            Throw New ArgumentException("Playlist ID non valido.")
        End If

        ' The playlist id is escaped before it goes into the path, just as the show and album ids
        ' are.
        Dim url As String =
        ApiBaseUrl & "/playlists/" &
        Uri.EscapeDataString(playlistId)

        Using req As New HttpRequestMessage(HttpMethod.Get, url)
            req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", SpotifyAuth.AccessToken)

            Using resp As HttpResponseMessage = Await Client.SendAsync(req)
                Dim json As String = Await resp.Content.ReadAsStringAsync()

                If Not resp.IsSuccessStatusCode Then
                    Throw New Exception(
                    "Errore caricamento playlist Spotify: " &
                    CInt(resp.StatusCode).ToString() & Environment.NewLine &
                    json
                )
                End If

                Using doc = JsonDocument.Parse(json)
                    Dim root As JsonElement = doc.RootElement

                    Dim playlist As New PlaylistDetail()

                    ' Informazioni base
                    If root.TryGetProperty("id", Nothing) Then
                        ' id, uri and name are read with GetString whenever the key exists, with
                        ' no null check, unlike description and public below.
                        playlist.Id = root.GetProperty("id").GetString()
                    End If

                    If root.TryGetProperty("uri", Nothing) Then
                        playlist.Uri = root.GetProperty("uri").GetString()
                    End If

                    If root.TryGetProperty("name", Nothing) Then
                        playlist.Name = root.GetProperty("name").GetString()
                    End If

                    If root.TryGetProperty("description", Nothing) Then
                        Dim descProp As JsonElement = root.GetProperty("description")
                        If descProp.ValueKind <> JsonValueKind.Null Then
                            playlist.Description = descProp.GetString()
                        End If
                    End If

                    If root.TryGetProperty("public", Nothing) Then
                        ' public is copied only when it is true or false, so null leaves IsPublic
                        ' at its default. In GetMyPlaylistsAsync, by contrast, null gives False.
                        Dim pubProp As JsonElement = root.GetProperty("public")
                        If pubProp.ValueKind = JsonValueKind.True OrElse pubProp.ValueKind = JsonValueKind.False Then
                            playlist.IsPublic = pubProp.GetBoolean()
                        End If
                    End If

                    ' Owner
                    If root.TryGetProperty("owner", Nothing) Then
                        Dim ownerProp As JsonElement = root.GetProperty("owner")
                        If ownerProp.TryGetProperty("display_name", Nothing) Then
                            Dim ownerName As JsonElement = ownerProp.GetProperty("display_name")
                            If ownerName.ValueKind <> JsonValueKind.Null Then
                                playlist.Owner = ownerName.GetString()
                            End If
                        End If
                    End If

                    ' Immagine principale
                    If root.TryGetProperty("images", Nothing) Then
                        ' The cover is the playlist's first image. A non-array or empty images
                        ' value leaves ImageUrl unset.
                        Dim imagesProp As JsonElement = root.GetProperty("images")
                        If imagesProp.ValueKind = JsonValueKind.Array AndAlso imagesProp.GetArrayLength() > 0 Then
                            Dim firstImage As JsonElement = imagesProp(0)
                            If firstImage.TryGetProperty("url", Nothing) Then
                                playlist.ImageUrl = firstImage.GetProperty("url").GetString()
                            End If
                        End If
                    End If

                    ' Tracks
                    If root.TryGetProperty("tracks", Nothing) Then
                        Dim tracksSection As JsonElement = root.GetProperty("tracks")

                        If tracksSection.TryGetProperty("total", Nothing) Then
                            ' TrackCount is the server's total and does not depend on how many
                            ' items this reply lists, so it can differ from Tracks.Count.
                            playlist.TrackCount = tracksSection.GetProperty("total").GetInt32()
                        End If

                        If tracksSection.TryGetProperty("items", Nothing) Then
                            Dim items As JsonElement = tracksSection.GetProperty("items")

                            If items.ValueKind = JsonValueKind.Array Then
                                ' TrackNumber counts only the tracks actually added. A wrapper
                                ' whose track is null does not move the counter, so items [A,
                                ' null, B] number A as 1 and B as 2.
                                Dim trackNumber As Integer = 1

                                For Each itemWrapper As JsonElement In items.EnumerateArray()

                                    ' Spesso Spotify mette il vero oggetto brano dentro "track"
                                    If itemWrapper.TryGetProperty("track", Nothing) Then

                                        ' Wrappers without a track key are skipped in the same way
                                        ' and also use up no number.
                                        Dim trackProp As JsonElement = itemWrapper.GetProperty("track")

                                        If trackProp.ValueKind <> JsonValueKind.Null Then
                                            Dim track As New TrackItem()
                                            track.TrackNumber = trackNumber

                                            ' id is checked for null separately, so a track
                                            ' without an id is still added, with Id left unset.
                                            If trackProp.TryGetProperty("id", Nothing) Then
                                                Dim trackIdProp As JsonElement = trackProp.GetProperty("id")
                                                If trackIdProp.ValueKind <> JsonValueKind.Null Then
                                                    track.Id = trackIdProp.GetString()
                                                End If
                                            End If

                                            If trackProp.TryGetProperty("uri", Nothing) Then
                                                track.Uri = trackProp.GetProperty("uri").GetString()
                                            End If

                                            If trackProp.TryGetProperty("name", Nothing) Then
                                                track.Name = trackProp.GetProperty("name").GetString()
                                            End If

                                            If trackProp.TryGetProperty("duration_ms", Nothing) Then
                                                track.DurationMs = trackProp.GetProperty("duration_ms").GetInt64()
                                            End If

                                            ' Artist principale
                                            If trackProp.TryGetProperty("artists", Nothing) Then
                                                Dim artistsProp As JsonElement = trackProp.GetProperty("artists")
                                                ' Only the first artist is kept, unlike the search
                                                ' and album methods, which join every name. Artists
                                                ' A and B give just A.
                                                If artistsProp.ValueKind = JsonValueKind.Array AndAlso artistsProp.GetArrayLength() > 0 Then
                                                    Dim firstArtist As JsonElement = artistsProp(0)
                                                    If firstArtist.TryGetProperty("name", Nothing) Then
                                                        track.Artist = firstArtist.GetProperty("name").GetString()
                                                    End If
                                                End If
                                            End If

                                            ' Album + immagine
                                            If trackProp.TryGetProperty("album", Nothing) Then
                                                ' The album name and the first album image supply
                                                ' the track's AlbumName and ImageUrl; a track
                                                ' without an album object keeps both at their
                                                ' defaults.
                                                Dim albumProp As JsonElement = trackProp.GetProperty("album")

                                                If albumProp.TryGetProperty("name", Nothing) Then
                                                    track.AlbumName = albumProp.GetProperty("name").GetString()
                                                End If

                                                If albumProp.TryGetProperty("images", Nothing) Then
                                                    Dim albumImages As JsonElement = albumProp.GetProperty("images")
                                                    If albumImages.ValueKind = JsonValueKind.Array AndAlso albumImages.GetArrayLength() > 0 Then
                                                        Dim firstAlbumImage As JsonElement = albumImages(0)
                                                        If firstAlbumImage.TryGetProperty("url", Nothing) Then
                                                            track.ImageUrl = firstAlbumImage.GetProperty("url").GetString()
                                                        End If
                                                    End If
                                                End If
                                            End If

                                            playlist.Tracks.Add(track)
                                            trackNumber += 1
                                        End If
                                    End If

                                Next
                            End If
                        End If
                    End If

                    Return playlist

                End Using
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Searches shows by free text, up to 30 results, through the shared Client with a per-request
    ''' token. A blank query returns an empty list without any request. A reply without shows, or
    ''' without shows.items, also returns an empty list.
    ''' </summary>
    Public Async Function SearchPodcastsAsync(query As String) As Task(Of List(Of PodcastItem))
        Dim podcasts As New List(Of PodcastItem)
        If String.IsNullOrWhiteSpace(query) Then Return podcasts

        Dim encodedQuery As String = Uri.EscapeDataString(query)
        Dim searchUrl As String = ApiBaseUrl & "/search?q=" & encodedQuery & "&type=show&limit=30"

        Using req As New HttpRequestMessage(HttpMethod.Get, searchUrl)
            req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", SpotifyAuth.AccessToken)

            Using resp = Await Client.SendAsync(req)
                Dim json As String = Await resp.Content.ReadAsStringAsync()
                If Not resp.IsSuccessStatusCode Then
                    Throw New Exception(
                    "Errore ricerca podcast Spotify: " &
                    CInt(resp.StatusCode).ToString() & Environment.NewLine &
                    json
                )
                End If

                Using doc = JsonDocument.Parse(json)
                    Dim root = doc.RootElement

                    Dim showsObj As JsonElement
                    If Not root.TryGetProperty("shows", showsObj) Then Return podcasts

                    Dim itemsArray As JsonElement
                    If Not showsObj.TryGetProperty("items", itemsArray) Then Return podcasts

                    For Each item In itemsArray.EnumerateArray()
                        ' Null results are skipped. Other fields are read with GetString or
                        ' GetInt32 whenever their key exists, with no kind check, unlike
                        ' GetSavedPodcastsAsync, so a JSON null description or publisher is stored
                        ' as Nothing.
                        If item.ValueKind = JsonValueKind.Null Then Continue For

                        Dim podcast As New PodcastItem()

                        If item.TryGetProperty("id", Nothing) Then
                            podcast.Id = item.GetProperty("id").GetString()
                        End If

                        If item.TryGetProperty("uri", Nothing) Then
                            podcast.Uri = item.GetProperty("uri").GetString()
                        End If

                        If item.TryGetProperty("name", Nothing) Then
                            podcast.Name = item.GetProperty("name").GetString()
                        End If

                        If item.TryGetProperty("description", Nothing) Then
                            podcast.Description = item.GetProperty("description").GetString()
                        End If

                        If item.TryGetProperty("publisher", Nothing) Then
                            podcast.Publisher = item.GetProperty("publisher").GetString()
                        End If

                        If item.TryGetProperty("total_episodes", Nothing) Then
                            podcast.TotalEpisodes = item.GetProperty("total_episodes").GetInt32()
                        End If

                        Dim imagesObj As JsonElement
                        If item.TryGetProperty("images", imagesObj) AndAlso
                        imagesObj.ValueKind = JsonValueKind.Array AndAlso
                        imagesObj.GetArrayLength() > 0 Then

                            Dim firstImage As JsonElement = imagesObj(0)
                            If firstImage.TryGetProperty("url", Nothing) Then
                                podcast.ImageUrl = firstImage.GetProperty("url").GetString()
                            End If
                        End If

                        ' Every non-null result is added in the server's order, even when it has
                        ' no id.
                        podcasts.Add(podcast)
                    Next
                End Using
            End Using
        End Using

        Return podcasts
    End Function

End Module
