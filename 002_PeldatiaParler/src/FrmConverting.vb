Imports Peldatia.Speech.Speech
Imports Peldatia

Partial Public Class FrmConverting

	Private mother As FormSpeechMain

	Private myTTS As SpeechClass
	Private msg As String

	Sub New(ByVal tts As SpeechClass, ByVal loc As String, ByVal s As String)
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		myTTS = tts
		' Attach before starting, with the window handle made, so a finish raised before ShowDialog still reaches this form.
		Me.CreateHandle()
		AddHandler myTTS.OnConvertFinish, AddressOf OnMp3Ok
		myTTS.StartSaveToMp3(loc, s)

	End Sub

	Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
		RemoveHandler myTTS.OnConvertFinish, AddressOf OnMp3Ok
		myTTS.StopSpeak()
		Me.Close()
	End Sub

	Private Sub OnMp3Ok(ByVal s As String)
		msg = s
		RemoveHandler myTTS.OnConvertFinish, AddressOf OnMp3Ok
		' Runs the message and Close on the form's own thread.
		Me.Invoke(New EventHandler(AddressOf DoMp3OK))
	End Sub

	Private Sub DoMp3OK(ByVal sender As System.Object, ByVal e As System.EventArgs)
		' A Nothing message means success; any text is the error.
		If msg = Nothing Then
			MsgBox(FrResource.GetText("Config.Speech.Mp3Ok"), MsgBoxStyle.Information, "法语助手 ")
		Else
			MsgBox(FrResource.GetText("Config.Speech.Mp3Err") + vbCrLf + msg, MsgBoxStyle.Exclamation, "法语助手 ")
		End If
		Me.Close()
	End Sub

End Class
