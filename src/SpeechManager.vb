' Provides text-to-speech through two synthesizers: one for announcements and one for keyboard
' echo, which speaks two rate steps faster. Settings are kept as indented JSON under local
' application data, and loading them clamps each value and applies it to both synthesizers.
' SpeakAsync, SpeakNext and TestVoice share one semaphore, so only one announcement runs at a
' time. Each one stops keyboard echo, asks the main window to start ducking, waits 120 ms, speaks
' and awaits completion, then ends ducking and releases the semaphore. SpeakCharacter skips the
' semaphore and just interrupts the previous keyboard echo.
Imports System.IO
Imports System.Speech.Synthesis
Imports System.Text.Json
Imports System.Threading
Imports System.Windows

Public Module SpeechManager

    Private ReadOnly _synthesizer As New SpeechSynthesizer()
    Private ReadOnly _keyboardSynthesizer As New SpeechSynthesizer()
    ''' <summary>
    ''' A count of one serializes announcements; every path that waits on it releases it once, after
    ''' its Try block, so an exception during speech cannot leave it held.
    ''' </summary>
    Private ReadOnly _speechLock As New SemaphoreSlim(1, 1)

    Private ReadOnly SettingsDirectory As String =
       IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "EasySpotify")

    Private ReadOnly SettingsFile As String =
        IO.Path.Combine(
            SettingsDirectory,
            "speech_settings.json")

    Public Property Enabled As Boolean = False
    Public Property VoiceName As String = ""

    Public Property Volume As Integer = 100

    Public Property Rate As Integer = 0

    Public Property Pitch As Integer = 0

    Public Sub LoadSettings()

        Try
            If Not File.Exists(SettingsFile) Then
                Return
            End If

            ' A missing file keeps the defaults, and malformed JSON throws into the outer Catch
            ' before any property is assigned, so the current values stay unchanged.
            Dim settings = JsonSerializer.Deserialize(Of SpeechSettings)(
                File.ReadAllText(SettingsFile)
            )

            If settings Is Nothing Then Return

            Enabled = settings.Enabled
            VoiceName = settings.VoiceName

            ' Clamping keeps the ranges the synthesizer accepts, for example a stored Volume of
            ' 150 becomes Min(100, 150) = 100 and a Rate of -15 becomes -10.
            Volume = Math.Max(0, Math.Min(100, settings.Volume))
            Rate = Math.Max(-10, Math.Min(10, settings.Rate))
            Pitch = Math.Max(-10, Math.Min(10, settings.Pitch))

            Configure()
            ConfigureKeyboard()

        Catch ex As Exception

        End Try

    End Sub

    Public Sub SaveSettings()

        Try
            ' WriteAllText does not create missing folders, so the directory must exist first.
            If Not Directory.Exists(SettingsDirectory) Then
                Directory.CreateDirectory(SettingsDirectory)
            End If

            Dim settings As New SpeechSettings With {
            .Enabled = Enabled,
            .VoiceName = VoiceName,
            .Volume = Volume,
            .Rate = Rate,
            .Pitch = Pitch
        }

            Dim options As New JsonSerializerOptions With {
            .WriteIndented = True
        }

            Dim json = JsonSerializer.Serialize(settings, options)

            File.WriteAllText(SettingsFile, json)

        Catch ex As Exception
            MessageBox.Show("Impossibile salvare le impostazioni della voce." & Environment.NewLine & Environment.NewLine & ex.Message, "EasySpotify", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub Configure()

        Try
            If Not String.IsNullOrWhiteSpace(VoiceName) Then
                Try
                    ' SelectVoice throws when the named voice is not available, and clearing
                    ' VoiceName stops the missing voice from being saved again; the synthesizer
                    ' keeps its previous voice.
                    _synthesizer.SelectVoice(VoiceName)
                Catch
                    VoiceName = ""
                End Try
            End If

            _synthesizer.Volume = Math.Max(0, Math.Min(100, Volume))
            _synthesizer.Rate = Math.Max(-10, Math.Min(10, Rate))
        Catch ex As Exception
        End Try

    End Sub

    Private Sub ConfigureKeyboard()
        Try

            If Not String.IsNullOrWhiteSpace(VoiceName) Then
                Try
                    _keyboardSynthesizer.SelectVoice(VoiceName)
                Catch
                End Try
            End If

            _keyboardSynthesizer.Volume = Math.Max(0, Math.Min(100, Volume))
            ' Rate plus two is clamped again, so a Rate of 9 gives 11 and then 10. Unlike
            ' Configure, a failed voice selection here leaves VoiceName as it is.
            _keyboardSynthesizer.Rate =
            Math.Max(-10, Math.Min(10, Rate + 2))
        Catch ex As Exception

        End Try
    End Sub

    Private Function GetMainWindow() As MainWindow
        Try
            ' Returns Nothing when the main window is not a MainWindow; any exception, such as no
            ' current Application, also yields Nothing, so the ducking calls become no-ops.
            Return TryCast(System.Windows.Application.Current.MainWindow, MainWindow)
        Catch
            Return Nothing
        End Try
    End Function

    Public Sub SpeakCharacter(text As String)

        ' IsNullOrEmpty lets a single space be spoken, while the announcement paths reject
        ' whitespace-only text.
        If Not Enabled OrElse String.IsNullOrEmpty(text) Then Return

        Try
            ConfigureKeyboard()

            ' Cancelling first means fast typing voices only the latest character instead of a
            ' backlog.
            _keyboardSynthesizer.SpeakAsyncCancelAll()
            _keyboardSynthesizer.SpeakAsync(text)

        Catch ex As Exception

        End Try

    End Sub

    Public Sub StopSpeaking()

        Try
            _synthesizer.SpeakAsyncCancelAll()
        Catch
        End Try

    End Sub

    Public Sub StopKeyboardSpeech()
        Try
            _keyboardSynthesizer.SpeakAsyncCancelAll()
        Catch
        End Try
    End Sub

    Private Async Function BeginDuckingAsync() As Task
        Dim mainWindow As MainWindow = GetMainWindow()
        If mainWindow IsNot Nothing Then
            Try
                Await mainWindow.BeginSpeechDuckingAsync()
            Catch
            End Try
        End If
    End Function

    Private Async Function EndDuckingAsync() As Task
        Dim mainWindow As MainWindow = GetMainWindow()
        If mainWindow IsNot Nothing Then
            Try
                Await mainWindow.EndSpeechDuckingAsync()
            Catch
            End Try
        End If
    End Function

    ''' <summary>
    ''' A fire-and-forget wrapper, and the Catch keeps exceptions from escaping an Async Sub.
    ''' </summary>
    Public Async Sub Speak(text As String)
        Try
            Await SpeakAsync(text)
        Catch ex As Exception
        End Try
    End Sub

    Public Async Function SpeakAsync(text As String) As Task

        If Not Enabled OrElse String.IsNullOrWhiteSpace(text) Then Return

        ' Keyboard echo is silenced before waiting on the lock, so it stops even while an earlier
        ' announcement is still speaking.
        StopKeyboardSpeech()

        Await _speechLock.WaitAsync()
        Dim duckingStarted As Boolean = False

        Try
            Configure()
            ' SpeakNext leaves out this cancel and is otherwise the same sequence.
            _synthesizer.SpeakAsyncCancelAll()

            Await BeginDuckingAsync()
            ' The flag is set only after the begin call returns, so ending ducking is paired with
            ' a started begin.
            duckingStarted = True

            ' small delay so Spotify can lower before TTS starts
            Await Task.Delay(120)

            Await SpeakWithSynthesizerAsync(_synthesizer, text)
        Catch
        End Try

        If duckingStarted Then
            Try
                Await EndDuckingAsync()
            Catch
            End Try
        End If

        ' Reached even when speaking fails, because the Catch above swallows the error.
        _speechLock.Release()

    End Function

    Public Async Sub SpeakNext(text As String)

        If Not Enabled OrElse String.IsNullOrWhiteSpace(text) Then Return

        StopKeyboardSpeech()

        Await _speechLock.WaitAsync()
        Dim duckingStarted As Boolean = False

        Try
            Configure()

            Await BeginDuckingAsync()
            duckingStarted = True

            ' small delay so Spotify can lower before TTS starts
            Await Task.Delay(120)

            Await SpeakWithSynthesizerAsync(_synthesizer, text)
        Catch
        End Try

        If duckingStarted Then
            Try
                Await EndDuckingAsync()
            Catch
            End Try
        End If

        _speechLock.Release()

    End Sub


    ''' <summary>
    ''' Ignores Enabled so a voice can be previewed while speech is off, and it shows errors to the
    ''' user instead of hiding them.
    ''' </summary>
    Public Async Sub TestVoice(text As String)
        If String.IsNullOrWhiteSpace(text) Then Return

        StopKeyboardSpeech()

        Await _speechLock.WaitAsync()
        Dim duckingStarted As Boolean = False

        Try
            Configure()
            _synthesizer.SpeakAsyncCancelAll()

            Await BeginDuckingAsync()
            duckingStarted = True

            ' small delay so Spotify can lower before TTS starts
            Await Task.Delay(120)

            Await SpeakWithSynthesizerAsync(_synthesizer, text)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Errore sintesi vocale", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        If duckingStarted Then
            Try
                Await EndDuckingAsync()
            Catch
            End Try
        End If

        _speechLock.Release()
    End Sub

    ''' <summary>
    ''' Turns the event-based SpeakCompleted into an awaitable Task for one prompt.
    ''' </summary>
    Private Async Function SpeakWithSynthesizerAsync(synthesizer As SpeechSynthesizer, text As String) As Task
        Dim completion As New TaskCompletionSource(Of Boolean)()
        Dim spokenPrompt As Prompt = Nothing
        Dim handler As EventHandler(Of SpeakCompletedEventArgs) = Nothing
        handler =
                Sub(sender, e)
                    ' SpeakCompleted is raised for every prompt on the shared synthesizer, so only
                    ' the returned prompt finishes this wait. If the event arrives before
                    ' spokenPrompt is assigned, any completion is accepted, and TrySetResult
                    ' tolerates being called again.
                    If spokenPrompt Is Nothing OrElse e.Prompt Is spokenPrompt Then
                        RemoveHandler synthesizer.SpeakCompleted, handler
                        completion.TrySetResult(True)
                    End If
                End Sub

        AddHandler synthesizer.SpeakCompleted, handler

        Try
            spokenPrompt = synthesizer.SpeakAsync(text)
            ' Cancelled prompts also raise SpeakCompleted, so StopSpeaking ends this wait.
            Await completion.Task
        Catch ex As Exception
            ' Detaching the handler on failure stops it building up on the shared synthesizer; the
            ' exception is then rethrown to the caller's Catch.
            RemoveHandler synthesizer.SpeakCompleted, handler
            Throw
        End Try
    End Function

End Module
