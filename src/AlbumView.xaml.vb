' Shows one album's details and track list, loads them when the view appears, and keeps the list
' selection in step with playback. Selection changes are read aloud through SpeechManager, except
' when the first-track selection or a player update causes them, which two flags suppress. Enter,
' double-click and the public next/previous methods all go through PlaySelectedTrackAsync, which
' plays the chosen track within the album's context URI. The player subscription is added in the
' constructor and removed on Unloaded.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging

Public Class AlbumView
    Private ReadOnly _albumId As String
    ''' <summary>
    ''' Filled by LoadAlbumAsync and passed as the playback context for every track played from this
    ''' view.
    ''' </summary>
    Private _albumUri As String = ""

    ''' <summary>
    ''' True only while SelectFirstTrack sets the index, so SelectionChanged skips its announcement;
    ''' SelectFirstTrack speaks its own "Traccia 1" line instead.
    ''' </summary>
    Private _selectingFirstTrack As Boolean = False
    ''' <summary>
    ''' True while PlayerStateChanged moves the selection, so changes driven by the player are not
    ''' spoken.
    ''' </summary>
    Private _updatingSelectionFromPlayer As Boolean = False

    Public Sub New(albumId As String)
        InitializeComponent()
        _albumId = albumId

        AddHandler Loaded, AddressOf AlbumView_Loaded
        AddHandler Unloaded, AddressOf AlbumView_Unloaded
        ' Subscribed here rather than in Loaded; the matching RemoveHandler runs in Unloaded.
        AddHandler SpotifyPlayer.PlayerStateChanged, AddressOf PlayerStateChanged
    End Sub

    Private Sub AlbumView_Unloaded(sender As Object, e As RoutedEventArgs)
        RemoveHandler SpotifyPlayer.PlayerStateChanged, AddressOf PlayerStateChanged
    End Sub

    Private Sub SelectFirstTrack()
        If TracksList.Items.Count = 0 Then Exit Sub

        _selectingFirstTrack = True
        Try
            TracksList.SelectedIndex = 0
            TracksList.ScrollIntoView(TracksList.SelectedItem)
            ' Forces layout so ScrollIntoView takes effect before the first track is announced.
            TracksList.UpdateLayout()

            Dim firstTrack = TryCast(TracksList.SelectedItem, TrackItem)
            If firstTrack IsNot Nothing Then
                SpeechManager.Speak("Traccia 1. " & firstTrack.Name & ", di " & firstTrack.Artist)
            End If
        Finally
            _selectingFirstTrack = False
        End Try

        ' Focus is deferred to ContextIdle so the item container has been generated by then; if it
        ' still does not exist, focus falls back to the list itself so keyboard navigation keeps
        ' working.
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.ContextIdle, New Action(
            Sub()
                TracksList.UpdateLayout()

                Dim item = TryCast(TracksList.ItemContainerGenerator.ContainerFromIndex(0), ListBoxItem)
                If item IsNot Nothing Then
                    item.Focus()
                    Keyboard.Focus(item)
                Else
                    TracksList.Focus()
                    Keyboard.Focus(TracksList)
                End If
            End Sub))
    End Sub

    Private Sub TracksList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Selection changes before the view has loaded are not announced.
        If Not IsLoaded Then Exit Sub
        If _selectingFirstTrack OrElse _updatingSelectionFromPlayer Then Exit Sub

        Dim track = TryCast(TracksList.SelectedItem, TrackItem)
        If track IsNot Nothing Then
            ' SelectedIndex is zero-based and spoken numbers are one-based, so index 2 is
            ' announced as "Traccia 3".
            Dim n As Integer = TracksList.SelectedIndex + 1
            SpeechManager.Speak("Traccia " & n.ToString() & ". " & track.Name & ", di " & track.Artist)
        End If
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        Dim win = TryCast(Application.Current.MainWindow, MainWindow)
        If win IsNot Nothing Then
            win.ShowSearchView()
        End If
    End Sub

    Private Async Sub TracksList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles TracksList.MouseDoubleClick
        Await PlaySelectedTrackAsync()
    End Sub

    Private Async Sub TracksList_KeyDown(sender As Object, e As KeyEventArgs) Handles TracksList.KeyDown
        If e.Key = Key.Enter Then
            ' Marked handled so the Enter key is not processed further by other handlers.
            e.Handled = True
            Await PlaySelectedTrackAsync()
        End If
    End Sub

    Private Async Function PlaySelectedTrackAsync() As Task
        Dim track = TryCast(TracksList.SelectedItem, TrackItem)
        If track Is Nothing Then Exit Function

        Try
            ' Errors are shown in a message box instead of being rethrown, so callers, including
            ' the Async Sub handlers, never receive an exception from playback.
            Await SpotifyApi.PlayTrackInContextAsync(_albumUri, track.Uri)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "EasySpotify")
        End Try
    End Function

    Public Async Function NextTrackAsync() As Task
        If TracksList.Items.Count = 0 Then Exit Function

        ' No wrap-around: with 5 tracks, no selection (-1) plays index 0, index 2 moves to 3, and
        ' index 4 (the last) does nothing.
        Dim i As Integer = TracksList.SelectedIndex

        If i < 0 Then
            i = 0
        ElseIf i >= TracksList.Items.Count - 1 Then
            Exit Function
        Else
            i += 1
        End If

        TracksList.SelectedIndex = i
        TracksList.ScrollIntoView(TracksList.SelectedItem)

        Await PlaySelectedTrackAsync()
    End Function

    Public Async Function PreviousTrackAsync() As Task
        If TracksList.Items.Count = 0 Then Exit Function

        Dim i As Integer = TracksList.SelectedIndex
        ' Does nothing at the first track or when nothing is selected.
        If i <= 0 Then Exit Function

        i -= 1
        TracksList.SelectedIndex = i
        TracksList.ScrollIntoView(TracksList.SelectedItem)

        Await PlaySelectedTrackAsync()
    End Function

    Private Async Sub AlbumView_Loaded(sender As Object, e As RoutedEventArgs)
        Await LoadAlbumAsync()
    End Sub

    Private Async Function LoadAlbumAsync() As Task
        Try
            AlbumTitle.Text = "Caricamento..."
            ' Cleared before the fetch so the previous track list is not shown while loading.
            TracksList.ItemsSource = Nothing

            Dim album = Await SpotifyApi.GetAlbumAsync(_albumId)
            ' A null album leaves the title at "Caricamento..." with an empty list.
            If album Is Nothing Then Exit Function

            _albumUri = album.Uri
            AlbumTitle.Text = album.Name
            AlbumArtist.Text = album.Artist

            Dim dataRelease As String = album.ReleaseDate
            ' Keeps only the year, e.g. "1997-05-21" becomes "1997"; blank or shorter values are
            ' shown as they are.
            If Not String.IsNullOrWhiteSpace(dataRelease) AndAlso dataRelease.Length >= 4 Then
                dataRelease = dataRelease.Substring(0, 4)
            End If
            AlbumInfo.Text = dataRelease & " • " & album.TotalTracks.ToString() & " brani"

            If Not String.IsNullOrWhiteSpace(album.ImageUrl) Then
                Try
                    Dim bmp As New BitmapImage()
                    bmp.BeginInit()
                    ' An invalid URL makes the Uri constructor throw, which the inner Catch turns
                    ' into no cover rather than a load error.
                    bmp.UriSource = New Uri(album.ImageUrl, UriKind.Absolute)
                    bmp.CacheOption = BitmapCacheOption.OnLoad
                    bmp.EndInit()
                    AlbumCover.Source = bmp
                Catch
                    AlbumCover.Source = Nothing
                End Try
            Else
                AlbumCover.Source = Nothing
            End If

            TracksList.ItemsSource = album.Tracks

            If album.Tracks IsNot Nothing AndAlso album.Tracks.Count > 0 Then
                ' Selecting, announcing and focusing the first track happen only when the album
                ' has tracks.
                SelectFirstTrack()
            End If

        Catch ex As Exception
            ' Any failure while loading replaces the title with an error text and shows the
            ' exception message.
            AlbumTitle.Text = "Errore durante il caricamento"
            MessageBox.Show(ex.Message, "EasySpotify")
        End Try
    End Function

    Private Sub PlayerStateChanged(title As String, artist As String, album As String, imageUrl As String, trackUri As String, isPlaying As Boolean)
        ' The update runs on the view's dispatcher and blocks the caller until it finishes.
        Dispatcher.Invoke(New Action(Sub()
                                         _updatingSelectionFromPlayer = True
                                         Try
                                             ' Linear scan by URI; the first matching track is
                                             ' selected, and if none matches the current selection
                                             ' stays as it is.
                                             For i = 0 To TracksList.Items.Count - 1
                                                 Dim track = TryCast(TracksList.Items(i), TrackItem)
                                                 If track IsNot Nothing AndAlso track.Uri = trackUri Then
                                                     TracksList.SelectedIndex = i
                                                     TracksList.ScrollIntoView(TracksList.SelectedItem)
                                                     Exit For
                                                 End If
                                             Next
                                         Finally
                                             _updatingSelectionFromPlayer = False
                                         End Try
                                     End Sub))
    End Sub
End Class
