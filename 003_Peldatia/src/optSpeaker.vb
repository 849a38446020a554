' Settings page for speech output that lists the installed voices, previews changes on the shared
' SpVoice and stores choices in the shared Configuration. Load fills the controls from
' Configuration while Initializing keeps the change handlers from touching the voice. After Load,
' slider and combo box changes act on the voice at once. UnloadMe copies the control values back
' to Configuration. TTSList holds one TTSListItem per combo box entry in the same order, so a
' selected index maps back to a voice token id.
Imports Peldatia.Speech

Partial Public Class optSpeaker
    Private Config As Configuration

    Private WithEvents TTS As SpVoice
    Private Initializing As Boolean = True
    Private TTSList As New ArrayList
    Public Sub New(ByVal _config As Configuration, ByVal _tts As SpeechClass)
        MyBase.New()
        '该调用是 Windows 窗体设计器所必需的。
        InitializeComponent()
        Config = _config
        TTS = _tts.TTS
    End Sub

    Private Sub optSpeaker_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i As Integer
        Dim TTSIDs As Peldatia.Speech.ISpeechObjectTokens
        Dim Token As Peldatia.Speech.SpObjectToken
        Try
            ' An empty stored engine id falls back to the FRTTS token id.
            If Config.Speak_SpeechEngineModeID5 = Nothing Then Config.Speak_SpeechEngineModeID5 = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Speech\Voices\Tokens\FRTTS"
            TTSIDs = TTS.GetVoices()
            For Each Token In TTSIDs
                ' The FRTTS voice is shown under a localized name instead of its own description.
                If Token.Id = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Speech\Voices\Tokens\FRTTS" Then
                    TTSList.Add(New TTSListItem(FrResource.GetText("Config.Speech.DefaultEngine"), Token.Id, i))
                Else
                    TTSList.Add(New TTSListItem(Token.GetDescription(0), Token.Id, i))
                End If
                ' The stored id is matched with EndsWith, so it may hold a full token id or just
                ' its ending.
                If Token.Id.EndsWith(Config.Speak_SpeechEngineModeID5) Then TTS.Voice = Token
                i += 1
            Next
        Catch ex As Exception
        End Try
        ' A failed enumeration is ignored above, so an empty list disables the whole page.
        If TTSList.Count = 0 Then
            Me.Enabled = False
        Else
            For j As Integer = 0 To TTSList.Count - 1
                Me.cbSpeech.Items.Add(CType(TTSList.Item(j), TTSListItem).ModeName)
                ' Setting SelectedIndex here fires SelectedIndexChanged, which Initializing makes
                ' a no-op; if several ids match, the last one stays selected.
                If CType(TTSList.Item(j), TTSListItem).ModeId.EndsWith(Config.Speak_SpeechEngineModeID5) Then cbSpeech.SelectedIndex = j
            Next
        End If
        With Config
            Me.cbDicAutoSpeak.Checked = .Speak_DicAutoSpeak
            Me.cbMouseAutoSpeak.Checked = .Speak_MouseAutoSpeak
            Me.trackSpeed.Value = .Speak_SpeechSpeed
            Me.trackVol.Value = .Speak_Volume
        End With
        Initializing = False
    End Sub
    Public Sub UnloadMe()
        With Config
            .Speak_DicAutoSpeak = Me.cbDicAutoSpeak.Checked
            ' The engine id is saved only when a voice is selected, so otherwise the old value is
            ' kept.
            If Not Me.cbSpeech.Items.Count = 0 And Not Me.cbSpeech.SelectedIndex = -1 Then .Speak_SpeechEngineModeID5 = CType(TTSList.Item(Me.cbSpeech.SelectedIndex), TTSListItem).ModeId
            .Speak_SpeechSpeed = Me.trackSpeed.Value
            .Speak_MouseAutoSpeak = Me.cbMouseAutoSpeak.Checked
            .Speak_Volume = Me.trackVol.Value
        End With
    End Sub
    Private Sub trackSpeed_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles trackSpeed.ValueChanged
        If Not Initializing Then TTS.Rate = trackSpeed.Value
    End Sub

    Private Sub trackVol_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles trackVol.ValueChanged
        ' The slider value is shifted by 100, so a slider value of -40 sets Volume to 60.
        If Not Initializing Then TTS.Volume = trackVol.Value + 100
    End Sub

    Private Sub cbSpeech_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbSpeech.SelectedIndexChanged
        If Not Initializing Then
            Try
                ' The combo box index is used directly as the index into GetVoices, which relies
                ' on the voice order matching the order used at Load.
                TTS.Voice = TTS.GetVoices.Item(cbSpeech.SelectedIndex)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Try
            TTS.Speak(Me.tbTest.Text)
        Catch ex As Exception
        End Try
    End Sub
End Class

''' <summary>
''' Holds the display name, token id and enumeration index of one voice.
''' </summary>
Public Class TTSListItem
    Private m_Name, m_ModeID As String
    Private M_ID As Integer
    Public Sub New(ByVal Name As String, ByVal ModeID As String, ByVal ID As Integer)
        m_Name = Name
        m_ModeID = ModeID
        M_ID = ID
    End Sub
    Public ReadOnly Property ID() As Integer
        Get
            Return M_ID
        End Get
    End Property

    Public ReadOnly Property ModeName() As String
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property ModeId() As String
        Get
            Return m_ModeID
        End Get
    End Property
End Class
