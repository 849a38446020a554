''' <summary>
''' Keeps the Configuration passed to the constructor, then builds the form's controls.
''' </summary>
Public Class optReg
    Private Config As Configuration
    Public Sub New(ByVal _config As Configuration)
        Config = _config
        InitializeComponent()
    End Sub
End Class
