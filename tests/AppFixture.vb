''' <summary>
''' Set up once, before any test touches the app's modules: LocalApplicationData points at a fresh
''' temporary folder, so no real token is read or written, and the app's two Spotify addresses
''' point at the stand-in, started here on a free port. Every test class joins this one
''' collection, so the tests, which share the modules' state, run one at a time.
''' </summary>
Public Class AppFixture
    Implements IDisposable

    Public ReadOnly Server As StandInServer

    Public Sub New()
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Directory.CreateTempSubdirectory("espotify-tests").FullName)
        Server = New StandInServer()
        Environment.SetEnvironmentVariable("SPOTIFY_ACCOUNTS_URL", Server.BaseUrl)
        Environment.SetEnvironmentVariable("SPOTIFY_API_URL", Server.BaseUrl & "/v1")
    End Sub

    ''' <summary>
    ''' Resumes a session of a new stand-in user, as the app does at start, so each test begins
    ''' with its own playback and playlists.
    ''' </summary>
    Public Async Function SignInAsync() As Task
        TokenStorage.SaveRefreshToken(Server.SignInUser())
        Assert.True(Await SpotifyAuth.RefreshAccessTokenAsync())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
    End Sub
End Class

<CollectionDefinition("App")>
Public Class AppCollection
    Implements ICollectionFixture(Of AppFixture)
End Class
