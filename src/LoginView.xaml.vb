' Runs the login screen. A button click awaits the Spotify sign-in and shows progress in the
' status text. On success it asks the hosting main window to switch to search.
Imports System.Windows.Controls
Imports System.Windows

Public Class LoginView
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Async Sub LoginButton_Click(sender As Object, e As RoutedEventArgs) Handles LoginButton.Click

        ' The button stays disabled for the whole attempt, including the switch to search, and
        ' Finally re-enables it even when the call throws.
        LoginButton.IsEnabled = False
        StatusText.Text = "Accesso a Spotify..."

        Try
            Dim loggedIn As Boolean = Await SpotifyAuth.LoginAsync()

            If loggedIn Then
                StatusText.Text = "Accesso effettuato."
                Dim main = TryCast(Window.GetWindow(Me), MainWindow)
                If main IsNot Nothing Then
                    Await main.ShowSearchAsync()
                End If
            Else
                StatusText.Text = "Accesso non riuscito."
            End If

        Catch ex As Exception
            StatusText.Text = "Errore durante l'accesso."
            MessageBox.Show(ex.Message, "EasySpotify", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            LoginButton.IsEnabled = True
        End Try

    End Sub

End Class
