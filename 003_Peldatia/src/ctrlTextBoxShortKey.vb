''' <summary>
''' A box that records the key combination pressed in it (KeyData) and shows it as text such as
''' "Ctrl + Alt + M". Backspace or Delete alone clears it. LabelTXT is the caption above the box;
''' an empty caption hides it.
''' </summary>
Public Class ctrlTextBoxShortKey
    Inherits UserControl

    Private WithEvents tbKey As New TextBox
    Private lbCaption As New Label
    Private mKeyData As Keys

    Public Sub New()
        tbKey.ReadOnly = True
        tbKey.BackColor = SystemColors.Window
        tbKey.Dock = DockStyle.Top
        lbCaption.Dock = DockStyle.Top
        lbCaption.Visible = False
        Controls.Add(tbKey)
        Controls.Add(lbCaption)
    End Sub

    Public Property KeyData As Keys
        Get
            Return mKeyData
        End Get
        Set(ByVal value As Keys)
            mKeyData = value
            tbKey.Text = If(value = Keys.None, "", ProcessText(value.ToString()))
        End Set
    End Property

    Public Property LabelTXT As String
        Get
            Return lbCaption.Text
        End Get
        Set(ByVal value As String)
            lbCaption.Text = value
            lbCaption.Visible = Not String.IsNullOrEmpty(value)
        End Set
    End Property

    ''' <summary>Turns a Keys.ToString() text such as "D1, Control" into "Ctrl + 1".</summary>
    Public Shared Function ProcessText(ByVal keysText As String) As String
        Dim parts = keysText.Split(","c).Select(Function(p) p.Trim()).ToList()
        Dim shown As New List(Of String)
        If parts.Contains("Control") Then shown.Add("Ctrl")
        If parts.Contains("Shift") Then shown.Add("Shift")
        If parts.Contains("Alt") Then shown.Add("Alt")
        For Each p In parts
            Select Case p
                Case "Control", "Shift", "Alt", "None", ""
                Case Else
                    ' D0..D9 are the digit keys of the main keyboard.
                    shown.Add(If(p.Length = 2 AndAlso p(0) = "D"c AndAlso Char.IsDigit(p(1)), p.Substring(1), p))
            End Select
        Next
        Return String.Join(" + ", shown)
    End Function

    Private Sub tbKey_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles tbKey.KeyDown
        e.SuppressKeyPress = True
        Select Case e.KeyCode
            Case Keys.ControlKey, Keys.ShiftKey, Keys.Menu
                ' Only modifiers so far: show them and wait for the key.
                tbKey.Text = ProcessText(e.Modifiers.ToString())
            Case Keys.Back, Keys.Delete
                If e.Modifiers = Keys.None Then KeyData = Keys.None Else KeyData = e.KeyData
            Case Else
                KeyData = e.KeyData
        End Select
    End Sub

    Private Sub tbKey_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles tbKey.Leave
        ' A combination left unfinished shows the recorded one again.
        KeyData = mKeyData
    End Sub
End Class
