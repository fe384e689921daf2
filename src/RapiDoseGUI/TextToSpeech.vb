Imports System.Speech.Synthesis

''' <summary>
''' Reads measurement results aloud (setting Program_TextToSpeechUse) with the chosen installed
''' voice and volume.
''' </summary>
Public Class TextToSpeech
    Implements IDisposable

    ''' <summary>
    ''' Each instance owns its synthesizer and frees it in Dispose.
    ''' </summary>
    Private ReadOnly _synthesizer As New SpeechSynthesizer()
    Private Shared _voices As List(Of String)

    ''' <summary>
    ''' Names of the installed, enabled voices.
    ''' </summary>
    Public Shared ReadOnly Property Voices As List(Of String)
        Get
            ' Filled once per process; an exception while enumerating is swallowed, leaving the
            ' list empty or partial, and that result stays cached.
            If _voices Is Nothing Then
                _voices = New List(Of String)
                Try
                    Using s As New SpeechSynthesizer()
                        For Each v As InstalledVoice In s.GetInstalledVoices()
                            If v.Enabled Then _voices.Add(v.VoiceInfo.Name)
                        Next
                    End Using
                Catch ex As Exception
                End Try
            End If
            Return _voices
        End Get
    End Property

    ''' <summary>
    ''' 0 to 100.
    ''' </summary>
    Public Property Volume As Integer
        Get
            Return _synthesizer.Volume
        End Get
        Set(ByVal value As Integer)
            ' Clamped into range: 150 is stored as 100, -5 as 0.
            _synthesizer.Volume = Math.Max(0, Math.Min(100, value))
        End Set
    End Property

    ''' <summary>
    ''' Index into Voices.
    ''' </summary>
    Public Property VoiceIndex As Integer
        Get
            ' Gives -1 when the current voice is not in Voices, such as a disabled one.
            Return Voices.IndexOf(_synthesizer.Voice.Name)
        End Get
        Set(ByVal value As Integer)
            ' An index outside Voices makes the list indexer throw ArgumentOutOfRangeException.
            _synthesizer.SelectVoice(Voices(value))
        End Set
    End Property

    Public Sub Speak(ByVal text As String)
        ' Cancelling first lets new text replace any speech still queued; both calls return
        ' without waiting.
        _synthesizer.SpeakAsyncCancelAll()
        _synthesizer.SpeakAsync(text)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _synthesizer.Dispose()
    End Sub
End Class
