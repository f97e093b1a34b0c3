' Hosts a Web Playback SDK page inside a WebView2 control and connects it to .NET. InitializeAsync
' must run first: it prepares a per-user data folder, attaches the message handler, loads
' Web\player.html, waits for navigation to finish, and then passes in the current access token.
' Commands go to the page as JavaScript calls through ExecuteScriptAsync. The page reports back
' with JSON messages, which WebMessageReceived turns into this module's events. PlayerWebView and
' DeviceId are shared state, set by initialization and by the page's "ready" message.
Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports System.Threading.Tasks
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.Wpf

''' <summary>
''' Gestisce la sessione Web Playback SDK caricata nella WebView2 interna dell'app.
''' </summary>
Friend Module SpotifyPlayer
    ''' <summary>
    ''' Only InitializeAsync assigns this. TogglePlayAsync, NextAsync, PreviousAsync and
    ''' SetAccessTokenAsync use it without a null check.
    ''' </summary>
    Private PlayerWebView As WebView2

    ''' <summary>
    ''' Stays empty until the page posts a "ready" message carrying its device id.
    ''' </summary>
    Public DeviceId As String = ""

    Public Event PlayerReady()
    Public Event PlayerError(message As String)
    ''' <summary>
    ''' isPlaying is the negation of the message's "paused" flag, as it also is for
    ''' PlayerProgressChanged.
    ''' </summary>
    Public Event PlayerStateChanged(title As String, artist As String, album As String, imageUrl As String, trackUri As String, isPlaying As Boolean)
    Public Event PlayerProgressChanged(positionMs As Long, durationMs As Long, isPlaying As Boolean)

    ''' <summary>
    ''' Each message is a JSON object whose "type" property picks the event to raise, and unmatched
    ''' types are ignored. A missing property or a wrong value kind throws inside the Try, and the
    ''' exception text is raised as PlayerError so it does not escape into WebView2.
    ''' </summary>
    Private Sub WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        Try
            Using doc = JsonDocument.Parse(e.WebMessageAsJson)
                Dim root = doc.RootElement
                Select Case root.GetProperty("type").GetString()
                    Case "ready"
                        DeviceId = root.GetProperty("deviceId").GetString()
                        RaiseEvent PlayerReady()
                    Case "error"
                        RaiseEvent PlayerError(root.GetProperty("message").GetString())
                    Case "state"
                        Dim track = root.GetProperty("track")
                        Dim trackUri = track.GetProperty("uri").GetString()
                        RaiseEvent PlayerStateChanged(
                            track.GetProperty("name").GetString(),
                            track.GetProperty("artist").GetString(),
                            track.GetProperty("album").GetString(),
                            track.GetProperty("image").GetString(),
                            trackUri,
                            Not root.GetProperty("paused").GetBoolean())
                    Case "progress"
                        RaiseEvent PlayerProgressChanged(
                            root.GetProperty("position").GetInt64(),
                            root.GetProperty("duration").GetInt64(),
                            Not root.GetProperty("paused").GetBoolean())
                    ' The message is read, but no event is raised for this type.
                    Case "volume_debug"
                        Dim message = root.GetProperty("message").GetString()
                End Select
            End Using
        Catch ex As Exception
            RaiseEvent PlayerError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Inizializza WebView2, carica Web\player.html e registra l'access token.
    ''' </summary>
    Public Async Function InitializeAsync(webView As WebView2) As Task
        If webView Is Nothing Then Throw New ArgumentNullException(NameOf(webView))
        PlayerWebView = webView

        Dim userDataFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "EasySpotify", "WebView2")
        Directory.CreateDirectory(userDataFolder)
        ' Passing Nothing as the browser folder uses the installed runtime, while the explicit
        ' user data folder keeps the browser profile under LocalApplicationData.
        Dim coreEnvironment = Await CoreWebView2Environment.CreateAsync(Nothing, userDataFolder, Nothing)
        Await PlayerWebView.EnsureCoreWebView2Async(coreEnvironment)

        ' Removing the handler before adding it leaves a single subscription if InitializeAsync
        ' runs again on the same control.
        RemoveHandler PlayerWebView.CoreWebView2.WebMessageReceived, AddressOf WebMessageReceived
        AddHandler PlayerWebView.CoreWebView2.WebMessageReceived, AddressOf WebMessageReceived

        Dim playerHtml = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Web", "player.html")
        If Not File.Exists(playerHtml) Then
            Throw New FileNotFoundException("Impossibile trovare Web\player.html.", playerHtml)
        End If
        PlayerWebView.Source = New Uri(playerHtml)

        ' The token is sent only after navigation completes, so the page's script functions
        ' already exist when setAccessToken is called.
        Await WaitForNavigationAsync()

        Await SetAccessTokenAsync(SpotifyAuth.AccessToken)
    End Function

    ''' <summary>
    ''' Completes on the next NavigationCompleted, whether or not navigation succeeded. The handler
    ''' removes itself, so it fires at most once.
    ''' </summary>
    Private Async Function WaitForNavigationAsync() As Task
        Dim tcs As New TaskCompletionSource(Of Boolean)
        Dim handler As EventHandler(Of CoreWebView2NavigationCompletedEventArgs) = Nothing

        handler = Sub(sender, e)
                      RemoveHandler PlayerWebView.NavigationCompleted, handler
                      tcs.TrySetResult(True)
                  End Sub

        AddHandler PlayerWebView.NavigationCompleted, handler
        Await tcs.Task
    End Function

    Public Async Function SetAccessTokenAsync(token As String) As Task
        ' Serializing the token as JSON produces a quoted, escaped JavaScript string literal, so
        ' quotes or backslashes in the token cannot break the script.
        Dim escaped = JsonSerializer.Serialize(token)
        Await PlayerWebView.ExecuteScriptAsync($"setAccessToken({escaped});")
    End Function

    Public Async Function TogglePlayAsync() As Task
        Await PlayerWebView.ExecuteScriptAsync("togglePlay();")
    End Function

    Public Async Function NextAsync() As Task
        Await PlayerWebView.ExecuteScriptAsync("nextTrack();")
    End Function

    Public Async Function PreviousAsync() As Task
        Await PlayerWebView.ExecuteScriptAsync("previousTrack();")
    End Function

    Public Async Function SetVolumeAsync(volume As Double) As Task
        If PlayerWebView Is Nothing OrElse PlayerWebView.CoreWebView2 Is Nothing Then
            Return
        End If
        ' Clamps the value to 0–1, so 1.4 becomes 1.0 and -0.2 becomes 0.0. Invariant culture then
        ' writes "0.5" rather than "0,5", which JavaScript would read as two arguments.
        volume = Math.Max(0.0, Math.Min(1.0, volume))
        Dim volumeStr = volume.ToString(CultureInfo.InvariantCulture)
        Await PlayerWebView.ExecuteScriptAsync($"setPlayerVolume({volumeStr})")
    End Function

    Public Async Function SeekAsync(positionMs As Long) As Task
        ' Only a null control is checked here, while SetVolumeAsync also returns early when
        ' CoreWebView2 is not yet created.
        If PlayerWebView Is Nothing Then Return
        Await PlayerWebView.ExecuteScriptAsync("seekPlayer(" & positionMs.ToString() & ");")
    End Function
End Module
