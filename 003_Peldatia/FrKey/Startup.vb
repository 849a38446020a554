''' <summary>
''' Turns on visual styles, then runs FrmFrkey as the program's window until it closes.
''' </summary>
Module Startup
    <STAThread> Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New FrmFrkey)
    End Sub
End Module
