' Shows one playlist's details and tracks. When the control loads, it fetches the playlist by the
' id passed to the constructor, fills the header fields and cover, binds the tracks, then selects
' and focuses the first one. Changing the selection speaks the track's 1-based position, name and
' artist. Enter or a double-click plays the selected track within the playlist's context. The
' fetched playlist is kept so playback can use its Uri, and a loading flag prevents overlapping
' fetches.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Input

Partial Public Class PlaylistView
    Inherits UserControl

    ''' <summary>
    ''' Set once by the constructor and is the only input used to fetch the playlist.
    ''' </summary>
    Private ReadOnly _playlistId As String
    ''' <summary>
    ''' Stays Nothing until a fetch returns a playlist; playback does nothing while it is Nothing.
    ''' </summary>
    Private _playlist As PlaylistDetail = Nothing
    ''' <summary>
    ''' Blocks a second fetch if Loaded fires again before the first finishes; cleared in Finally on
    ''' every path.
    ''' </summary>
    Private _loading As Boolean = False

    Public Sub New(playlistId As String)
        InitializeComponent()
        _playlistId = playlistId
        ' Fetching is deferred to Loaded so the constructor stays synchronous.
        AddHandler Me.Loaded, AddressOf PlaylistView_Loaded
    End Sub

    Private Sub TracksList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim track = TryCast(TracksList.SelectedItem, TrackItem)
        If track Is Nothing Then
            Return
        End If
        ' SelectedIndex is zero-based, so the first row is announced as track 1.
        Dim index = TracksList.SelectedIndex + 1
        SpeechManager.Speak("Traccia " & index.ToString() & ". " & track.Name & ", di " & track.Artist)
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs)
        Dim main = TryCast(Application.Current.MainWindow, MainWindow)
        If main IsNot Nothing Then
            main.ShowPlaylistsView()
        End If
    End Sub

    Private Async Sub PlaylistView_Loaded(sender As Object, e As RoutedEventArgs)
        Await LoadPlaylistAsync()
    End Sub

    Private Async Function LoadPlaylistAsync() As Task
        If _loading Then
            Return
        End If
        _loading = True
        Try
            _playlist = Await SpotifyApi.GetPlaylistAsync(_playlistId)
            ' A null result leaves the view unfilled and shows no message.
            If _playlist Is Nothing Then
                Return
            End If

            PlaylistTitle.Text = _playlist.Name
            PlaylistOwner.Text = "Di " & _playlist.Owner
            PlaylistDescription.Text = _playlist.Description
            PlaylistTrackCount.Text = _playlist.TrackCount.ToString() & " brani"

            If Not String.IsNullOrWhiteSpace(_playlist.ImageUrl) Then
                Try
                    PlaylistCover.Source = New BitmapImage(New Uri(_playlist.ImageUrl))
                Catch
                    PlaylistCover.Source = Nothing
                End Try
            End If

            TracksList.ItemsSource = _playlist.Tracks
            If _playlist.Tracks IsNot Nothing AndAlso _playlist.Tracks.Count > 0 Then
                ' Setting index 0 raises SelectionChanged, so the first track is spoken right
                ' away.
                TracksList.SelectedIndex = 0
                TracksList.Focus()
            End If
        Catch ex As Exception
            MessageBox.Show("Impossibile caricare la playlist." & Environment.NewLine & Environment.NewLine & ex.Message, "EasySpotify", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            _loading = False
        End Try
    End Function

    Private Async Function PlaySelectedTrackAsync() As Task
        If _playlist Is Nothing Then
            Return
        End If
        Dim track = TryCast(TracksList.SelectedItem, TrackItem)
        ' Tracks without a Uri cannot be played and are skipped silently.
        If track Is Nothing OrElse String.IsNullOrWhiteSpace(track.Uri) Then
            Return
        End If
        Try
            Await SpotifyApi.PlayTrackInContextAsync(_playlist.Uri, track.Uri)
        Catch ex As Exception
            MessageBox.Show("Impossibile avviare il brano." & Environment.NewLine & Environment.NewLine & ex.Message, "EasySpotify", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Function

    Private Async Sub TracksList_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            ' Marked handled before the await so the list does not process Enter further.
            e.Handled = True
            Await PlaySelectedTrackAsync()
        End If
    End Sub

    Private Async Sub TracksList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Await PlaySelectedTrackAsync()
    End Sub
End Class
