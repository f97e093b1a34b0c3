' Provides a search screen built for spoken feedback, where every key typed, deleted or confirmed
' in the search box is read aloud through SpeechManager. Enter in the box or the search button
' runs PerformSearchAsync, which queries tracks and albums together, fills two lists on separate
' tabs and moves focus to the first result. Ctrl+B and Ctrl+A switch between the tabs. Opening an
' album records which list and index were in use, so that RestoreFocus can later put keyboard
' focus and speech back on the same entry. The _searchAnnouncement flag stays set for a whole
' search so the selection handlers stay silent while results are being loaded.
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Partial Public Class SearchView
    Inherits UserControl

    ''' <summary>
    ''' Set only by OpenSelectedAlbum. RestoreFocus compares it by reference against AlbumsList and
    ''' ResultsList, and uses its fallback branch while it is still Nothing.
    ''' </summary>
    Private _lastFocusedList As ListBox = Nothing
    Private _lastSelectedIndex As Integer = -1
    ''' <summary>
    ''' True from the moment a search is announced until it ends, so the two list SelectionChanged
    ''' handlers skip speech while PerformSearchAsync sets indexes itself.
    ''' </summary>
    Private _searchAnnouncement As Boolean = False
    Private _firstLoad As Boolean = True

    Public Sub New()
        InitializeComponent()
        AddHandler Me.Loaded, AddressOf SearchView_Loaded
        AddHandler SearchBox.PreviewTextInput, AddressOf SearchBox_PreviewTextInput
        AddHandler SearchBox.PreviewKeyDown, AddressOf SearchBox_PreviewKeyDown
    End Sub

    Private Sub SearchView_Loaded(sender As Object, e As RoutedEventArgs)
        If _firstLoad Then
            _firstLoad = False
            ' Non prendiamo il focus automaticamente
        End If
    End Sub

    Private Sub SearchBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        ' Typed spaces are not read aloud here because the Space branch of
        ' SearchBox_PreviewKeyDown already speaks the word that came before it.
        If String.IsNullOrEmpty(e.Text) OrElse e.Text = " " Then Return
        Dim speech = CharacterToSpeech(e.Text)
        SpeechManager.SpeakCharacter(speech)
    End Sub

    ''' <summary>
    ''' Runs from PreviewKeyDown before the space is inserted, so the text before the caret ends
    ''' with the word just typed. For "ciao mondo " with the caret at 11, trimming gives "ciao
    ''' mondo", the last space is at 4 and the result is "mondo".
    ''' </summary>
    Private Function GetWordBeforeCaret(box As TextBox) As String
        If box Is Nothing OrElse box.CaretIndex <= 0 Then Return ""
        Dim textBeforeCaret As String = box.Text.Substring(0, box.CaretIndex)
        textBeforeCaret = textBeforeCaret.TrimEnd()
        If textBeforeCaret.Length = 0 Then Return ""
        Dim spaceIndex As Integer = textBeforeCaret.LastIndexOf(" "c)
        If spaceIndex >= 0 Then Return textBeforeCaret.Substring(spaceIndex + 1)
        Return textBeforeCaret
    End Function

    ''' <summary>
    ''' Turns punctuation into Italian words so that single symbols are spoken by name. Any other
    ''' input, including multi-character text, is returned unchanged.
    ''' </summary>
    Private Function CharacterToSpeech(character As String) As String
        Select Case character
            Case " " : Return "spazio"
            Case "." : Return "punto"
            Case "," : Return "virgola"
            Case "-" : Return "trattino"
            Case "'" : Return "apostrofo"
            Case """" : Return "virgolette"
            Case "?" : Return "punto interrogativo"
            Case "!" : Return "punto esclamativo"
            Case Else : Return character
        End Select
    End Function

    ''' <summary>
    ''' The index is captured now, so a selection change before the callback runs does not change
    ''' the target. At ContextIdle, layout has run and a virtualized container may exist; when
    ''' ContainerFromIndex still returns Nothing, focus falls back to the list itself.
    ''' </summary>
    Private Sub FocusSelectedItem(list As ListBox)
        If list Is Nothing OrElse list.SelectedIndex < 0 Then Return
        Dim targetIndex = list.SelectedIndex
        Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, New Action(
            Sub()
                list.UpdateLayout()
                Dim item As ListBoxItem = TryCast(list.ItemContainerGenerator.ContainerFromIndex(targetIndex), ListBoxItem)
                If item IsNot Nothing Then
                    item.Focus()
                    Keyboard.Focus(item)
                Else
                    list.Focus()
                    Keyboard.Focus(list)
                End If
            End Sub))
    End Sub

    Private Sub FocusFirstItem(list As ListBox)
        If list Is Nothing OrElse list.Items.Count = 0 Then Return
        ' Setting the index raises the list's SelectionChanged, which speaks the first item when
        ' its tab is the current one.
        list.SelectedIndex = 0
        list.ScrollIntoView(list.SelectedItem)
        FocusSelectedItem(list)
    End Sub

    ' ── Albums ────────────────────────────────────────────────────────────────

    Private Sub AlbumsList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles AlbumsList.MouseDoubleClick
        OpenSelectedAlbum()
    End Sub

    Private Sub AlbumsList_KeyDown(sender As Object, e As KeyEventArgs) Handles AlbumsList.KeyDown
        If e.Key = Key.Enter Then
            e.Handled = True
            OpenSelectedAlbum()
        End If
    End Sub

    Private Sub OpenSelectedAlbum()
        Dim album = TryCast(AlbumsList.SelectedItem, AlbumItem)
        If album Is Nothing Then Return
        ' Records where the user was so that RestoreFocus can return to this album after the album
        ' view closes.
        _lastFocusedList = AlbumsList
        _lastSelectedIndex = AlbumsList.SelectedIndex
        Dim appWindow = TryCast(Application.Current.MainWindow, MainWindow)
        ' The null-conditional does nothing when the main window is not a MainWindow.
        appWindow?.ShowAlbum(album.Id)
    End Sub

    Private Sub ResultsTabs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not IsLoaded Then Return

        ' SelectionChanged also bubbles up from the ListBoxes inside the tabs. Without this check,
        ' every move within a list would jump back to its first item.
        If Object.ReferenceEquals(e.OriginalSource, ResultsTabs) Then
            If ResultsTabs.SelectedItem Is TracksTab Then
                FocusFirstItem(ResultsList)
            ElseIf ResultsTabs.SelectedItem Is AlbumsTab Then
                FocusFirstItem(AlbumsList)
            End If
        End If
    End Sub

    Public Sub FocusSearch()
        ' ApplicationIdle runs after pending input and rendering, so the box is ready to take
        ' focus. SelectAll makes the next keystroke replace the previous query.
        Dispatcher.BeginInvoke(DispatcherPriority.ApplicationIdle, New Action(
            Sub()
                SearchBox.Focus()
                Keyboard.Focus(SearchBox)
                SearchBox.SelectAll()
                SpeechManager.Speak("Cerca: cosa cerchi?")
            End Sub))
    End Sub

    ''' <summary>
    ''' Preview (tunneling) handling catches the shortcuts before the focused child sees them,
    ''' including while typing in SearchBox. When the tab is already selected, no tab
    ''' SelectionChanged fires, so the first item is focused directly. Otherwise, changing the tab
    ''' leads ResultsTabs_SelectionChanged to do it.
    ''' </summary>
    Private Sub SearchView_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Ctrl+B → brani, Ctrl+A → album
        If e.Key = Key.B AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            e.Handled = True
            If ResultsTabs.SelectedItem Is TracksTab Then
                FocusFirstItem(ResultsList)
            Else
                ResultsTabs.SelectedItem = TracksTab
            End If
        ElseIf e.Key = Key.A AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            e.Handled = True
            If ResultsTabs.SelectedItem Is AlbumsTab Then
                FocusFirstItem(AlbumsList)
            Else
                ResultsTabs.SelectedItem = AlbumsTab
            End If
        End If
    End Sub

    Public Sub RestoreFocus()
        Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, New Action(
            Sub()
                ' Ripristina focus alla lista su cui si era l'ultima volta
                If _lastFocusedList Is AlbumsList AndAlso AlbumsList.Items.Count > 0 Then
                    Dim targetIndex = _lastSelectedIndex
                    ' Clamps a stale index. If index 7 was saved but the list now has 5 items, it
                    ' falls back to 0.
                    If targetIndex < 0 OrElse targetIndex >= AlbumsList.Items.Count Then targetIndex = 0
                    ResultsTabs.SelectedItem = AlbumsTab
                    AlbumsList.SelectedIndex = targetIndex
                    AlbumsList.ScrollIntoView(AlbumsList.SelectedItem)
                    ' Forces layout synchronously so that ContainerFromIndex can return the
                    ' container of the item just scrolled into view.
                    AlbumsList.UpdateLayout()
                    Dim item As ListBoxItem = TryCast(AlbumsList.ItemContainerGenerator.ContainerFromIndex(targetIndex), ListBoxItem)
                    If item IsNot Nothing Then
                        item.Focus()
                        Keyboard.Focus(item)
                    Else
                        AlbumsList.Focus()
                        Keyboard.Focus(AlbumsList)
                    End If
                    ' Announces explicitly, since assigning an index equal to the current one
                    ' raises no SelectionChanged.
                    Dim album = TryCast(AlbumsList.SelectedItem, AlbumItem)
                    If album IsNot Nothing Then
                        SpeechManager.Speak("Album " & album.Name & ", di " & album.Artist)
                    End If
                ElseIf _lastFocusedList Is ResultsList AndAlso ResultsList.Items.Count > 0 Then
                    Dim targetIndex = _lastSelectedIndex
                    If targetIndex < 0 OrElse targetIndex >= ResultsList.Items.Count Then targetIndex = 0
                    ResultsTabs.SelectedItem = TracksTab
                    ResultsList.SelectedIndex = targetIndex
                    ResultsList.ScrollIntoView(ResultsList.SelectedItem)
                    ResultsList.UpdateLayout()
                    Dim item As ListBoxItem = TryCast(ResultsList.ItemContainerGenerator.ContainerFromIndex(targetIndex), ListBoxItem)
                    If item IsNot Nothing Then
                        item.Focus()
                        Keyboard.Focus(item)
                    Else
                        ResultsList.Focus()
                        Keyboard.Focus(ResultsList)
                    End If
                    Dim track = TryCast(ResultsList.SelectedItem, TrackItem)
                    If track IsNot Nothing Then
                        SpeechManager.Speak(track.Name & ", di " & track.Artist)
                    End If
                Else
                    ' Fallback: focus sul tab corrente
                    If ResultsTabs.SelectedItem Is TracksTab AndAlso ResultsList.Items.Count > 0 Then
                        FocusFirstItem(ResultsList)
                    ElseIf ResultsTabs.SelectedItem Is AlbumsTab AndAlso AlbumsList.Items.Count > 0 Then
                        FocusFirstItem(AlbumsList)
                    Else
                        SearchBox.Focus()
                        Keyboard.Focus(SearchBox)
                    End If
                End If
            End Sub))
    End Sub

    Private Sub ResultsList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not IsLoaded OrElse _searchAnnouncement Then Return
        ' Selection changes in the list of a tab that is not shown stay silent.
        If ResultsTabs.SelectedItem IsNot TracksTab Then Return
        Dim track = TryCast(ResultsList.SelectedItem, TrackItem)
        If track IsNot Nothing Then SpeechManager.Speak(track.Name & ", di " & track.Artist)
    End Sub

    Private Sub AlbumsList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not IsLoaded OrElse _searchAnnouncement Then Return
        If ResultsTabs.SelectedItem IsNot AlbumsTab Then Return
        Dim album = TryCast(AlbumsList.SelectedItem, AlbumItem)
        If album IsNot Nothing Then SpeechManager.Speak("Album " & album.Name & ", di " & album.Artist)
    End Sub

    Public Function IsSearchFocused() As Boolean
        Return SearchBox.IsKeyboardFocusWithin
    End Function

    ''' <summary>
    ''' Mirrors the Enter branch of SearchBox_PreviewKeyDown. Finally clears the flag even if the
    ''' search throws, so list speech is not left disabled.
    ''' </summary>
    Private Async Sub SearchButton_Click(sender As Object, e As RoutedEventArgs) Handles SearchButton.Click
        Dim query = SearchBox.Text.Trim()
        If String.IsNullOrWhiteSpace(query) Then
            SpeechManager.Speak("Inserisci qualcosa da cercare.")
            Return
        End If
        SpeechManager.StopKeyboardSpeech()
        _searchAnnouncement = True
        SpeechManager.Speak("Ricerca per " & query)
        Try
            Await PerformSearchAsync()
        Finally
            _searchAnnouncement = False
        End Try
    End Sub

    Private Async Function PerformSearchAsync() As Task
        ' Rereads the box itself instead of taking the query from its callers. An empty query only
        ' updates the title.
        Dim query = SearchBox.Text.Trim()
        If String.IsNullOrWhiteSpace(query) Then
            ResultsTitle.Text = "Inserisci qualcosa da cercare."
            Return
        End If

        Try
            ' The button and box stay disabled while awaiting so that a second search cannot start
            ' over this one. Finally turns them back on on every path.
            SearchButton.IsEnabled = False
            SearchBox.IsEnabled = False
            ResultsTitle.Text = "Ricerca in corso..."
            ResultsList.ItemsSource = Nothing
            AlbumsList.ItemsSource = Nothing

            ' Both requests are started before any Await so they run concurrently. Task.WhenAll
            ' rethrows if either fails, which sends control to the Catch. The later Awaits only
            ' read results that are already complete.
            Dim tracksTask = SpotifyApi.SearchTracksAsync(query)
            Dim albumsTask = SpotifyApi.SearchAlbumsAsync(query)
            Await Task.WhenAll(tracksTask, albumsTask)
            Dim tracks = Await tracksTask
            Dim albums = Await albumsTask
            ResultsList.ItemsSource = tracks
            AlbumsList.ItemsSource = albums
            ' With 12 tracks and 3 albums for jazz, the title reads: 12 brani e 3 album per
            ' "jazz".
            ResultsTitle.Text = tracks.Count.ToString() & " brani e " & albums.Count.ToString() & " album per """ & query & """"

            ' Tracks take priority. The Albums tab is chosen only when no track matched.
            If tracks.Count > 0 Then
                ResultsTabs.SelectedItem = TracksTab
                ResultsList.SelectedIndex = 0
                ResultsList.ScrollIntoView(ResultsList.SelectedItem)
                ResultsList.UpdateLayout()
                ' Focuses the list now so focus leaves the disabled box, then FocusSelectedItem
                ' moves it onto the item container once layout is idle.
                ResultsList.Focus()
                Dim track = TryCast(ResultsList.SelectedItem, TrackItem)
                If track IsNot Nothing Then SpeechManager.SpeakNext(track.Name & ", di " & track.Artist)
                FocusSelectedItem(ResultsList)
            ElseIf albums.Count > 0 Then
                ResultsTabs.SelectedItem = AlbumsTab
                AlbumsList.SelectedIndex = 0
                AlbumsList.ScrollIntoView(AlbumsList.SelectedItem)
                AlbumsList.UpdateLayout()
                AlbumsList.Focus()
                Dim album = TryCast(AlbumsList.SelectedItem, AlbumItem)
                If album IsNot Nothing Then SpeechManager.SpeakNext("Album " & album.Name & ", di " & album.Artist)
                FocusSelectedItem(AlbumsList)
            Else
                SpeechManager.SpeakNext("Nessun risultato trovato.")
            End If

        Catch ex As Exception
            ResultsTitle.Text = "Errore durante la ricerca."
            MessageBox.Show(ex.Message, "EasySpotify", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            SearchButton.IsEnabled = True
            SearchBox.IsEnabled = True
        End Try
    End Function

    Private Async Sub ResultsList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles ResultsList.MouseDoubleClick
        Await PlaySelectedTrackAsync()
    End Sub

    Private Async Sub ResultsList_KeyDown(sender As Object, e As KeyEventArgs) Handles ResultsList.KeyDown
        If e.Key = Key.Enter Then
            e.Handled = True
            Await PlaySelectedTrackAsync()
        End If
    End Sub

    ''' <summary>
    ''' Exceptions are caught here because both callers are Async Sub handlers, so nothing that
    ''' awaits them could observe a failure.
    ''' </summary>
    Private Async Function PlaySelectedTrackAsync() As Task
        Dim track = TryCast(ResultsList.SelectedItem, TrackItem)
        If track Is Nothing Then Return
        Try
            Await SpotifyApi.PlayTrackAsync(track.Uri)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "EasySpotify", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Function

    Private Async Sub SearchBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim box = TryCast(sender, TextBox)
        If box Is Nothing Then Return

        ' Invio → esegui ricerca
        If e.Key = Key.Enter Then
            ' Handled is set before the first Await. Once the handler yields, the key event has
            ' already finished routing, and a later assignment would have no effect.
            e.Handled = True
            Dim query = box.Text.Trim()
            If String.IsNullOrWhiteSpace(query) Then
                SpeechManager.Speak("Inserisci qualcosa da cercare.")
                Return
            End If
            SpeechManager.StopKeyboardSpeech()
            _searchAnnouncement = True
            SpeechManager.Speak("Ricerca per " & query)
            Try
                Await PerformSearchAsync()
            Finally
                _searchAnnouncement = False
            End Try
            Return
        End If

        ' Spazio → parla la parola precedente
        If e.Key = Key.Space Then
            ' Space is not marked handled, so the space is still inserted after the word is
            ' spoken.
            Dim wordToSpeak = GetWordBeforeCaret(box)
            SpeechManager.StopKeyboardSpeech()
            If Not String.IsNullOrWhiteSpace(wordToSpeak) Then SpeechManager.Speak(wordToSpeak)

            ' Backspace → parla il carattere che verrà cancellato
        ElseIf e.Key = Key.Back Then
            SpeechManager.StopKeyboardSpeech()
            ' A selection is announced as a whole. Without one, the character left of the caret is
            ' spoken: for "abc" with the caret at 2, that is "b". At position 0, nothing is said.
            If box.SelectionLength > 0 Then
                SpeechManager.Speak("Cancello " & box.SelectedText)
            ElseIf box.CaretIndex > 0 Then
                Dim charToDelete = box.Text.Substring(box.CaretIndex - 1, 1)
                SpeechManager.Speak(CharacterToSpeech(charToDelete))
            End If

            ' Delete → parla il carattere che verrà cancellato
        ElseIf e.Key = Key.Delete Then
            SpeechManager.StopKeyboardSpeech()
            If box.SelectionLength > 0 Then
                SpeechManager.Speak("Cancello " & box.SelectedText)
            ElseIf box.CaretIndex < box.Text.Length Then
                Dim charToDelete = box.Text.Substring(box.CaretIndex, 1)
                SpeechManager.Speak(CharacterToSpeech(charToDelete))
            End If
        End If
    End Sub
End Class
