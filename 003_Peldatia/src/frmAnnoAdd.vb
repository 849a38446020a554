Public Class frmAnnoAdd
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Unchanged text leaves the result without OK.
        If myAnnoText = TextBox1.Text Then
        Else
            DialogResult = Windows.Forms.DialogResult.OK
            ' CRLF is replaced before a bare LF so each line break becomes one <br>, e.g. "a b",
            ' CRLF, "c" gives "a&nbsp;b<br>c". The constructor reverses this.
            myAnnoText = _
            TextBox1.Text.Replace(Environment.NewLine, "<br>").Replace(ControlChars.Lf, "<br>").Replace(" ", "&nbsp;")
        End If
        Close()
    End Sub
    Public myAnnoText As String
    Dim changed As Boolean
    Dim Word As String
    Public Sub New(ByVal AnnoText As String, ByVal CurrentWord As String)
        InitializeComponent()
        If Not AnnoText Is Nothing Then
            TextBox1.Text = AnnoText.Replace("<br>", Environment.NewLine).Replace("&nbsp;", " ")
            TextBox1.SelectionStart = 0
            TextBox1.SelectionLength = 0
        End If
        ' The note as shown, so btnOK_Click can tell an edit, a clearing included.
        myAnnoText = TextBox1.Text
        ' In VB an empty string equals Nothing, so an empty word also hides the report button.
        If CurrentWord = Nothing Then
            Button1.Visible = False
        Else
            Word = CurrentWord
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If SystemCtrl.SendWebReport("用户修正信息:" & vbCrLf & Word & _
            vbCrLf & TextBox1.Text, "wordfix") Then MsgBox(FrResource.GetText("frmAddAnno.Msg"), MsgBoxStyle.Information, "法语助手 ")
    End Sub

    Private Sub TextBox1_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.GotFocus
        SystemCtrl.FixIME(MyBase.Handle.ToInt32)
    End Sub
End Class
