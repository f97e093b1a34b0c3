''' <summary>
''' Checks TokenStorage edge cases: reading with nothing saved gives an empty string, and blank
''' saves are ignored.
''' </summary>
<Collection("App")>
Public Class TokenStorageTests

    <Fact>
    Public Sub NoSavedTokenGivesEmptyString()
        TokenStorage.DeleteRefreshToken()
        Assert.Equal("", TokenStorage.GetRefreshToken())
    End Sub

    <Fact>
    Public Sub BlankSaveKeepsTheSavedToken()
        TokenStorage.SaveRefreshToken("saved-token")
        ' A whitespace-only save leaves the earlier token in place.
        TokenStorage.SaveRefreshToken("   ")
        Assert.Equal("saved-token", TokenStorage.GetRefreshToken())
    End Sub

End Class
