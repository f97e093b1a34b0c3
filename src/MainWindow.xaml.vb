' Switches the central content area among login, search, playlists, podcasts, album, playlist,
' podcast detail and settings views, showing or collapsing the player bar and setting the sidebar
' highlight on most switches. On load it subscribes to SpotifyPlayer's state, progress and ready
' events and refreshes the token; only on success does it move on to search, which loads the
' sidebar playlists, initializes the web player once and reads what is currently playing. Player
' events are marshalled onto the dispatcher to update title, cover, play/pause and progress, and
' each newly playing track URI is spoken through SpeechManager by a single-runner announcement
' queue. Volume changes go to the player except while speech ducking has lowered it, and ducking
' is counted so that nested speech restores the volume only once. A 50-minute timer renews the
' token and falls back to login when renewal fails.
Imports System.IO
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Public Class MainWindow

    ''' <summary>
    ''' Set only after SpotifyPlayer.InitializeAsync completes in ShowSearchAsync. Until then
    ''' play/pause and volume forwarding are skipped, and later calls to ShowSearchAsync only push
    ''' the fresh token.
    ''' </summary>
    Private _playerInitialized As Boolean = False
    ''' <summary>
    ''' True between mouse down and mouse up on the progress slider, so incoming progress updates do
    ''' not move the thumb while the user drags it. The time labels still update.
    ''' </summary>
    Private _isDraggingProgress As Boolean = False

    ''' <summary>
    ''' Cached views are reused across navigations so their state survives; album, playlist, podcast
    ''' detail and settings views are created anew each time.
    ''' </summary>
    Private _searchView As SearchView = Nothing
    Private _playlistsView As PlaylistsView = Nothing

    Private _podcastsView As PodcastsView = Nothing

    Private _tokenRefreshTimer As DispatcherTimer

    ' --- SPEECH DUCKING ---
    Private _isDucking As Boolean = False
    ''' <summary>
    ''' Number of BeginSpeechDuckingAsync calls not yet matched by EndSpeechDuckingAsync. Only the
    ''' change from 0 to 1 and the change from 1 back to 0 touch the volume.
    ''' </summary>
    Private _speechDuckingCount As Integer = 0
    ''' <summary>
    ''' Player volume in the 0–1 range, captured when the first ducking starts and restored when the
    ''' last one ends. For example, a slider at 70 is stored as 0.7.
    ''' </summary>
    Private _volumeBeforeSpeech As Double = 0.7

    ' --- ANNUNCIO BRANI DELLO WEB PLAYER ---
    Private _lastAnnouncedTrackUri As String = ""
    ''' <summary>
    ''' True while QueueTrackAnnouncementAsync is draining its loop. A call that arrives meanwhile
    ''' only overwrites the pending fields and returns, so only one announcement speaks at a time.
    ''' </summary>
    Private _announcingTrack As Boolean = False
    ''' <summary>
    ''' The pending fields hold just the newest track that has not been spoken yet, and an empty URI
    ''' means nothing is pending. A newer track replaces an older pending one.
    ''' </summary>
    Private _pendingTrackTitle As String = ""
    Private _pendingTrackArtist As String = ""
    Private _pendingTrackUri As String = ""

    ''' <summary>
    ''' Collapses the player and clears every sidebar highlight, because nothing else is usable
    ''' before login.
    ''' </summary>
    Public Sub ShowLogin()
        MainContent.Content = New LoginView()
        HidePlayer()
        UpdateSidebarActivePage(Nothing)
    End Sub

    ''' <summary>
    ''' Blank IDs are ignored. Album pages count as part of search for both the sidebar highlight
    ''' and GoBack.
    ''' </summary>
    Public Sub ShowAlbum(albumId As String)
        If String.IsNullOrWhiteSpace(albumId) Then Return
        ShowPlayer()
        MainContent.Content = New AlbumView(albumId)
        UpdateSidebarActivePage(SidebarSearchButton)
    End Sub

    Public Sub ShowPlaylistsView()
        ShowPlayer()
        If _playlistsView Is Nothing Then
            _playlistsView = New PlaylistsView()
        End If
        MainContent.Content = _playlistsView
        UpdateSidebarActivePage(SidebarPlaylistsButton)
        ' Focus is posted at Input priority so it runs after the content change has been
        ' processed, not in the middle of the switch.
        Dispatcher.BeginInvoke(Sub() _playlistsView.FocusFirstItem(), DispatcherPriority.Input)
    End Sub

    Public Sub ShowPlaylist(playlistId As String)
        If String.IsNullOrWhiteSpace(playlistId) Then Return
        ShowPlayer()
        MainContent.Content = New PlaylistView(playlistId)
        UpdateSidebarActivePage(SidebarPlaylistsButton)
    End Sub

    Public Sub ShowPodcast(podcastId As String)
        If String.IsNullOrWhiteSpace(podcastId) Then Return
        ShowPlayer()
        MainContent.Content = New PodcastDetailView(podcastId)
        UpdateSidebarActivePage(SidebarPodcastsButton)
    End Sub

    ''' <summary>
    ''' All work is posted to the dispatcher because it touches UI elements, so the caller returns
    ''' before the UI changes. LoadCurrentlyPlayingAsync also calls this directly, which reuses the
    ''' same display path.
    ''' </summary>
    Private Sub OnPlayerStateChanged(title As String, artist As String, album As String, imageUrl As String, trackUri As String, isPlaying As Boolean)
        Dispatcher.BeginInvoke(Async Sub()
                                   PlayerBar.Visibility = Visibility.Visible
                                   PlayerTitle.Text = title
                                   PlayerArtist.Text = artist
                                   If Not String.IsNullOrWhiteSpace(imageUrl) Then
                                       Try
                                           ' OnLoad reads the whole image when EndInit runs. A
                                           ' malformed URL throws in the Uri constructor, and the
                                           ' catch then clears the cover instead.
                                           Dim bitmap As New BitmapImage()
                                           bitmap.BeginInit()
                                           bitmap.UriSource = New Uri(imageUrl, UriKind.Absolute)
                                           bitmap.CacheOption = BitmapCacheOption.OnLoad
                                           bitmap.EndInit()
                                           PlayerCover.Source = bitmap
                                       Catch ex As Exception
                                           PlayerCover.Source = Nothing
                                       End Try
                                   Else
                                       PlayerCover.Source = Nothing
                                   End If

                                   ' The glyph, tooltip and automation name change together, so
                                   ' screen readers announce the action the button would perform:
                                   ' "Pausa" while playing and "Riproduci" while paused.
                                   If isPlaying Then
                                       PlayPauseIcon.Text = ChrW(&HE769)
                                       PlayPauseButton.ToolTip = "Pausa"
                                       AutomationProperties.SetName(PlayPauseButton, "Pausa")
                                   Else
                                       PlayPauseIcon.Text = ChrW(&HE768)
                                       PlayPauseButton.ToolTip = "Riproduci"
                                       AutomationProperties.SetName(PlayPauseButton, "Riproduci")
                                   End If

                                   ' --- ANNUNCIO BRANO ANCHE DA WEB PLAYER ---
                                   If isPlaying AndAlso Not String.IsNullOrWhiteSpace(trackUri) AndAlso trackUri <> _lastAnnouncedTrackUri Then
                                       ' Only a playing track whose URI differs from the last
                                       ' announced one is queued. Pause events and repeated events
                                       ' for the same track stay silent.
                                       Await QueueTrackAnnouncementAsync(title, artist, trackUri)
                                   End If
                               End Sub)
    End Sub

    ''' <summary>
    ''' Invoke runs synchronously, so the raiser waits until the UI has been updated. A duration of
    ''' zero or less skips the update entirely and leaves the previous values shown.
    ''' </summary>
    Private Sub OnPlayerProgressChanged(positionMs As Long, durationMs As Long, isPlaying As Boolean)
        Dispatcher.Invoke(Sub()
                              If durationMs > 0 Then
                                  If Not _isDraggingProgress Then
                                      ProgressSlider.Maximum = durationMs
                                      ProgressSlider.Value = positionMs
                                  End If
                                  CurrentTimeText.Text = FormatTime(positionMs)
                                  DurationText.Text = FormatTime(durationMs)
                              End If
                          End Sub)
    End Sub

    ''' <summary>
    ''' Minutes are not wrapped into hours. For example, 3,725,000 ms gives TotalMinutes 62.08 and
    ''' Seconds 5, which becomes "62:05".
    ''' </summary>
    Private Function FormatTime(milliseconds As Long) As String
        Dim ts = TimeSpan.FromMilliseconds(milliseconds)
        Return $"{CInt(Math.Floor(ts.TotalMinutes))}:{ts.Seconds:00}"
    End Function

    ''' <summary>
    ''' Only sets the flag. The seek itself happens in ProgressSlider_MouseUp.
    ''' </summary>
    Private Sub ProgressSlider_MouseDown(sender As Object, e As MouseButtonEventArgs)
        _isDraggingProgress = True
    End Sub

    ''' <summary>
    ''' Maps each detail page to its parent list. On search, playlists, podcasts or login nothing
    ''' happens.
    ''' </summary>
    Private Sub GoBack()
        If TypeOf MainContent.Content Is AlbumView Then
            ShowSearchView()
        ElseIf TypeOf MainContent.Content Is PlaylistView Then
            ShowPlaylistsView()
        ElseIf TypeOf MainContent.Content Is PodcastDetailView Then
            ShowPodcastsView()
        ElseIf TypeOf MainContent.Content Is SettingsView Then
            ShowSearchView()
        End If
    End Sub

    ''' <summary>
    ''' Reads what the player bar shows rather than asking the player. The placeholder title written
    ''' by LoadCurrentlyPlayingAsync counts as nothing playing, and the artist part is dropped when
    ''' it is blank.
    ''' </summary>
    Private Sub AnnounceCurrentTrack()
        Dim title = PlayerTitle.Text.Trim()
        Dim artist = PlayerArtist.Text.Trim()
        If String.IsNullOrWhiteSpace(title) OrElse title = "Nessun brano in riproduzione" Then
            SpeechManager.Speak("Nessun brano in riproduzione.")
            Return
        End If
        Dim toSpeak = $"In riproduzione. {title}"
        If Not String.IsNullOrWhiteSpace(artist) Then toSpeak &= $", di {artist}"
        SpeechManager.Speak(toSpeak)
    End Sub

    Private Sub MenuVolumeUp_Click(sender As Object, e As RoutedEventArgs)
        ' Steps by 5 on the slider scale and clamps to its bounds; for example, 98 with a maximum
        ' of 100 becomes 100. VolumeSlider_ValueChanged then forwards the new value to the player.
        VolumeSlider.Value = Math.Min(VolumeSlider.Maximum, VolumeSlider.Value + 5)
    End Sub

    Private Sub MenuVolumeDown_Click(sender As Object, e As RoutedEventArgs)
        VolumeSlider.Value = Math.Max(VolumeSlider.Minimum, VolumeSlider.Value - 5)
    End Sub

    Private Sub MenuSearch_Click(sender As Object, e As RoutedEventArgs)
        FocusGlobalSearch()
    End Sub

    ''' <summary>
    ''' Opens settings the same way as the sidebar settings button, with the player bar collapsed.
    ''' </summary>
    Private Sub MenuSettings_Click(sender As Object, e As RoutedEventArgs)
        HidePlayer()
        MainContent.Content = New SettingsView()
        UpdateSidebarActivePage(SidebarSettingsButton)
    End Sub

    ''' <summary>
    ''' If search is already shown, this only refocuses its box. Otherwise it switches to the cached
    ''' search view and shows the player.
    ''' </summary>
    Private Sub FocusGlobalSearch()
        If TypeOf MainContent.Content Is SearchView Then
            Dim currentSearch = TryCast(MainContent.Content, SearchView)
            If currentSearch IsNot Nothing Then
                Dispatcher.BeginInvoke(Sub() currentSearch.FocusSearch(), DispatcherPriority.Input)
            End If
            Return
        End If
        If _searchView Is Nothing Then _searchView = New SearchView()
        MainContent.Content = _searchView
        ShowPlayer()
        UpdateSidebarActivePage(SidebarSearchButton)
        Dispatcher.BeginInvoke(Sub() _searchView.FocusSearch(), DispatcherPriority.Input)
    End Sub

    ''' <summary>
    ''' All four buttons are reset first so at most one stays highlighted. Passing Nothing leaves
    ''' them all plain.
    ''' </summary>
    Private Sub UpdateSidebarActivePage(activeButton As Button)
        ResetSidebarButton(SidebarSearchButton)
        ResetSidebarButton(SidebarPlaylistsButton)
        ResetSidebarButton(SidebarPodcastsButton)
        ResetSidebarButton(SidebarSettingsButton)
        If activeButton IsNot Nothing Then
            activeButton.Background = New SolidColorBrush(Color.FromRgb(&HE8, &HE8, &HE8))
            activeButton.FontWeight = FontWeights.SemiBold
        End If
    End Sub

    Private Sub ResetSidebarButton(sidebarButton As Button)
        If sidebarButton IsNot Nothing Then
            sidebarButton.Background = Brushes.Transparent
            sidebarButton.FontWeight = FontWeights.Normal
        End If
    End Sub

    Private Sub SidebarSearchButton_Click(sender As Object, e As RoutedEventArgs)
        ShowSearchView()
    End Sub

    Private Sub SidebarPlaylistsButton_Click(sender As Object, e As RoutedEventArgs)
        ShowPlaylistsView()
    End Sub

    Private Sub SidebarPodcastsButton_Click(sender As Object, e As RoutedEventArgs)
        ShowPodcastsView()
    End Sub

    Private Sub SidebarSettingsButton_Click(sender As Object, e As RoutedEventArgs)
        HidePlayer()
        MainContent.Content = New SettingsView()
        UpdateSidebarActivePage(SidebarSettingsButton)
    End Sub

    ''' <summary>
    ''' A selection cleared to Nothing fails the TryCast and is ignored.
    ''' </summary>
    Private Sub SidebarPlaylistsList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim selected = TryCast(SidebarPlaylistsList.SelectedItem, PlaylistItem)
        If selected IsNot Nothing Then ShowPlaylist(selected.Id)
    End Sub

    ''' <summary>
    ''' The player row height changes along with the visibility, so the row's space is given back
    ''' when the bar is hidden.
    ''' </summary>
    Private Sub ShowPlayer()
        PlayerBar.Visibility = Visibility.Visible
        PlayerRow.Height = New GridLength(128)
    End Sub

    Private Sub HidePlayer()
        PlayerBar.Visibility = Visibility.Collapsed
        PlayerRow.Height = New GridLength(0)
    End Sub

    ''' <summary>
    ''' Removes the three handlers added in MainWindow_Loaded, so the player no longer calls into a
    ''' closed window.
    ''' </summary>
    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        RemoveHandler SpotifyPlayer.PlayerStateChanged, AddressOf OnPlayerStateChanged
        RemoveHandler SpotifyPlayer.PlayerProgressChanged, AddressOf OnPlayerProgressChanged
        RemoveHandler SpotifyPlayer.PlayerReady, AddressOf OnPlayerReady
    End Sub

    ''' <summary>
    ''' Starts the external updater with shell execute from a fixed install folder. A missing file
    ''' only shows a message, and any exception is shown in full.
    ''' </summary>
    Private Sub CheckForUpdates()
        Try
            Dim updaterPath As String = "C:\Program Files (x86)\QuadeBex\eSpotify\eSpotifyUpdate.exe"
            If Not File.Exists(updaterPath) Then
                MessageBox.Show("Updater non trovato:" & vbCrLf & updaterPath)
                Return
            End If
            Dim startInfo As New ProcessStartInfo() With {
            .FileName = updaterPath,
            .WorkingDirectory = "C:\Program Files (x86)\QuadeBex\eSpotify",
            .UseShellExecute = True
        }
            Process.Start(startInfo)
            ' The app closes only once the updater has started, so a missing or failed updater
            ' leaves it open.
            Me.Close()
        Catch ex As Exception
            MessageBox.Show(ex.ToString(), "Errore updater")
        End Try
    End Sub


    ''' <summary>
    ''' DispatcherTimer ticks on the UI thread, so TokenRefreshTimer_Tick can change views directly.
    ''' This is started only from CheckAuthenticationAsync after a successful refresh.
    ''' </summary>
    Private Sub StartTokenRefreshTimer()
        _tokenRefreshTimer = New DispatcherTimer()
        _tokenRefreshTimer.Interval = TimeSpan.FromMinutes(50)
        AddHandler _tokenRefreshTimer.Tick, AddressOf TokenRefreshTimer_Tick
        _tokenRefreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Handlers are subscribed before authentication, so events raised while the player initializes
    ''' inside ShowSearchAsync are already received.
    ''' </summary>
    Private Async Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        SpeechManager.LoadSettings()
        AddHandler SpotifyPlayer.PlayerStateChanged, AddressOf OnPlayerStateChanged
        AddHandler SpotifyPlayer.PlayerProgressChanged, AddressOf OnPlayerProgressChanged
        AddHandler SpotifyPlayer.PlayerReady, AddressOf OnPlayerReady
        Await CheckAuthenticationAsync()
    End Sub

    ''' <summary>
    ''' Placeholder text stays up during the refresh. Success starts the timer and opens search,
    ''' while a false result or an exception goes to login.
    ''' </summary>
    Public Async Function CheckAuthenticationAsync() As Task
        Me.MainContent.Content = New TextBlock With {
            .Text = "Connessione a Spotify...",
            .FontSize = 20,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .VerticalAlignment = VerticalAlignment.Center
        }
        Try
            Dim ok As Boolean = Await SpotifyAuth.RefreshAccessTokenAsync()
            If ok Then
                StartTokenRefreshTimer()
                Await ShowSearchAsync()
            Else
                ShowLogin()
            End If
        Catch ex As Exception
            ShowLogin()
        End Try
    End Function

    ''' <summary>
    ''' The order is sidebar playlists, then player setup, then the currently playing track, then
    ''' focus. The player is initialized only the first time; on later calls it just receives the
    ''' current access token.
    ''' </summary>
    Public Async Function ShowSearchAsync() As Task
        If _searchView Is Nothing Then _searchView = New SearchView()
        MainContent.Content = _searchView
        ShowPlayer()
        UpdateSidebarActivePage(SidebarSearchButton)
        Await LoadSidebarPlaylistsAsync()
        If Not _playerInitialized Then
            Await SpotifyPlayer.InitializeAsync(SpotifyWebPlayer)
            _playerInitialized = True
        Else
            Await SpotifyPlayer.SetAccessTokenAsync(SpotifyAuth.AccessToken)
        End If
        Await LoadCurrentlyPlayingAsync()
        Await Dispatcher.InvokeAsync(Sub() _searchView.FocusSearch(), DispatcherPriority.Input)
    End Function


    ''' <summary>
    ''' Callers do not wait for this Async Sub. Unlike ShowSearchAsync, it does not reload playlists
    ''' or touch the player.
    ''' </summary>
    Public Async Sub ShowSearchView()
        If _searchView Is Nothing Then _searchView = New SearchView()
        MainContent.Content = _searchView
        ShowPlayer()
        UpdateSidebarActivePage(SidebarSearchButton)
        Await Dispatcher.InvokeAsync(Sub() _searchView.FocusSearch(), DispatcherPriority.Input)
    End Sub

    Public Async Sub ShowPodcastsView()
        ShowPlayer()
        If _podcastsView Is Nothing Then _podcastsView = New PodcastsView()
        MainContent.Content = _podcastsView
        UpdateSidebarActivePage(SidebarPodcastsButton)
        Await Dispatcher.InvokeAsync(Sub() _podcastsView.FocusSearch(), DispatcherPriority.Input)
    End Sub

    ''' <summary>
    ''' Fills the sidebar with the user's playlists. A failure leaves the list empty, as
    ''' LoadCurrentlyPlayingAsync leaves the player bar on its own failure.
    ''' </summary>
    Private Async Function LoadSidebarPlaylistsAsync() As Task
        Try
            SidebarPlaylistsList.ItemsSource = Await SpotifyApi.GetMyPlaylistsAsync()
        Catch
            SidebarPlaylistsList.ItemsSource = Nothing
        End Try
    End Function

    ''' <summary>
    ''' With nothing playing, the bar shows a placeholder. An exception is swallowed and leaves the
    ''' bar as it was.
    ''' </summary>
    Private Async Function LoadCurrentlyPlayingAsync() As Task
        Try
            Dim current = Await SpotifyApi.GetCurrentlyPlayingAsync()
            If current Is Nothing Then
                ' Mostra la barra anche senza brano
                PlayerBar.Visibility = Visibility.Visible
                ' AnnounceCurrentTrack compares against this exact text.
                PlayerTitle.Text = "Nessun brano in riproduzione"
                PlayerArtist.Text = ""
                PlayerCover.Source = Nothing
                PlayPauseIcon.Text = ChrW(&HE768) ' Play
            Else
                ' Imposta l'URI prima di chiamare OnPlayerStateChanged per evitare
                ' che mostri l'annuncio di avvio al momento del caricamento iniziale
                _lastAnnouncedTrackUri = current.Uri
                ' Because the URI was preset just above, this updates the display but does not
                ' pass the announcement check.
                OnPlayerStateChanged(current.Title, current.Artist, current.Album, current.ImageUrl, current.Uri, current.IsPlaying)
            End If
        Catch

        End Try
    End Function

    Private Async Sub PlayPauseButton_Click(sender As Object, e As RoutedEventArgs) Handles PlayPauseButton.Click
        Try
            Await PlayPauseAsync()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "EasySpotify")
        End Try
    End Sub

    ''' <summary>
    ''' Before the player is initialized the toggle is silently skipped.
    ''' </summary>
    Private Async Function PlayPauseAsync() As Task
        If _playerInitialized Then Await SpotifyPlayer.TogglePlayAsync()
    End Function

    Private Async Sub PreviousButton_Click(sender As Object, e As RoutedEventArgs) Handles PreviousButton.Click
        Try
            Await SpotifyPlayer.PreviousAsync()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "EasySpotify")
        End Try
    End Sub

    Private Async Sub NextButton_Click(sender As Object, e As RoutedEventArgs) Handles NextButton.Click
        Try
            Await SpotifyPlayer.NextAsync()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "EasySpotify")
        End Try
    End Sub

    ''' <summary>
    ''' Slider values 0–100 map to 0–1; for example, 45 becomes 0.45. While ducking, slider changes
    ''' are not sent, and ending the ducking restores the volume captured when it began.
    ''' </summary>
    Private Async Sub VolumeSlider_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles VolumeSlider.ValueChanged
        If _playerInitialized AndAlso Not _isDucking Then
            Dim volumeNormalized As Double = e.NewValue / 100.0
            Try
                Await SpotifyPlayer.SetVolumeAsync(volumeNormalized)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ' --- ANNUNCIO BRANI DALLO WEB PLAYER ---
    Private Async Function QueueTrackAnnouncementAsync(title As String, artist As String, trackUri As String) As Task
        ' Blank URIs, the URI already announced and the URI already pending are all dropped.
        If String.IsNullOrWhiteSpace(trackUri) OrElse trackUri = _lastAnnouncedTrackUri OrElse trackUri = _pendingTrackUri Then Return

        _pendingTrackTitle = title
        _pendingTrackArtist = artist
        _pendingTrackUri = trackUri

        ' If the loop is already running, it picks up the values just stored on its next pass.
        If _announcingTrack Then Return
        _announcingTrack = True
        Try
            ' Each pass copies and clears the pending fields before awaiting speech, so a track
            ' arriving during speech is queued fresh. Several tracks arriving during one
            ' announcement collapse to the newest.
            Do While Not String.IsNullOrWhiteSpace(_pendingTrackUri)
                Dim announceTitle = _pendingTrackTitle
                Dim announceArtist = _pendingTrackArtist
                Dim announceUri = _pendingTrackUri

                _pendingTrackTitle = ""
                _pendingTrackArtist = ""
                _pendingTrackUri = ""

                ' Covers a URI queued again while it was being spoken. For example, two events for
                ' track A during A's announcement leave A pending; once last is set to A, this
                ' pass skips it.
                If announceUri = _lastAnnouncedTrackUri Then Continue Do
                Await AnnouncePlayingTrackAsync(announceTitle, announceArtist, announceUri)
                _lastAnnouncedTrackUri = announceUri
            Loop
        Finally
            ' Reset even if speech throws, so a later track can start a new loop. The exception
            ' still propagates to the awaiting Async Sub lambda.
            _announcingTrack = False
        End Try
    End Function

    ''' <summary>
    ''' Awaits SpeakAsync, unlike AnnounceCurrentTrack, so the queue loop waits until each
    ''' announcement is done.
    ''' </summary>
    Private Async Function AnnouncePlayingTrackAsync(title As String, artist As String, trackUri As String) As Task
        If String.IsNullOrWhiteSpace(trackUri) Then Return
        Dim toSpeak = $"In riproduzione. {title}"
        If Not String.IsNullOrWhiteSpace(artist) Then toSpeak &= $", di {artist}"
        Await SpeechManager.SpeakAsync(toSpeak)
    End Function

    ' --- SPEECH DUCKING ---
    Public Async Function BeginSpeechDuckingAsync() As Task
        ' Only the first caller saves the volume, drops it to 0.1 and waits 150 ms before
        ' returning; nested callers return at once. If the volume call fails, _isDucking still
        ' stays set until the matching end.
        _speechDuckingCount += 1
        If _speechDuckingCount > 1 Then Return
        ' Taken from the slider, not read back from the player.
        _volumeBeforeSpeech = VolumeSlider.Value / 100.0
        _isDucking = True
        Try
            Await SpotifyPlayer.SetVolumeAsync(0.1)
            Await Task.Delay(150)
        Catch
        End Try
    End Function

    Public Async Function EndSpeechDuckingAsync() As Task
        ' An end without a matching begin is ignored, so the count never goes below zero.
        If _speechDuckingCount <= 0 Then Return
        _speechDuckingCount -= 1
        If _speechDuckingCount > 0 Then Return
        Try
            Await SpotifyPlayer.SetVolumeAsync(_volumeBeforeSpeech)
        Catch
        Finally
            ' Cleared even if the restore fails, so slider changes are forwarded again.
            _isDucking = False
        End Try
    End Function

    ''' <summary>
    ''' The slider's Maximum is the duration in ms, so its value is a position in ms. The drag flag
    ''' is cleared first so progress updates resume.
    ''' </summary>
    Private Async Sub ProgressSlider_MouseUp(sender As Object, e As MouseButtonEventArgs)
        _isDraggingProgress = False
        Try
            Await SpotifyPlayer.SeekAsync(CLng(ProgressSlider.Value))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Once the player is ready, the current slider volume is pushed so the player matches the UI.
    ''' The work is posted to the dispatcher because it reads the slider.
    ''' </summary>
    Private Sub OnPlayerReady()
        Dispatcher.BeginInvoke(Async Sub()
                                   Try
                                       Await SpotifyPlayer.SetVolumeAsync(VolumeSlider.Value / 100.0)
                                   Catch ex As Exception
                                   End Try
                               End Sub)
    End Sub

    Private Async Sub MainWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.F5 AndAlso Keyboard.Modifiers = ModifierKeys.None Then
            e.Handled = True
            ShowSearchView()
        ElseIf e.Key = Key.F6 AndAlso Keyboard.Modifiers = ModifierKeys.None Then
            e.Handled = True
            ShowPlaylistsView()
        ElseIf e.Key = Key.F7 AndAlso Keyboard.Modifiers = ModifierKeys.None Then
            e.Handled = True
            ShowPodcastsView()
        ElseIf e.Key = Key.S AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            e.Handled = True
            FocusGlobalSearch()
        ElseIf e.Key = Key.Escape AndAlso Keyboard.Modifiers = ModifierKeys.None Then
            e.Handled = True
            ' Escape moves step by step: from any other view it goes to search, from search it
            ' focuses the box, and with the box already focused it shuts the application down.
            If Not TypeOf MainContent.Content Is SearchView Then
                ShowSearchView()
            Else
                Dim currentSearch = TryCast(MainContent.Content, SearchView)
                If currentSearch IsNot Nothing Then
                    If currentSearch.IsSearchFocused() Then
                        Application.Current.Shutdown()
                    Else
                        currentSearch.FocusSearch()
                    End If
                End If
            End If
        ElseIf e.Key = Key.Back AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            ' Inside a TextBox, Ctrl+Backspace is left unhandled so it reaches the box.
            If Keyboard.FocusedElement Is Nothing OrElse Not TypeOf Keyboard.FocusedElement Is TextBox Then
                e.Handled = True
                GoBack()
            End If
        ElseIf Not TypeOf Keyboard.FocusedElement Is TextBox AndAlso e.Key = Key.Space AndAlso Keyboard.Modifiers = ModifierKeys.None Then
            ' Marking the key handled in the preview stops it from routing on to the focused
            ' control as well.
            e.Handled = True
            Try
                Await PlayPauseAsync()
            Catch ex As Exception
                MessageBox.Show(ex.Message, "EasySpotify")
            End Try
        ElseIf Not TypeOf Keyboard.FocusedElement Is TextBox AndAlso e.Key = Key.Right AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            e.Handled = True
            Try
                Await SpotifyPlayer.NextAsync()
            Catch ex As Exception
                MessageBox.Show(ex.Message, "EasySpotify")
            End Try
        ElseIf Not TypeOf Keyboard.FocusedElement Is TextBox AndAlso e.Key = Key.Left AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            e.Handled = True
            Try
                Await SpotifyPlayer.PreviousAsync()
            Catch ex As Exception
                MessageBox.Show(ex.Message, "EasySpotify")
            End Try
        ElseIf Not TypeOf Keyboard.FocusedElement Is TextBox AndAlso e.Key = Key.Up AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            e.Handled = True
            ' Uses the same 5-step clamp as the volume menu items.
            VolumeSlider.Value = Math.Min(VolumeSlider.Maximum, VolumeSlider.Value + 5)
        ElseIf Not TypeOf Keyboard.FocusedElement Is TextBox AndAlso e.Key = Key.Down AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            e.Handled = True
            VolumeSlider.Value = Math.Max(VolumeSlider.Minimum, VolumeSlider.Value - 5)

        ElseIf Not TypeOf Keyboard.FocusedElement Is TextBox AndAlso e.Key = Key.I AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            e.Handled = True
            AnnounceCurrentTrack()
        End If
    End Sub

    Private Async Sub MenuPlayPause_Click(sender As Object, e As RoutedEventArgs)
        Try
            Await PlayPauseAsync()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "EasySpotify")
        End Try
    End Sub

    Private Async Sub MenuNext_Click(sender As Object, e As RoutedEventArgs)
        Try
            Await SpotifyPlayer.NextAsync()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "EasySpotify")
        End Try
    End Sub

    Private Async Sub MenuPrevious_Click(sender As Object, e As RoutedEventArgs)
        Try
            Await SpotifyPlayer.PreviousAsync()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "EasySpotify")
        End Try
    End Sub

    ''' <summary>
    ''' On success the new token goes to the player only if it is initialized. A false result stops
    ''' the timer and shows login, while an exception is ignored and the timer tries again 50
    ''' minutes later.
    ''' </summary>
    Private Async Sub TokenRefreshTimer_Tick(sender As Object, e As EventArgs)
        Try
            Dim ok As Boolean = Await SpotifyAuth.RefreshAccessTokenAsync()
            If ok Then
                If _playerInitialized Then Await SpotifyPlayer.SetAccessTokenAsync(SpotifyAuth.AccessToken)
            Else
                _tokenRefreshTimer.Stop()
                ShowLogin()
            End If
        Catch
        End Try
    End Sub


End Class
