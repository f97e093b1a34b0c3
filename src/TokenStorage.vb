' Keeps one refresh token as plain text in a fixed file under local application data; reading
' returns an empty string when the file is missing.
Imports System.IO

Module TokenStorage
    Private ReadOnly FolderPath As String =
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "EasySpotify")

    Private ReadOnly TokenPath As String =
        Path.Combine(FolderPath, "refresh_token")

    Public Sub SaveRefreshToken(token As String)
        ' Blank input is ignored, so a stored token is never overwritten with an empty one.
        If String.IsNullOrWhiteSpace(token) Then Return

        Directory.CreateDirectory(FolderPath)
        File.WriteAllText(TokenPath, token)
    End Sub

    Public Function GetRefreshToken() As String
        If Not File.Exists(TokenPath) Then Return ""
        Return File.ReadAllText(TokenPath).Trim()
    End Function

    Public Sub DeleteRefreshToken()
        If File.Exists(TokenPath) Then File.Delete(TokenPath)
    End Sub
End Module
