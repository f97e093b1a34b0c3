Public Class TrackItem
    Public Property Id As String
    Public Property Uri As String
    Public Property Name As String
    Public Property Artist As String
    Public Property AlbumName As String
    Public Property ImageUrl As String
    ''' <summary>
    ''' Length in milliseconds, so 215000 is 3 min 35 s.
    ''' </summary>
    Public Property DurationMs As Long
    Public Property TrackNumber As Integer

    ''' <summary>
    ''' Minutes:seconds, as MainWindow.FormatTime writes the player's times: minutes are not
    ''' wrapped into hours, so 4,530,000 ms gives "75:30".
    ''' </summary>
    Public ReadOnly Property Duration As String
        Get
            Dim ts = TimeSpan.FromMilliseconds(DurationMs)
            Return $"{CInt(Math.Floor(ts.TotalMinutes))}:{ts.Seconds:00}"
        End Get
    End Property

    ''' <summary>
    ''' The "Name, di Artist" that the views speak for a track, so a screen reader hears the same.
    ''' </summary>
    Public ReadOnly Property TrackDisplayText As String
        Get
            Return Name & ", di " & Artist
        End Get
    End Property
End Class
