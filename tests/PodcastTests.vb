''' <summary>
''' Tests in the shared "App" fixture collection that check podcast listing, search, details and
''' episode playback through SpotifyApi. Each test first awaits the fixture's SignInAsync so the API
''' calls run signed in.
''' </summary>
<Collection("App")>
Public Class PodcastTests

    Private ReadOnly _app As AppFixture

    Public Sub New(app As AppFixture)
        _app = app
    End Sub

    <Fact>
    Public Async Function SavedAndFoundPodcastsAreListed() As Task
        Await _app.SignInAsync()

        Dim saved = Await SpotifyApi.GetSavedPodcastsAsync()
        Assert.Equal({"Storie di mare", "Caffè scientifico"}, saved.Select(Function(p) p.Name))
        Assert.Equal("Radio Porto", saved(0).Publisher)
        ' saved(0) is "Storie di mare", given the order asserted above; its 55 episodes are the
        ' ones the paging test below walks through.
        Assert.Equal(55, saved(0).TotalEpisodes)

        ' Found by publisher, though not saved.
        Dim found = Await SpotifyApi.SearchPodcastsAsync("marta")
        ' Assert.Single fails on zero or several results, then returns the lone match.
        Assert.Equal("Voci di città", Assert.Single(found).Name)

        ' The Id taken from the search result is reused for the details call, so search and lookup
        ' must agree on identity.
        Dim podcast = Await SpotifyApi.GetPodcastAsync(found(0).Id)
        Assert.Equal("Interviste per le strade.", podcast.Description)
        Assert.Equal(2, podcast.TotalEpisodes)
    End Function

    <Fact>
    Public Async Function EpisodesAreNumberedAcrossPagesAndPlayed() As Task
        Await _app.SignInAsync()
        SpotifyPlayer.DeviceId = "web-player"

        Dim episodes = Await SpotifyApi.GetPodcastEpisodesAsync("sh-storie-di-mare")
        Assert.Equal(55, episodes.Count)
        ' Numbers 1 to 55 in order show the pages are joined with no gap, repeat or restart.
        Assert.Equal(Enumerable.Range(1, 55), episodes.Select(Function(e) e.EpisodeNumber))
        ' Index 50 is the 51st episode, which matches the "51" in its name.
        Assert.Equal("Storie di mare 51: Il faro", episodes(50).Name)
        Assert.True(episodes(50).IsPlayable)

        Await SpotifyApi.PlayEpisodeAsync(episodes(50).Uri)
        ' An episode is no track, so the player bar's reading shows nothing for it.
        Assert.Null(Await SpotifyApi.GetCurrentlyPlayingAsync())
        ' An unknown episode URI must raise an exception whose message carries HTTP status 400.
        Dim ex = Await Assert.ThrowsAnyAsync(Of Exception)(Function() SpotifyApi.PlayEpisodeAsync("spotify:episode:unknown"))
        Assert.Contains("400", ex.Message)
    End Function

End Class
