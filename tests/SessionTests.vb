''' <summary>
''' Checks resuming a session from a saved refresh token, and refusing tokens the server never
''' issued. The tests set SpotifyAuth and TokenStorage state directly.
''' </summary>
<Collection("App")>
Public Class SessionTests

    Private ReadOnly _app As AppFixture

    Public Sub New(app As AppFixture)
        _app = app
    End Sub

    <Fact>
    Public Async Function SavedSessionIsResumed() As Task
        ' Clearing the access token after saving the issued refresh token means the refresh can
        ' succeed only from the saved token.
        Dim refreshToken = _app.Server.SignInUser()
        TokenStorage.SaveRefreshToken(refreshToken)
        SpotifyAuth.AccessToken = ""

        Assert.True(Await SpotifyAuth.RefreshAccessTokenAsync())
        Assert.False(String.IsNullOrWhiteSpace(SpotifyAuth.AccessToken))
        ' The stand-in sends no new refresh token, so the saved one stays in use.
        Assert.Equal(refreshToken, SpotifyAuth.RefreshToken)
        Assert.Equal(refreshToken, TokenStorage.GetRefreshToken())
    End Function

    <Fact>
    Public Async Function SessionIsNotResumedWithoutAValidSavedToken() As Task
        TokenStorage.SaveRefreshToken("not-issued-by-spotify")
        ' An unknown saved token makes the refresh return False rather than throw.
        Assert.False(Await SpotifyAuth.RefreshAccessTokenAsync())

        ' With nothing saved, the refresh also returns False.
        TokenStorage.DeleteRefreshToken()
        Assert.False(Await SpotifyAuth.RefreshAccessTokenAsync())
    End Function

    <Fact>
    Public Async Function ForeignAccessTokenIsRefusedWithItsStatus() As Task
        SpotifyAuth.AccessToken = "not-issued-by-spotify"
        ' A rejected access token surfaces as an exception carrying HTTP status 401.
        Dim ex = Await Assert.ThrowsAnyAsync(Of Exception)(Function() SpotifyApi.GetMyPlaylistsAsync())
        Assert.Contains("401", ex.Message)
    End Function

End Class
