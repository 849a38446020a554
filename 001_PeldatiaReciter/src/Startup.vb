''' <summary>
''' Turns on visual styles before creating the Reciter form, then runs it until it closes.
''' </summary>
Module Startup
    <STAThread> Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New Reciter)
    End Sub
End Module
