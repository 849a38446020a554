Imports Peldatia.Speech

''' <summary>
''' One voice of the speech engine, as the reader, the main window and the options use it: speaks
''' asynchronously with pause, resume and stop, reports the word being spoken, and saves speech to MP3
''' (a WAV from the engine, encoded with lame). OnAudioStart, OnAudioStop and OnWordPosChanged arrive on
''' the thread that made the object; OnConvertFinish (Nothing on success, else the error) on any thread.
''' </summary>
Public Class SpeechClass
    Public Event OnAudioStart()
    Public Event OnAudioStop()
    Public Event OnWordPosChanged(ByVal CharacterPosition As Integer, ByVal Length As Integer)
    Public Event OnConvertFinish(ByVal errMsg As String)

    Private WithEvents m_TTS As New SpVoice
    ''' <summary>True while speech is paused; the reader resets it when the audio stops.</summary>
    Public Property AudioSuspended As Boolean
    Private convertCancelled As Boolean
    Private encoder As Process

    Public Sub New()
    End Sub

    ''' <param name="ModeID">voice token id, or its tail</param>
    ''' <param name="Speed">-10..10</param>
    ''' <param name="Volume">the volume slider's value, -80..0 (engine volume = value + 100)</param>
    Public Sub New(ByVal ModeID As String, ByVal Speed As Integer, ByVal Volume As Integer)
        Try
            For Each t As SpObjectToken In m_TTS.GetVoices()
                If ModeID <> Nothing AndAlso t.Id.EndsWith(ModeID) Then m_TTS.Voice = t
            Next
        Catch ex As Exception
        End Try
        m_TTS.Rate = Speed
        m_TTS.Volume = Volume + 100
    End Sub

    Public ReadOnly Property TTS() As SpVoice
        Get
            Return m_TTS
        End Get
    End Property

    Public ReadOnly Property Speaking() As Boolean
        Get
            Return m_TTS.Status.RunningState <> SpeechRunState.SRSEDone
        End Get
    End Property

    Public Sub Speak(ByVal text As String)
        AudioSuspended = False
        m_TTS.Speak(text, SpeechVoiceSpeakFlags.SVSFlagsAsync Or SpeechVoiceSpeakFlags.SVSFPurgeBeforeSpeak)
    End Sub

    Public Sub PauseSpeak()
        If Speaking AndAlso Not AudioSuspended Then
            m_TTS.Pause()
            AudioSuspended = True
        End If
    End Sub

    Public Sub ResumeSpeak()
        If AudioSuspended Then
            m_TTS.Resume()
            AudioSuspended = False
        End If
    End Sub

    ''' <summary>Stops the speech and any MP3 conversion under way (a cancelled conversion reports nothing).</summary>
    Public Sub StopSpeak()
        AudioSuspended = False
        m_TTS.Speak("", SpeechVoiceSpeakFlags.SVSFPurgeBeforeSpeak)
        convertCancelled = True
        Try
            If encoder IsNot Nothing AndAlso Not encoder.HasExited Then encoder.Kill()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub SelectVoiceByIdx(ByVal idx As Integer)
        m_TTS.Voice = m_TTS.GetVoices().Item(idx)
    End Sub

    Public Sub StartSaveToMp3(ByVal fileName As String, ByVal text As String)
        convertCancelled = False
        Dim t As New Threading.Thread(Sub() SaveToMp3(fileName, text)) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub SaveToMp3(ByVal fileName As String, ByVal text As String)
        Dim wav As String = IO.Path.GetTempFileName()
        Dim err As String = Nothing
        Try
            m_TTS.SpeakToWave(text, wav)
            If Not convertCancelled Then
                encoder = Process.Start(New ProcessStartInfo("lame", "--quiet """ & wav & """ """ & fileName & """") With {.UseShellExecute = False, .RedirectStandardError = True})
                Dim msg As String = encoder.StandardError.ReadToEnd()
                encoder.WaitForExit()
                If encoder.ExitCode <> 0 AndAlso Not convertCancelled Then err = "lame: " & msg.Trim()
            End If
        Catch ex As Exception
            err = ex.Message
        Finally
            IO.File.Delete(wav)
        End Try
        If convertCancelled Then
            If IO.File.Exists(fileName) Then IO.File.Delete(fileName)
        Else
            RaiseEvent OnConvertFinish(err)
        End If
    End Sub

    Private Sub m_TTS_StartStream() Handles m_TTS.StartStream
        RaiseEvent OnAudioStart()
    End Sub

    Private Sub m_TTS_EndStream() Handles m_TTS.EndStream
        RaiseEvent OnAudioStop()
    End Sub

    Private Sub m_TTS_Word(ByVal CharacterPosition As Integer, ByVal Length As Integer) Handles m_TTS.Word
        RaiseEvent OnWordPosChanged(CharacterPosition, Length)
    End Sub
End Class
