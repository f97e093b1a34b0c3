''' <summary>
''' Checks that DurationText adds an hours field only from one hour up: 185000 ms (185 s) shows as
''' 3:05, and 3725000 ms as 1:02:05.
''' </summary>
<Collection("App")>
Public Class ModelsTests

    <Fact>
    Public Sub DurationTextShowsHoursOnlyFromOneHourUp()
        Assert.Equal("3:05", New EpisodeItem With {.DurationMs = 185000}.DurationText)
        Assert.Equal("1:02:05", New EpisodeItem With {.DurationMs = 3725000}.DurationText)
    End Sub

End Class
