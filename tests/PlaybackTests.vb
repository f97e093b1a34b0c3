''' <summary>
''' Plays items through SpotifyApi against the stub server and reads back what the app reports as
''' playing. Each test signs in a new user, so playback starts empty. Each test also sets the shared
''' SpotifyPlayer.DeviceId itself, because an empty id must make both play calls fail.
''' </summary>
<Collection("App")>
Public Class PlaybackTests

    Private ReadOnly _app As AppFixture

    Public Sub New(app As AppFixture)
        _app = app
    End Sub

    <Fact>
    Public Async Function PlayedTrackIsCurrentlyPlaying() As Task
        Await _app.SignInAsync()
        SpotifyPlayer.DeviceId = "web-player"
        ' A new user has played nothing, so the server answers 204 and the app gives Nothing.
        Assert.Null(Await SpotifyApi.GetCurrentlyPlayingAsync())

        Await SpotifyApi.PlayTrackAsync("spotify:track:tr-vetro")

        Dim current = Await SpotifyApi.GetCurrentlyPlayingAsync()
        Assert.Equal("Vetro", current.Title)
        Assert.Equal("Marta Lune", current.Artist)
        Assert.Equal("Notti di vetro", current.Album)
        Assert.Equal(198000, current.DurationMs)
        ' IsPlaying is true because progress runs from the play call and is still far below the
        ' 198000 ms length.
        Assert.True(current.IsPlaying)
    End Function

    <Fact>
    Public Async Function PlayingNeedsTheWebPlayer() As Task
        Await _app.SignInAsync()
        SpotifyPlayer.DeviceId = ""
        Await Assert.ThrowsAnyAsync(Of Exception)(Function() SpotifyApi.PlayTrackAsync("spotify:track:tr-vetro"))
        Await Assert.ThrowsAnyAsync(Of Exception)(Function() SpotifyApi.PlayEpisodeAsync("spotify:episode:ep-caffe-01"))
    End Function

    <Fact>
    Public Async Function AlbumOpensAndPlaysTheChosenTrack() As Task
        Await _app.SignInAsync()
        SpotifyPlayer.DeviceId = "web-player"

        Dim album = Await SpotifyApi.GetAlbumAsync("al-campane")
        Assert.Equal("Campane", album.Name)
        Assert.Equal("I Vespri", album.Artist)
        Assert.Equal("2021-10-01", album.ReleaseDate)
        Assert.Equal({"Campane a festa", "Piazza vuota", "Sera"}, album.Tracks.Select(Function(t) t.Name))
        Assert.All(album.Tracks, Sub(t) Assert.Equal("Campane", t.AlbumName))

        ' Tracks(1) is the second track, Piazza vuota. It is sent as the offset within the album
        ' context, so the server plays it and not the first track.
        Await SpotifyApi.PlayTrackInContextAsync(album.Uri, album.Tracks(1).Uri)

        Assert.Equal("Piazza vuota", (Await SpotifyApi.GetCurrentlyPlayingAsync()).Title)
    End Function

End Class
