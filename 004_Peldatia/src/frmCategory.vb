''' <summary>
''' Manages the study lists (categories): add, rename and remove. A removed category stays in the
''' store as a tombstone, so sync removes it elsewhere too; the last one left cannot be removed.
''' </summary>
Public Class frmCategory
    Inherits System.Windows.Forms.Form

    Private mCustomize As CustomizeSQL
    Friend WithEvents lbCategories As New ListBox With {.FormattingEnabled = True, .Location = New Point(8, 8), .Size = New Size(220, 180)}
    Friend WithEvents tbName As New TextBox With {.Location = New Point(8, 196), .Size = New Size(220, 22)}
    Friend WithEvents btnAdd As New Button With {.Text = "添加", .Location = New Point(236, 8), .Size = New Size(90, 24)}
    Friend WithEvents btnRename As New Button With {.Text = "重命名", .Location = New Point(236, 38), .Size = New Size(90, 24)}
    Friend WithEvents btnRemove As New Button With {.Text = "删除", .Location = New Point(236, 68), .Size = New Size(90, 24)}
    Friend WithEvents btnClose As New Button With {.Text = FrResource.GetText("BtnOk"), .Location = New Point(236, 194), .Size = New Size(90, 24), .DialogResult = DialogResult.OK}

    Public Sub New(ByVal customize As CustomizeSQL)
        mCustomize = customize
        Text = FrResource.GetText("FrmMain.btnManageCat")
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(334, 226)
        Controls.AddRange({lbCategories, tbName, btnAdd, btnRename, btnRemove, btnClose})
        ' Enter closes the dialog with OK even while the caret is in tbName, so a typed name is
        ' only stored after Add or Rename is clicked.
        AcceptButton = btnClose
        FillList()
    End Sub

    Private Sub FillList()
        ' Tombstoned categories stay in the store but are filtered out here, so the list and
        ' Items.Count show only live ones. Binding a new list moves the selection, which is why
        ' the handlers below pick the wanted item again after each refill.
        lbCategories.DataSource = mCustomize.StudyCategory.Where(Function(c) Not c.Tombstone).ToList()
    End Sub

    Private ReadOnly Property Selected As StudyCategoryItemSQL
        Get
            Return CType(lbCategories.SelectedItem, StudyCategoryItemSQL)
        End Get
    End Property

    ''' <summary>
    ''' The list is bound to StudyCategoryItemSQL objects with no DisplayMember, so this handler
    ''' supplies the shown text. The Format event only fires because FormattingEnabled is set on the
    ''' list.
    ''' </summary>
    Private Sub lbCategories_Format(ByVal sender As Object, ByVal e As ListControlConvertEventArgs) Handles lbCategories.Format
        e.Value = CType(e.ListItem, StudyCategoryItemSQL).Name
    End Sub

    Private Sub lbCategories_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lbCategories.SelectedIndexChanged
        ' Copies the chosen name into tbName, so Rename starts from the current name and Add can
        ' build on it.
        If Selected IsNot Nothing Then tbName.Text = Selected.Name
    End Sub

    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAdd.Click
        If tbName.Text.Trim() = "" Then Exit Sub
        Dim id As Long = mCustomize.AddStudyCategory(tbName.Text.Trim())
        FillList()
        ' Reselects the new category by the id AddStudyCategory returned. First needs that id to
        ' be among the non-tombstoned items, or it throws.
        lbCategories.SelectedItem = CType(lbCategories.DataSource, List(Of StudyCategoryItemSQL)).First(Function(c) c.CategoryId = id)
    End Sub

    Private Sub btnRename_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRename.Click
        If Selected Is Nothing OrElse tbName.Text.Trim() = "" Then Exit Sub
        ' Keeps the position, because FillList replaces the data source and would otherwise leave
        ' a different row selected.
        Dim i As Integer = lbCategories.SelectedIndex
        mCustomize.RenameStudyCategory(Selected.CategoryId, tbName.Text.Trim())
        FillList()
        lbCategories.SelectedIndex = i
    End Sub

    Private Sub btnRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRemove.Click
        ' Items.Count counts only live categories, so at least one always remains.
        If Selected Is Nothing OrElse lbCategories.Items.Count < 2 Then Exit Sub
        If MsgBox("删除生词本「" & Selected.Name & "」及其中的单词？", MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, "法语助手 ") <> MsgBoxResult.Ok Then Exit Sub
        mCustomize.RemoveStudyCategory(Selected.CategoryId)
        FillList()
    End Sub
End Class
