''' <summary>
''' Turns on visual styles, then runs FormSpeechMain as the program's window until it closes.
''' </summary>
Module Startup
    <STAThread> Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New FormSpeechMain)
    End Sub
End Module
