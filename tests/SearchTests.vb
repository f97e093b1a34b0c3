''' <summary>
''' Checks track and album search, the display fields derived from each result, and that blank
''' queries return nothing.
''' </summary>
<Collection("App")>
Public Class SearchTests

    Private ReadOnly _app As AppFixture

    Public Sub New(app As AppFixture)
        _app = app
    End Sub

    <Fact>
    Public Async Function SearchFindsTracksAndAlbumsByNameOrArtist() As Task
        Await _app.SignInAsync()

        ' The upper-case query still matches "Luce…" names, so matching ignores case.
        Dim tracks = Await SpotifyApi.SearchTracksAsync("LUCE")
        ' Sorting the names makes the check independent of the order results come back in.
        Assert.Equal({"Luce bassa", "Luce di sera"}, tracks.Select(Function(t) t.Name).OrderBy(Function(n) n))
        Dim luceDiSera = tracks.Single(Function(t) t.Name = "Luce di sera")
        Assert.Equal("Marta Lune, I Vespri", luceDiSera.Artist)
        Assert.Equal("Insieme", luceDiSera.AlbumName)
        Assert.Equal("spotify:track:tr-luce-di-sera", luceDiSera.Uri)
        Assert.Equal(233000, luceDiSera.DurationMs)
        ' 233000 ms is 233 s, which is 3 min 53 s, so "3:53", with seconds padded to two digits.
        Assert.Equal("3:53", luceDiSera.Duration)
        ' The display text is the name, then ", di ", then the joined artists.
        Assert.Equal("Luce di sera, di Marta Lune, I Vespri", luceDiSera.TrackDisplayText)
        ' Minutes run on past an hour, as the player bar shows them.
        Assert.Equal("75:30", (Await SpotifyApi.SearchTracksAsync("partenza")).Single().Duration)

        ' Neither album name contains "vespri", so these albums match on artist.
        Dim albums = Await SpotifyApi.SearchAlbumsAsync("vespri")
        Assert.Equal({"Campane", "Insieme"}, albums.Select(Function(a) a.Name).OrderBy(Function(n) n))
        Dim campane = albums.Single(Function(a) a.Name = "Campane")
        Assert.Equal("2021", campane.Year)
        Assert.Equal(3, campane.TotalTracks)
    End Function

    <Fact>
    Public Async Function BlankQueryGivesNoResults() As Task
        Await _app.SignInAsync()
        ' Whitespace-only and empty queries both give an empty result for all three kinds of
        ' search.
        Assert.Empty(Await SpotifyApi.SearchTracksAsync("  "))
        Assert.Empty(Await SpotifyApi.SearchAlbumsAsync(""))
        Assert.Empty(Await SpotifyApi.SearchPodcastsAsync(" "))
    End Function

End Class
