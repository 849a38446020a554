' Stand-in for the SAPI 5 speech engine (the Speech Object Library types the code imports as Peldatia.Speech:
' SpVoice, ISpeechObjectTokens, SpObjectToken, SpeechRunState, the voice status). It hands on to espeak-ng:
' the voices are those `espeak-ng --voices` lists (its French voice takes the token id FRTTS of the French
' voice the program expects), speech is rendered to a WAV with `espeak-ng -w` and played with aplay when a
' sound device exists, else timed by the WAV's length; word events are computed from the text, spread over
' that time. Only the members SpeechClass, optSpeaker and Parler call.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace Peldatia.Speech

    Public Enum SpeechRunState
        SRSEDone = 1
        SRSEIsSpeaking = 2
    End Enum

    <Flags> Public Enum SpeechVoiceSpeakFlags
        SVSFDefault = 0
        SVSFlagsAsync = 1
        SVSFPurgeBeforeSpeak = 2
    End Enum

    Public Class SpObjectToken
        Public Const TokensKey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Speech\Voices\Tokens\"
        Private ReadOnly m_Id, m_Desc As String
        Friend ReadOnly EspeakVoice As String
        Friend Sub New(id As String, desc As String, espeakVoice As String)
            m_Id = id : m_Desc = desc : Me.EspeakVoice = espeakVoice
        End Sub
        Public ReadOnly Property Id As String
            Get
                Return m_Id
            End Get
        End Property
        Public Function GetDescription(Optional Locale As Integer = 0) As String
            Return m_Desc
        End Function
    End Class

    Public Class ISpeechObjectTokens
        Inherits List(Of SpObjectToken)
    End Class

    Public Class ISpeechVoiceStatus
        Private ReadOnly voice As SpVoice
        Friend Sub New(v As SpVoice)
            voice = v
        End Sub
        Public ReadOnly Property RunningState As SpeechRunState
            Get
                Return If(voice.Busy, SpeechRunState.SRSEIsSpeaking, SpeechRunState.SRSEDone)
            End Get
        End Property
    End Class

    Public Class SpVoice
        Public Event StartStream()
        Public Event EndStream()
        Public Event Word(CharacterPosition As Integer, Length As Integer)

        Public Property Voice As SpObjectToken
        Public Property Rate As Integer      ' -10..10, as SAPI
        Public Property Volume As Integer = 100 ' 0..100

        Private Shared voices As ISpeechObjectTokens
        Private ReadOnly ctx As SynchronizationContext = SynchronizationContext.Current
        Private ReadOnly lck As New Object
        Private gen As Integer              ' the stream now playing; a purge moves it on
        Private m_Busy, m_Paused As Boolean
        Private player As Process

        Public Function GetVoices(Optional RequiredAttributes As String = "", Optional OptionalAttributes As String = "") As ISpeechObjectTokens
            If voices Is Nothing Then
                Dim list As New ISpeechObjectTokens
                For Each l In RunTool("espeak-ng", "--voices", Nothing).Split(ChrW(10)).Skip(1)
                    ' Pty Language Age/Gender VoiceName File [Other languages]
                    Dim c = l.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                    If c.Length < 5 Then Continue For
                    Dim id = If(c(1) = "fr-fr", "FRTTS", "espeak-ng." & c(3))
                    list.Add(New SpObjectToken(SpObjectToken.TokensKey & id, c(3).Replace("_", " "), c(4)))
                Next
                voices = list
            End If
            Return voices
        End Function

        Public ReadOnly Property Status As ISpeechVoiceStatus
            Get
                Return New ISpeechVoiceStatus(Me)
            End Get
        End Property

        Friend ReadOnly Property Busy As Boolean
            Get
                Return m_Busy
            End Get
        End Property

        ''' <summary>Speaks Text; with SVSFlagsAsync it returns at once. SVSFPurgeBeforeSpeak stops what is being said (an empty Text only stops).</summary>
        Public Function Speak(Text As String, Optional Flags As SpeechVoiceSpeakFlags = SpeechVoiceSpeakFlags.SVSFDefault) As Integer
            Dim myGen As Integer
            SyncLock lck
                If (Flags And SpeechVoiceSpeakFlags.SVSFPurgeBeforeSpeak) <> 0 Then Purge()
                If String.IsNullOrEmpty(Text) Then Return 0
                gen += 1 : myGen = gen
                m_Busy = True : m_Paused = False
            End SyncLock
            If (Flags And SpeechVoiceSpeakFlags.SVSFlagsAsync) <> 0 Then
                Dim t As New Thread(Sub() Run(Text, myGen)) With {.IsBackground = True}
                t.Start()
            Else
                Run(Text, myGen)
            End If
            Return myGen
        End Function

        Public Sub Pause()
            SyncLock lck
                If m_Busy AndAlso Not m_Paused Then m_Paused = True : Signal("STOP")
            End SyncLock
        End Sub

        Public Sub [Resume]()
            SyncLock lck
                If m_Paused Then m_Paused = False : Signal("CONT")
            End SyncLock
        End Sub

        ''' <summary>Writes the speech of Text to a WAV file (synchronous), with the voice, rate and volume in force.</summary>
        Public Sub SpeakToWave(Text As String, FileName As String)
            RunTool("espeak-ng", EspeakArgs() & " -w """ & FileName & """ --stdin", Text)
        End Sub

        ' Stops the stream in progress: its EndStream is raised now, and nothing more of it afterwards.
        Private Sub Purge()
            If Not m_Busy Then Return
            gen += 1
            m_Busy = False : m_Paused = False
            Try
                If player IsNot Nothing AndAlso Not player.HasExited Then player.Kill()
            Catch
            End Try
            Post(2, gen, 0, 0)
        End Sub

        Private Sub Run(text As String, myGen As Integer)
            Dim wav = Path.GetTempFileName()
            Try
                SpeakToWave(text, wav)
                Dim duration = WavSeconds(wav)
                ' Word i starts when the time spent is the share of the text before it.
                Dim words = Regex.Matches(text, "[\w'’-]+")
                Dim nextWord = 0
                If myGen <> gen Then Return
                Post(0, myGen, 0, 0)
                SyncLock lck
                    If myGen = gen AndAlso File.Exists("/usr/bin/aplay") AndAlso Directory.Exists("/dev/snd") Then
                        player = Process.Start(New ProcessStartInfo("aplay", "-q """ & wav & """") With {.UseShellExecute = False})
                        If m_Paused Then Signal("STOP")
                    End If
                End SyncLock
                Dim clock As New Stopwatch
                Do While myGen = gen
                    If m_Paused Then clock.Stop() Else clock.Start()
                    Dim spent = clock.Elapsed.TotalSeconds
                    Do While nextWord < words.Count AndAlso spent >= duration * words(nextWord).Index / text.Length
                        Post(1, myGen, words(nextWord).Index, words(nextWord).Length)
                        nextWord += 1
                    Loop
                    If spent >= duration AndAlso (player Is Nothing OrElse player.HasExited) Then Exit Do
                    Thread.Sleep(20)
                Loop
                SyncLock lck
                    If myGen = gen Then m_Busy = False : Post(2, myGen, 0, 0)
                End SyncLock
            Catch ex As Exception
                SyncLock lck
                    If myGen = gen Then m_Busy = False : Post(2, myGen, 0, 0)
                End SyncLock
            Finally
                File.Delete(wav)
            End Try
        End Sub

        ' Events reach the thread that made the voice (the UI thread in the programs), in order.
        Private Sub Post(kind As Integer, g As Integer, pos As Integer, len As Integer)
            Dim d As SendOrPostCallback =
                Sub(o)
                    If kind = 1 AndAlso g <> gen Then Return
                    Select Case kind
                        Case 0 : RaiseEvent StartStream()
                        Case 1 : RaiseEvent Word(pos, len)
                        Case 2 : RaiseEvent EndStream()
                    End Select
                End Sub
            If ctx Is Nothing Then d(Nothing) Else ctx.Post(d, Nothing)
        End Sub

        Private Sub Signal(sig As String)
            If player Is Nothing OrElse player.HasExited Then Return
            Process.Start(New ProcessStartInfo("kill", "-" & sig & " " & player.Id) With {.UseShellExecute = False}).WaitForExit()
        End Sub

        Private Function EspeakArgs() As String
            ' SAPI rate: every 10 steps is three times faster; espeak-ng takes 80..450 words a minute, 175 by default.
            Dim wpm = CInt(Math.Max(80, Math.Min(450, 175 * Math.Pow(3, Rate / 10))))
            Dim v = If(Voice, GetVoices().FirstOrDefault(Function(t) t.Id.EndsWith("\FRTTS")))
            Return "-b 1 -s " & wpm & " -a " & Math.Max(0, Math.Min(100, Volume)) & If(v Is Nothing, "", " -v " & v.EspeakVoice)
        End Function

        Private Shared Function WavSeconds(fileName As String) As Double
            Dim b = File.ReadAllBytes(fileName)
            If b.Length <= 44 Then Return 0
            Return (b.Length - 44) / BitConverter.ToInt32(b, 28) ' byte rate
        End Function

        Private Shared Function RunTool(exe As String, args As String, input As String) As String
            Dim psi As New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardOutput = True,
                .RedirectStandardError = True, .RedirectStandardInput = input IsNot Nothing}
            psi.StandardOutputEncoding = Text.Encoding.UTF8
            Using p = Process.Start(psi)
                If input IsNot Nothing Then
                    Using w As New StreamWriter(p.StandardInput.BaseStream, New Text.UTF8Encoding(False))
                        w.Write(input)
                    End Using
                End If
                Dim errTask = p.StandardError.ReadToEndAsync()
                Dim out = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                If p.ExitCode <> 0 Then Throw New IOException(exe & ": " & errTask.Result.Trim())
                Return out
            End Using
        End Function
    End Class

End Namespace
