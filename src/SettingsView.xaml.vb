Imports System.Speech.Synthesis
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Edits the speech settings that SpeechManager holds. Nothing reaches SpeechManager until
''' "Prova voce" or "Salva" is pressed, so leaving the screen discards unsaved changes.
''' </summary>
Partial Public Class SettingsView
    Inherits UserControl

    Public Sub New()
        InitializeComponent()

        ' Only the installed voices are offered, so SelectVoice in SpeechManager finds the name.
        Using synthesizer As New SpeechSynthesizer()
            For Each voice In synthesizer.GetInstalledVoices()
                VoiceComboBox.Items.Add(voice.VoiceInfo.Name)
            Next
        End Using

        EnabledCheckBox.IsChecked = SpeechManager.Enabled
        VoiceComboBox.SelectedItem = SpeechManager.VoiceName
        VolumeSlider.Value = SpeechManager.Volume
        RateSlider.Value = SpeechManager.Rate
        PitchSlider.Value = SpeechManager.Pitch
    End Sub

    ''' <summary>
    ''' With no voice chosen the current name is kept, so an unlisted saved voice is not lost.
    ''' </summary>
    Private Sub ApplyToSpeechManager()
        SpeechManager.Enabled = EnabledCheckBox.IsChecked = True
        If VoiceComboBox.SelectedItem IsNot Nothing Then SpeechManager.VoiceName = VoiceComboBox.SelectedItem.ToString()
        SpeechManager.Volume = CInt(VolumeSlider.Value)
        SpeechManager.Rate = CInt(RateSlider.Value)
        SpeechManager.Pitch = CInt(PitchSlider.Value)
    End Sub

    Private Sub TestButton_Click(sender As Object, e As RoutedEventArgs)
        ApplyToSpeechManager()
        SpeechManager.TestVoice("Questa è la voce di EasySpotify.")
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        ApplyToSpeechManager()
        SpeechManager.SaveSettings()
    End Sub

End Class
