' Dialog collecting a new playlist's name, description and public flag; after ShowDialog returns
' True, the caller reads the trimmed values through the properties.
Imports System.Windows

Public Class CreatePlaylistWindow

    Public ReadOnly Property PlaylistName As String
        Get
            Return PlaylistNameTextBox.Text.Trim()
        End Get
    End Property

    Public ReadOnly Property PlaylistDescription As String
        Get
            Return DescriptionTextBox.Text.Trim()
        End Get
    End Property

    Public ReadOnly Property IsPublicPlaylist As Boolean
        Get
            Return PublicCheckBox.IsChecked
        End Get
    End Property

    Private Sub CreateButton_Click(sender As Object, e As RoutedEventArgs)
        ' Whitespace-only names are rejected, so PlaylistName is never empty after a True result.
        If String.IsNullOrWhiteSpace(PlaylistNameTextBox.Text) Then
            MessageBox.Show("Inserisci il nome della playlist.", "EasySpotify", MessageBoxButton.OK, MessageBoxImage.Information)
            PlaylistNameTextBox.Focus()
            Return
        End If

        ' Setting DialogResult closes the window and makes ShowDialog return True.
        DialogResult = True
    End Sub

    Private Sub CreatePlaylistWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        PlaylistNameTextBox.Focus()
    End Sub

End Class
