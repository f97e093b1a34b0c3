' Shows the user's Spotify playlists in a list. They are fetched the first time the control loads;
' later loads reuse them and only restore focus. Selecting an item speaks its name, owner and
' track count, and Enter or a double-click passes its Id to the main window. Creating a playlist
' through a dialog reloads the whole list and reselects the new entry by Id.
Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class PlaylistsView
    Inherits UserControl

    ''' <summary>
    ''' Holds both the cached playlists and the list's ItemsSource; an empty list is what makes the
    ''' Loaded handler fetch from the server.
    ''' </summary>
    Private _playlists As List(Of PlaylistItem) = New List(Of PlaylistItem)()
    ''' <summary>
    ''' Guards LoadPlaylistsAsync against re-entry; a call made while a load is running returns at
    ''' once.
    ''' </summary>
    Private _loading As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub PlaylistsList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        Dim item = TryCast(PlaylistsList.SelectedItem, PlaylistItem)
        If item IsNot Nothing Then
            Dim text As String = item.Name
            If Not String.IsNullOrWhiteSpace(item.Owner) Then text &= ". Di " & item.Owner
            ' Picks singular or plural wording, e.g. a playlist named Rock with 12 tracks and no
            ' owner is spoken as "Rock. 12 brani".
            If item.TrackCount = 1 Then
                text &= ". 1 brano"
            Else
                text &= ". " & item.TrackCount.ToString() & " brani"
            End If
            SpeechManager.Speak(text)
        End If

    End Sub

    Private Sub PlaylistsList_KeyDown(sender As Object, e As KeyEventArgs)

        If e.Key = Key.Enter Then
            e.Handled = True
            OpenSelectedPlaylist()
        End If

    End Sub

    Private Sub PlaylistsList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)

        OpenSelectedPlaylist()

    End Sub

    Private Sub OpenSelectedPlaylist()

        Dim item = TryCast(PlaylistsList.SelectedItem, PlaylistItem)
        ' Entries with a blank Id are ignored, so nothing opens for them.
        If item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Id) Then
            Dim main = TryCast(Application.Current.MainWindow, MainWindow)
            If main IsNot Nothing Then
                main.ShowPlaylist(item.Id)
            End If
        End If

    End Sub

    Public Sub RestoreFocus()

        If PlaylistsList.Items.Count = 0 Then Return

        ' An existing selection is kept, so returning to the view lands on the previously chosen
        ' playlist.
        If PlaylistsList.SelectedIndex < 0 Then
            PlaylistsList.SelectedIndex = 0
        End If
        PlaylistsList.Focus()

        ' Focus moves to the item container rather than only the ListBox, so keyboard navigation
        ' starts from the selected row; if no container exists for that index, focus stays on the
        ' list itself.
        Dim selectedContainer = TryCast(PlaylistsList.ItemContainerGenerator.ContainerFromIndex(PlaylistsList.SelectedIndex), ListBoxItem)
        If selectedContainer IsNot Nothing Then
            selectedContainer.Focus()
        End If

    End Sub

    Public Sub FocusFirstItem()

        ' Deferred at Input priority so the work runs after pending layout, when item containers
        ' can exist; the empty check also runs at that later time.
        Dispatcher.BeginInvoke(DispatcherPriority.Input, New Action(Sub()
                                                                        If PlaylistsList.Items.Count = 0 Then Return
                                                                        PlaylistsList.SelectedIndex = 0
                                                                        PlaylistsList.ScrollIntoView(PlaylistsList.SelectedItem)
                                                                        PlaylistsList.Focus()
                                                                        Dim container = TryCast(PlaylistsList.ItemContainerGenerator.ContainerFromIndex(0), ListBoxItem)
                                                                        If container IsNot Nothing Then
                                                                            Keyboard.Focus(container)
                                                                        End If
                                                                    End Sub))

    End Sub

    Private Async Sub NewPlaylistButton_Click(sender As Object, e As RoutedEventArgs)

        Dim dlg As New CreatePlaylistWindow() With {.Owner = Application.Current.MainWindow}
        ' A False dialog result ends the method before any request is sent.
        If Not dlg.ShowDialog() Then Return

        NewPlaylistButton.IsEnabled = False
        Try
            Dim created As PlaylistItem = Await SpotifyApi.CreatePlaylistAsync(dlg.PlaylistName, dlg.PlaylistDescription, dlg.IsPublicPlaylist)
            _playlists.Clear()
            Await LoadPlaylistsAsync()

            ' Finds the new playlist by comparing Ids with the freshly loaded list; if it isn't
            ' found, the first item selected by the load stays selected.
            For i As Integer = 0 To _playlists.Count - 1
                If _playlists(i).Id = created.Id Then
                    PlaylistsList.SelectedIndex = i
                    PlaylistsList.ScrollIntoView(_playlists(i))
                    PlaylistsList.Focus()
                    Exit For
                End If
            Next

            SpeechManager.Speak("Playlist " & created.Name & " creata")

        Catch ex As Exception
            MessageBox.Show("Impossibile creare la playlist." & Environment.NewLine & ex.Message,
                            "EasySpotify", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            NewPlaylistButton.IsEnabled = True
        End Try

    End Sub

    Private Async Sub PlaylistsView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' The first Loaded fetches from the server; later Loaded events reuse the cached list.
        If _playlists.Count = 0 Then
            Await LoadPlaylistsAsync()
        Else
            RestoreFocus()
        End If

    End Sub

    Private Async Function LoadPlaylistsAsync() As Task

        If _loading Then Return
        _loading = True

        Try
            ResultsTitle.Text = "Le tue playlist"
            _playlists = Await SpotifyApi.GetMyPlaylistsAsync()

            ' Clearing the ItemsSource before reassigning it makes the ListBox rebuild, because a
            ' List(Of T) raises no change notifications.
            PlaylistsList.ItemsSource = Nothing
            PlaylistsList.ItemsSource = _playlists

            ' A non-empty result selects the first playlist; an empty one is announced by speech.
            If _playlists.Count > 0 Then
                PlaylistsList.SelectedIndex = 0
                PlaylistsList.Focus()
            Else
                SpeechManager.Speak("Non ci sono playlist disponibili.")
            End If

        Catch ex As Exception
            MessageBox.Show("Errore durante il caricamento delle playlist." & Environment.NewLine & ex.Message,
                            "EasySpotify", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Reset in Finally so a failed load still allows later retries.
            _loading = False
        End Try

    End Function

End Class
