''' <summary>
''' Lists, opens and creates playlists through SpotifyApi against the stub server. Each test signs
''' in a new user, who starts with the catalog's playlists, so a playlist created in one test is
''' absent from the next.
''' </summary>
<Collection("App")>
Public Class PlaylistTests

    Private ReadOnly _app As AppFixture

    Public Sub New(app As AppFixture)
        _app = app
    End Sub

    <Fact>
    Public Async Function PlaylistsAreListedAndOpened() As Task
        Await _app.SignInAsync()

        Dim playlists = Await SpotifyApi.GetMyPlaylistsAsync()
        ' The list follows catalog order, since this user has created nothing yet; created
        ' playlists go first.
        Assert.Equal({"Preferiti", "Viaggio"}, playlists.Select(Function(p) p.Name))
        Assert.Equal(4, playlists(0).TrackCount)
        Assert.True(playlists(0).IsPublic)

        Dim detail = Await SpotifyApi.GetPlaylistAsync(playlists(1).Id)
        Assert.Equal("Viaggio", detail.Name)
        Assert.Equal("Utente di prova", detail.Owner)
        Assert.False(detail.IsPublic)
        Assert.Equal(3, detail.TrackCount)
        Assert.Equal({"Partenza", "Strade bianche", "Ritorno"}, detail.Tracks.Select(Function(t) t.Name))
        Assert.Equal({1, 2, 3}, detail.Tracks.Select(Function(t) t.TrackNumber))
        Assert.Equal("Orchestra del Porto", detail.Tracks(0).Artist)
        Assert.Equal(4530000, detail.Tracks(0).DurationMs)
    End Function

    <Fact>
    Public Async Function CreatedPlaylistIsListed() As Task
        Await _app.SignInAsync()

        ' The padded name comes back as Estate. The server stores names as sent, so the trimming
        ' is done by the app.
        Dim created = Await SpotifyApi.CreatePlaylistAsync("  Estate  ", Nothing, False)
        Assert.Equal("Estate", created.Name)
        Assert.Equal(0, created.TrackCount)

        Dim playlists = Await SpotifyApi.GetMyPlaylistsAsync()
        Assert.Contains(playlists, Function(p) p.Id = created.Id AndAlso p.Name = "Estate" AndAlso Not p.IsPublic)
    End Function

    <Fact>
    Public Async Function PlaylistNeedsAName() As Task
        Await _app.SignInAsync()
        ' The exact type ArgumentException is required, while the server would answer a blank name
        ' with 400 "Missing required field: name".
        Await Assert.ThrowsAsync(Of ArgumentException)(Function() SpotifyApi.CreatePlaylistAsync("   ", "descrizione", True))
    End Function

End Class
