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
End Class
