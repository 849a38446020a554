''' <summary>
''' Edits the screen-key settings of a shared Configuration object: the Load handler copies its
''' values into the controls, and UnloadMe writes the control values back into the same object.
''' Changes reach Config only when UnloadMe is called.
''' </summary>
Public Class optScreenKey
    Private Config As Configuration

    Public Sub New(ByVal _config As Configuration)
        MyBase.New()
        InitializeComponent()
        Config = _config
    End Sub

    Private Sub optScreenKey_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        With Config
            ' Opacity is stored as a fraction and shown as a percentage, so 0.85 becomes 85.
            Me.TrackBarOpacity.Value = CInt(.ScreenKey_Opacity * 100)
            Me.TextBox1.Text = .Screenkey_ShortCutStr1
            Me.TextBox2.Text = .Screenkey_ShortCutStr2
            Me.TextBox3.Text = .Screenkey_ShortCutStr3
            Me.TextBox4.Text = .Screenkey_ShortCutStr4
            Me.tbIntellinput.KeyData = .ShortCut_IntelliInputOnOFF
            ' Only value 1 selects gbSpace; any other value leaves the radio buttons as the
            ' designer set them.
            If .Screenkey_InputType = 1 Then
                Me.gbSpace.Checked = True
            End If
        End With
    End Sub
    Public Sub UnloadMe()
        With Config
            .ScreenKey_Opacity = Me.TrackBarOpacity.Value / 100
            .Screenkey_ShortCutStr1 = Me.TextBox1.Text
            .Screenkey_ShortCutStr2 = Me.TextBox2.Text
            .Screenkey_ShortCutStr3 = Me.TextBox3.Text
            .Screenkey_ShortCutStr4 = Me.TextBox4.Text
            .ShortCut_IntelliInputOnOFF = Me.tbIntellinput.KeyData
            ' If neither option is checked, Screenkey_InputType keeps its old value; if both are,
            ' space wins because it is tested last.
            If Me.gbEnter.Checked = True Then
                .Screenkey_InputType = 0
            End If
            If Me.gbSpace.Checked = True Then
                .Screenkey_InputType = 1
            End If
        End With
    End Sub
End Class
