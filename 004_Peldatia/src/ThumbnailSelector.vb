' The thumbnail picker: the word-image service's pictures for a word; a click saves the picture
' as the word's thumbnail (thumbs\<word> in the user's data folder).
Imports System.Web
Imports Peldatia.FrDataBase

''' <summary>
''' The caller reads the dialog result: OK after a picture was saved as the thumbnail, No after the
''' saved thumbnail was deleted, and Cancel from the cancel button.
''' </summary>
Public Class ThumbnailSelector
    Inherits Form

    ''' <summary>The id of the chosen picture (sent back to the service as a weight update).</summary>
    Public selectedImageId As String
    Private word As String
    Private WithEvents pics As New FlowLayoutPanel
    Private WithEvents btnClear As New Button
    Private WithEvents btnCancel As New Button

    Public Sub New(ByVal _word As String, ByVal libs As DicLibsWindows)
        word = _word
        Text = "选择图片 - " & word
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(420, 160)
        pics.Bounds = New Rectangle(8, 8, 404, 110)
        btnClear.Text = "不显示图片"
        btnClear.Bounds = New Rectangle(216, 126, 100, 26)
        btnCancel.Text = "取消"
        btnCancel.Bounds = New Rectangle(322, 126, 90, 26)
        btnCancel.DialogResult = DialogResult.Cancel
        CancelButton = btnCancel
        Controls.AddRange({pics, btnClear, btnCancel})
    End Sub

    ''' <summary>
    ''' The list and every picture are downloaded while the form loads. Any failure stops the loop,
    ''' keeps the pictures already added, and appends the message label after them.
    ''' </summary>
    Private Sub ThumbnailSelector_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim list = Newtonsoft.Json.Linq.JArray.Parse(DownloadWebDataString("http://api.wordimages.example/api/v2/dicts/image/list?word=" & HttpUtility.UrlEncode(word) & "&lang=fr"))
            For Each item In list
                Dim pb As New PictureBox With {.Size = New Size(120, 90), .SizeMode = PictureBoxSizeMode.Zoom, .Cursor = Cursors.Hand}
                ' Copying into a new Bitmap keeps the picture usable once the memory stream is
                ' disposed at the end of the Using block.
                Using wc As New Net.WebClient(), ms As New IO.MemoryStream(wc.DownloadData(CStr(item("url"))))
                    pb.Image = New Bitmap(Image.FromStream(ms))
                End Using
                ' The picture's id travels in Tag, so Picture_Click can hand it back through
                ' selectedImageId.
                pb.Tag = CStr(item("id"))
                AddHandler pb.Click, AddressOf Picture_Click
                pics.Controls.Add(pb)
            Next
        Catch ex As Exception
            pics.Controls.Add(New Label With {.Text = "无法连接图片服务器", .AutoSize = True})
        End Try
    End Sub

    Private Sub Picture_Click(sender As Object, e As EventArgs)
        Dim pb As PictureBox = CType(sender, PictureBox)
        Dim dir = IO.Path.Combine(FrDBConstants.myUserAppDataPath, "thumbs")
        IO.Directory.CreateDirectory(dir)
        ' File.Create replaces any earlier thumbnail for this word. The file name is the word
        ' itself, with no extension, although PNG data is written.
        Using fs As IO.Stream = IO.File.Create(IO.Path.Combine(dir, word))
            pb.Image.Save(fs, Imaging.ImageFormat.Png)
        End Using
        selectedImageId = CStr(pb.Tag)
        DialogResult = DialogResult.OK
    End Sub

    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        Dim f = IO.Path.Combine(FrDBConstants.myUserAppDataPath, "thumbs", word)
        ' The existence check lets clearing succeed when no thumbnail was ever saved.
        If IO.File.Exists(f) Then IO.File.Delete(f)
        DialogResult = DialogResult.No
    End Sub
End Class
