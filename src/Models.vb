' Plain data holders for playlists, albums, podcasts, episodes, current playback and speech
' options, filled and read by other code. Apart from two read-only properties that derive display
' text (an album's year and an episode's duration), the classes only store values and share no
' state.
Imports System.Text.Json.Serialization

Public Class PlaylistItem
    Public Property Id As String
    Public Property Uri As String
    Public Property Name As String
    Public Property Description As String
    Public Property ImageUrl As String
    Public Property Owner As String
    Public Property TrackCount As Integer
    Public Property IsPublic As Boolean
End Class

''' <summary>
''' Repeats PlaylistItem's fields instead of inheriting them, so a field added to one class does not
''' appear on the other.
''' </summary>
Public Class PlaylistDetail
    Public Property Id As String
    Public Property Uri As String
    Public Property Name As String
    Public Property Description As String
    Public Property ImageUrl As String
    Public Property Owner As String
    Public Property TrackCount As Integer
    Public Property IsPublic As Boolean
    ''' <summary>
    ''' Starts as an empty list, so callers can add tracks straight away without creating the list
    ''' first.
    ''' </summary>
    Public Property Tracks As New List(Of TrackItem)
End Class

Public Class AlbumDetail
    Public Property Id As String
    Public Property Name As String
    Public Property Artist As String
    Public Property ImageUrl As String
    Public Property ReleaseDate As String
    Public Property TotalTracks As Integer
    Public Property Uri As String
    ''' <summary>
    ''' Starts empty, like PlaylistDetail.Tracks, so tracks can be appended directly.
    ''' </summary>
    Public Property Tracks As New List(Of TrackItem)
End Class
Public Class AlbumItem
    Public Property Id As String
    Public Property Name As String
    Public Property Artist As String
    Public Property Uri As String
    Public Property ImageUrl As String
    Public Property ReleaseDate As String
    Public Property TotalTracks As Integer
    ''' <summary>
    ''' Search results show only the year, as AlbumView does: "1997-05-21" gives "1997"; a blank
    ''' or shorter date is shown unchanged.
    ''' </summary>
    Public ReadOnly Property Year As String
        Get
            If String.IsNullOrWhiteSpace(ReleaseDate) OrElse ReleaseDate.Length < 4 Then Return ReleaseDate
            Return ReleaseDate.Substring(0, 4)
        End Get
    End Property
End Class

Public Class PodcastItem
    Public Property Id As String
    Public Property Uri As String
    Public Property Name As String
    Public Property Description As String
    Public Property Publisher As String
    Public Property ImageUrl As String
    Public Property TotalEpisodes As Integer
End Class

Public Class CurrentlyPlaying
    Public Property Title As String
    Public Property Artist As String
    Public Property Album As String
    Public Property Uri As String
    Public Property ImageUrl As String
    ''' <summary>
    ''' Playback times are Integer here, while EpisodeItem keeps its durations as Long.
    ''' </summary>
    Public Property DurationMs As Integer
    Public Property ProgressMs As Integer
    Public Property IsPlaying As Boolean
End Class

Public Class EpisodeItem
    Public Property Id As String
    Public Property Uri As String
    Public Property Name As String
    Public Property Description As String
    Public Property ImageUrl As String
    Public Property ReleaseDate As String
    Public Property DurationMs As Long
    ''' <summary>
    ''' Brackets are required because Explicit is a Visual Basic keyword.
    ''' </summary>
    Public Property [Explicit] As Boolean
    Public Property IsPlayable As Boolean
    Public Property ResumePositionMs As Long
    Public Property FullyPlayed As Boolean
    Public Property EpisodeNumber As Integer
    Public ReadOnly Property DurationText As String
        Get
            ' Hours are shown only when needed. For example, 3,725,000 ms gives "1:02:05", while
            ' 245,000 ms gives "4:05".
            Dim ts = TimeSpan.FromMilliseconds(DurationMs)
            Return If(ts.TotalHours >= 1,
                      ts.ToString("h\:mm\:ss"),
                      ts.ToString("m\:ss"))
        End Get
    End Property
End Class

Public Class SpeechSettings
    ''' <summary>
    ''' A new instance has speech turned off, an empty voice name, volume 100, and rate and pitch at
    ''' 0.
    ''' </summary>
    Public Property Enabled As Boolean = False
    Public Property VoiceName As String = ""
    Public Property Volume As Integer = 100
    Public Property Rate As Integer = 0
    Public Property Pitch As Integer = 0
End Class
