Imports Peldatia.FrDataBase

''' <summary>
''' The reciter's settings: the dictionary (cbFile, the strip's DicList), the range of its words,
''' the order, the scroll method, speaking and speed. The caller sets and reads the controls.
''' </summary>
Public Class Recite_Setting
    Sub New()
        InitializeComponent()
        cbFile.Items.AddRange(ctrlScrollWord.DicList().ToArray())
        cbFile.SelectedIndex = 0
    End Sub

    ''' <summary>A dictionary picked, and the one shown when the dialog opens, fills the word lists with its words and shows its info; the words already chosen stay when it has them.</summary>
    Private Sub cbFile_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cbFile.SelectedIndexChanged, Me.Load
        If cbFile.SelectedIndex < 0 Then Return
        Dim f As DictionaryFetchBase = ctrlScrollWord.GetFetch(CType(cbFile.SelectedItem, DicListClass))
        Dim words = Enumerable.Range(1, f.TotalRecordCount).Select(Function(i) CObj(f.GetDicIdx(i).Word)).ToArray()
        lbInfo.Text = String.Format(FrResource.GetText("Reciter.Setting.Info"), f.Database.Header.DICT_DESCRIPTION, words.Length)
        For Each cb As ComboBox In {cbBeginWord, cbEndWord}
            Dim w As String = cb.Text
            cb.Items.Clear()
            cb.Items.AddRange(words)
            cb.SelectedIndex = cb.FindStringExact(w)
            cb.Text = w
        Next
    End Sub

    ''' <summary>A word typed into a range box selects it in its list, as picking it there does: the caller compares the range with SelectedItem.</summary>
    Private Sub Recite_Setting_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        For Each cb As ComboBox In {cbBeginWord, cbEndWord}
            If cb.FindStringExact(cb.Text) >= 0 Then cb.SelectedIndex = cb.FindStringExact(cb.Text)
        Next
    End Sub
End Class
