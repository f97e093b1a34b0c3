' Shows one podcast's details and its episode list, fetched by id when the control loads.
' LoadPodcastAsync fills the header fields and the list, then selects and focuses the first
' episode so that the selection handler reads it aloud; later selection changes are announced the
' same way. Enter or a double-click on the list plays the selected episode, and the back button
' returns the main window to the podcasts view. Load and playback errors are shown in message
' boxes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging

Partial Public Class PodcastDetailView
    Inherits UserControl

    Private ReadOnly _podcastId As String
    Private _podcast As PodcastItem = Nothing
    Private _episodes As New List(Of EpisodeItem)
    ''' <summary>
    ''' Set only while LoadPodcastAsync runs, so a second Loaded event during a fetch does not start
    ''' an overlapping load.
    ''' </summary>
    Private _loading As Boolean = False

    Public Sub New(podcastId As String)
        InitializeComponent()
        _podcastId = podcastId
        AddHandler Me.Loaded, AddressOf PodcastDetailView_Loaded
    End Sub

    Private Sub EpisodesList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim item As EpisodeItem = TryCast(EpisodesList.SelectedItem, EpisodeItem)
        If item IsNot Nothing Then
            ' SelectedIndex is zero-based, so index 0 is announced as "Episodio 1".
            Dim text As String = "Episodio " & (EpisodesList.SelectedIndex + 1).ToString() & ". " & item.Name
            If Not String.IsNullOrWhiteSpace(item.DurationText) Then
                text &= ". Durata " & item.DurationText
            End If
            SpeechManager.Speak(text)
        End If
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs)
        Dim mainWindow As MainWindow = TryCast(Application.Current.MainWindow, MainWindow)
        If mainWindow IsNot Nothing Then
            mainWindow.ShowPodcastsView()
        End If
    End Sub

    ''' <summary>
    ''' Async Sub is needed for an event handler; LoadPodcastAsync catches its own exceptions, so
    ''' none escape here.
    ''' </summary>
    Private Async Sub PodcastDetailView_Loaded(sender As Object, e As RoutedEventArgs)
        Await LoadPodcastAsync()
    End Sub

    Private Async Function LoadPodcastAsync() As Task
        If _loading Then Return
        _loading = True
        Try
            _podcast = Await SpotifyApi.GetPodcastAsync(_podcastId)
            ' Both fetches finish before the null check, so a missing podcast leaves every field
            ' blank; Finally still clears _loading.
            _episodes = Await SpotifyApi.GetPodcastEpisodesAsync(_podcastId)

            If _podcast Is Nothing Then Return

            PodcastTitle.Text = _podcast.Name
            PodcastPublisher.Text = _podcast.Publisher
            PodcastDescription.Text = _podcast.Description
            PodcastEpisodeCount.Text = _podcast.TotalEpisodes.ToString() & " episodi"

            If Not String.IsNullOrWhiteSpace(_podcast.ImageUrl) Then
                ' A malformed URL makes the Uri constructor throw; catching it here clears the
                ' cover without failing the whole load.
                Try
                    PodcastCover.Source = New BitmapImage(New Uri(_podcast.ImageUrl))
                Catch
                    PodcastCover.Source = Nothing
                End Try
            End If

            EpisodesList.ItemsSource = _episodes

            If _episodes.Count > 0 Then
                ' Selecting index 0 raises SelectionChanged, which speaks the first episode.
                EpisodesList.SelectedIndex = 0
                EpisodesList.Focus()
            Else
                SpeechManager.Speak("Nessun episodio disponibile")
            End If

        Catch ex As Exception
            MessageBox.Show("Impossibile caricare il podcast." & Environment.NewLine &
                            Environment.NewLine &
                            ex.Message,
                            "EasySpotify", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            _loading = False
        End Try
    End Function

    Private Async Function PlaySelectedEpisodeAsync() As Task
        Dim selectedItem As EpisodeItem = TryCast(EpisodesList.SelectedItem, EpisodeItem)
        ' Returns without a message when nothing is selected or the episode has no URI.
        If selectedItem Is Nothing OrElse String.IsNullOrWhiteSpace(selectedItem.Uri) Then
            Return
        End If

        Try
            Await SpotifyApi.PlayEpisodeAsync(selectedItem.Uri)
        Catch ex As Exception
            MessageBox.Show("Impossibile riprodurre l'episodio." & Environment.NewLine &
                            Environment.NewLine &
                            ex.Message,
                            "EasySpotify", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Function

    Private Async Sub EpisodesList_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            ' Marking Enter handled before the await stops it from being routed on while playback
            ' starts.
            e.Handled = True
            Await PlaySelectedEpisodeAsync()
        End If
    End Sub

    Private Async Sub EpisodesList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Await PlaySelectedEpisodeAsync()
    End Sub

End Class
