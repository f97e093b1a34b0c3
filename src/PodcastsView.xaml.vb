' A WPF control that lists podcasts, searches for them and reads keyboard input aloud through
' SpeechManager. On Loaded it fetches the saved podcasts into _podcasts and binds them to
' PodcastsList, while a search only swaps the list's ItemsSource. In SearchBox, each typed
' character is spoken, Space speaks the word just finished, and Backspace or Delete announce what
' they will remove. Selecting an item speaks its details, and Enter or a double-click passes its
' Id to the main window's ShowPodcast.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Partial Public Class PodcastsView
    Inherits UserControl

    ''' <summary>
    ''' Saved podcasts only; once it is non-empty, later Loaded events skip reloading, and search
    ''' results never land here.
    ''' </summary>
    Private _podcasts As New List(Of PodcastItem)()
    ''' <summary>
    ''' Blocks overlapping LoadPodcastsAsync runs while its await is pending; Finally clears it so a
    ''' failed load does not block later ones.
    ''' </summary>
    Private _loading As Boolean = False

    Public Sub New()
        InitializeComponent()
        ' Preview events fire before the TextBox edits its text, so Backspace and Delete can still
        ' read the character about to go.
        AddHandler SearchBox.PreviewTextInput, AddressOf SearchBox_PreviewTextInput
        AddHandler SearchBox.PreviewKeyDown, AddressOf SearchBox_PreviewKeyDown
    End Sub

    Private Sub SearchBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        ' Spaces are skipped here because the Space key instead speaks the preceding word in
        ' PreviewKeyDown.
        If Not String.IsNullOrEmpty(e.Text) AndAlso e.Text <> " " Then
            SpeechManager.SpeakCharacter(CharacterToSpeech(e.Text))
        End If
    End Sub

    Private Sub SearchBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim box = TryCast(sender, TextBox)
        If box Is Nothing Then Return

        ' The space is not inserted yet, so with "ciao mondo" and the caret at the end, "mondo" is
        ' spoken.
        If e.Key = Key.Space Then
            Dim word = GetWordBeforeCaret(box)
            SpeechManager.StopKeyboardSpeech()
            If Not String.IsNullOrWhiteSpace(word) Then SpeechManager.Speak(word)
        ElseIf e.Key = Key.Back Then
            SpeechManager.StopKeyboardSpeech()
            If box.SelectionLength > 0 Then
                SpeechManager.Speak("Cancello " & box.SelectedText)
            ElseIf box.CaretIndex > 0 Then
                ' CaretIndex > 0 keeps CaretIndex - 1 in range; this is the character Backspace is
                ' about to delete.
                Dim ch = box.Text.Substring(box.CaretIndex - 1, 1)
                SpeechManager.Speak(CharacterToSpeech(ch))
            End If
        ElseIf e.Key = Key.Delete Then
            SpeechManager.StopKeyboardSpeech()
            If box.SelectionLength > 0 Then
                SpeechManager.Speak("Cancello " & box.SelectedText)
            ElseIf box.CaretIndex < box.Text.Length Then
                ' The earlier check keeps CaretIndex below Text.Length, so with the caret at the
                ' end Delete speaks nothing.
                Dim ch = box.Text.Substring(box.CaretIndex, 1)
                SpeechManager.Speak(CharacterToSpeech(ch))
            End If
        End If
    End Sub

    Private Function GetWordBeforeCaret(box As TextBox) As String
        If box Is Nothing OrElse box.CaretIndex <= 0 Then Return ""
        ' TrimEnd lets "buon giorno " with the caret at 12 become "buon giorno", and lastSpace 4
        ' then yields "giorno".
        Dim textBefore = box.Text.Substring(0, box.CaretIndex).TrimEnd()
        If textBefore.Length = 0 Then Return ""
        ' Only the space character splits words, so tabs or punctuation stay inside the returned
        ' word.
        Dim lastSpace = textBefore.LastIndexOf(" "c)
        If lastSpace >= 0 Then Return textBefore.Substring(lastSpace + 1)
        Return textBefore
    End Function

    ''' <summary>
    ''' Gives Italian names to a few punctuation marks; any other string, letters included, is
    ''' returned unchanged.
    ''' </summary>
    Private Function CharacterToSpeech(character As String) As String
        Select Case character
            Case " " : Return "spazio"
            Case ".": Return "punto"
            Case ",": Return "virgola"
            Case "-": Return "trattino"
            Case "'": Return "apostrofo"
            Case """": Return "virgolette"
            Case "?": Return "punto interrogativo"
            Case "!": Return "punto esclamativo"
            Case Else : Return character
        End Select
    End Function

    Private Sub OpenSelectedPodcast()
        Dim selectedItem = TryCast(PodcastsList.SelectedItem, PodcastItem)
        If selectedItem Is Nothing Then Return

        Dim mainWindow = TryCast(Application.Current.MainWindow, MainWindow)
        If mainWindow IsNot Nothing Then
            mainWindow.ShowPodcast(selectedItem.Id)
        End If
    End Sub

    Private Sub PodcastsList_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            ' Marking Enter handled keeps it from being processed further after the podcast opens.
            e.Handled = True
            OpenSelectedPodcast()
        End If
    End Sub

    Private Sub PodcastsList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        OpenSelectedPodcast()
    End Sub

    Private Sub PodcastsList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim selected = TryCast(PodcastsList.SelectedItem, PodcastItem)
        If selected IsNot Nothing Then
            ' For example "Name. Publisher. 12 episodi."
            SpeechManager.Speak(selected.Name & ". " & selected.Publisher & ". " & selected.TotalEpisodes.ToString() & " episodi.")
        End If
    End Sub

    Public Sub FocusFirstItem()
        ' Input priority defers the work until the list has processed its items; if
        ' ContainerFromIndex finds no generated container, only the list itself receives focus.
        Dispatcher.BeginInvoke(New Action(Sub()
                                              If PodcastsList.Items.Count = 0 Then Return
                                              PodcastsList.SelectedIndex = 0
                                              PodcastsList.ScrollIntoView(PodcastsList.SelectedItem)
                                              PodcastsList.Focus()
                                              Dim item = TryCast(PodcastsList.ItemContainerGenerator.ContainerFromIndex(0), ListBoxItem)
                                              If item IsNot Nothing Then Keyboard.Focus(item)
                                          End Sub), DispatcherPriority.Input)
    End Sub

    Public Sub FocusSearch()
        ' ApplicationIdle waits for pending layout and input so the focus sticks, and SelectAll
        ' lets new typing replace the old query.
        Dispatcher.BeginInvoke(DispatcherPriority.ApplicationIdle, New Action(Sub()
                                                                                  SearchBox.Focus()
                                                                                  Keyboard.Focus(SearchBox)
                                                                                  SearchBox.SelectAll()
                                                                                  SpeechManager.Speak("Podcast: cosa cerchi?")
                                                                              End Sub))
    End Sub

    Private Async Sub SearchBox_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key <> Key.Enter Then Return
        e.Handled = True

        Dim query = SearchBox.Text.Trim()
        ' A blank query ends silently, but Enter has already been marked handled.
        If String.IsNullOrWhiteSpace(query) Then Return

        Try
            SpeechManager.Speak("Ricerca podcast per " & query)
            Dim results = Await SpotifyApi.SearchPodcastsAsync(query)
            ' Only the view shows the results; _podcasts stays non-empty, so a later Loaded does
            ' not bring the saved list back.
            PodcastsList.ItemsSource = results
            If results.Count > 0 Then
                PodcastsList.SelectedIndex = 0
                PodcastsList.Focus()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "EasySpotify", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Async Sub SearchButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Unlike the Enter path, this neither checks for an empty query nor speaks or selects
            ' anything.
            Dim results = Await SpotifyApi.SearchPodcastsAsync(SearchBox.Text.Trim())
            PodcastsList.ItemsSource = results
        Catch ex As Exception
            MessageBox.Show(ex.Message, "EasySpotify", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Async Sub PodcastsView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Loaded can fire each time the control is shown again; an empty saved list is fetched
        ' again on each of those events.
        If _podcasts.Count > 0 Then Return
        Await LoadPodcastsAsync()
    End Sub

    Private Async Function LoadPodcastsAsync() As Task
        If _loading Then Return
        _loading = True

        Try
            _podcasts = Await SpotifyApi.GetSavedPodcastsAsync()
            PodcastsList.ItemsSource = _podcasts
            If _podcasts.Count > 0 Then
                PodcastsList.SelectedIndex = 0
                PodcastsList.Focus()
            End If
        Catch ex As Exception
            MessageBox.Show("Impossibile caricare i podcast." & Environment.NewLine & Environment.NewLine & ex.Message,
                            "EasySpotify", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            _loading = False
        End Try
    End Function
End Class
