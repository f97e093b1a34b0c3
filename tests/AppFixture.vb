''' <summary>
''' Points LocalApplicationData at a fresh temporary folder before any test touches TokenStorage,
''' so no real token is read or written. Every test class joins this one collection, so the
''' tests, which share the modules' state, run one at a time.
''' </summary>
Public Class AppFixture
    Public Sub New()
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Directory.CreateTempSubdirectory("espotify-tests").FullName)
    End Sub
End Class

<CollectionDefinition("App")>
Public Class AppCollection
    Implements ICollectionFixture(Of AppFixture)
End Class
