Imports System.IO
Imports System.Threading
Imports Peldatia
Imports Peldatia.FrDataBase
Imports Xunit

' The tests share the user's libcfg.xml and Mono's one WinForms driver: run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The dictionary engine's jobs, called as FormMain and the library manager call them.</summary>
Public Class DictionaryTests
    ''' <summary>
    ''' The output folder is taken from the location of the assembly that holds DataOutput; the
    ''' CodeBase URI goes through LocalPath first.
    ''' </summary>
    Private Shared ReadOnly OutDir As String = Path.GetDirectoryName(New Uri(GetType(DataOutput).Assembly.CodeBase).LocalPath)

    ''' <summary>A first start: no saved library settings, no user-installed library.</summary>
    Private Shared Function FirstStart() As DicLibsWindows
        ' The path is set before anything is deleted, since myUserAppDataPath and the library
        ' files are found through it. With libcfg.xml and every .eudb removed, whatever settings
        ' file a test reads back afterwards is one that LoadLibs wrote.
        FrDBConstants.ApplicationPath = OutDir
        File.Delete(FrDBConstants.myUserAppDataPath & "\libcfg.xml")
        For Each f In Directory.GetFiles(FrDBConstants.myUserAppDataPath, "*.eudb")
            File.Delete(f)
        Next
        Return Restart()
    End Function

    ''' <summary>
    ''' Builds a new DicLibsWindows on the files already on disk, so what a test saved is read as it
    ''' would be at the next start.
    ''' </summary>
    Private Shared Function Restart() As DicLibsWindows
        Dim dl As New DicLibsWindows(Path.Combine(OutDir, "Peldatia.exe"), True)
        dl.LoadLibs()
        Return dl
    End Function

    <Fact> Public Sub LibrariesLoadAndConfigIsWritten()
        Dim dl = FirstStart()
        Assert.Equal("2026.12.1", dl.DatabaseVersion)
        ' Only the first six IDs are held to a fixed order; libraries 9 and 20001 only have to be
        ' present somewhere in the list.
        Assert.Equal({-1, -5, -4, -2, -3, -6}, dl.ExpOrderList.Take(6))
        Assert.Contains(9, dl.ExpOrderList)
        Assert.Contains(20001, dl.ExpOrderList)
        Dim cfg = File.ReadAllText(FrDBConstants.myUserAppDataPath & "\libcfg.xml")
        ' The written path may use a forward slash after the output folder, so that slash is
        ' turned into a backslash before the text is matched.
        Assert.Contains("<item libID=""9"" path=""" & OutDir & "\dic", cfg.Replace(OutDir & "/dic", OutDir & "\dic"))
    End Sub

    <Fact> Public Sub WordFoundExactlyAccentInsensitivelyAndMissGivesFollowing()
        Dim dl = FirstStart()
        Dim idx As DBIndex = Nothing
        ' The three calls that succeed find "été" exactly with False, then "élève" and "à" from
        ' plain capitals with True. The last call misses: it returns False, yet still sets idx to
        ' the following entry, "maison" for "livret".
        Assert.True(dl.GetDicIdx("été", False, idx, False))
        Assert.Equal("été", idx.Word)
        Assert.Equal(1, idx.LibID)
        ' idx is cleared before each lookup so that an assertion cannot pass on the previous
        ' result.
        idx = Nothing
        Assert.True(dl.GetDicIdx("Eleve", True, idx, False))
        Assert.Equal("élève", idx.Word)
        idx = Nothing
        Assert.True(dl.GetDicIdx("A", True, idx, False))
        Assert.Equal("à", idx.Word)
        idx = Nothing
        Assert.False(dl.GetDicIdx("livret", False, idx, False))
        Assert.Equal("maison", idx.Word)
    End Sub

    <Fact> Public Sub ExplanationPageHasEverySectionInTheUsersOrder()
        Dim dl = FirstStart()
        Dim idx As DBIndex = Nothing
        dl.GetDicIdx("parler", False, idx, False)
        ' A new, unset ManualResetEvent is passed to GetHTMLExplain.
        Dim page = dl.GetHTMLExplain(idx, New ManualResetEvent(False))
        Assert.Equal({"FC", "SPEC", "SYN", "FF", "FE", "ID9"}, dl.HTMLLayout.DicSectionIDs)
        Assert.Contains("[paʁle]", page)
        Dim names = {"法汉解释", "专业词汇", "近义词", "法法解释", "法英解释", "法语例句库"}
        ' Each section heading is found as the text between ">" and "<". Every index must exist
        ' (not -1) and the indexes must rise, so the page shows the sections in the layout's
        ' order.
        Dim pos = names.Select(Function(n) page.IndexOf(">" & n & "<")).ToList()
        Assert.DoesNotContain(-1, pos)
        Assert.Equal(pos.OrderBy(Function(p) p), pos)
    End Sub

    <Fact> Public Sub PhraseIsFoundAndExplained()
        Dim dl = FirstStart()
        Dim idx As DBIndex = Nothing
        Assert.True(dl.PhraseFetch.GetDicIdx("faire attention", False, idx))
        Assert.Contains("注意，当心", dl.GetPhraseExplain(idx))
        ' RecordId + 1 reads the next phrase record, so phrases are numbered in sorted order with
        ' "faire beau" right after "faire attention".
        Assert.Equal("faire beau", dl.PhraseFetch.GetDicIdx(idx.RecordId + 1).Word)
    End Sub

    <Fact> Public Sub WildcardSearchScansThePrefixRange()
        ' FormMain.RefreshDicList_Blur for "p*e": from the prefix's entry up to the next letter's.
        Dim main = FirstStart().MainDataBase
        Dim idx As DBIndex = Nothing
        ' The records found for "p" and "q" bound the scan, and q's own record is included. For
        ' example, IDs 100 and 140 give Range(100, 41), which is records 100 through 140. Each
        ' word in that range is then matched with Like against "p*e".
        main.GetDicIdx("p", False, idx)
        Dim first = idx.RecordId
        main.GetDicIdx("q", False, idx)
        Dim hits = Enumerable.Range(first, idx.RecordId - first + 1).Select(Function(i) main.GetDicIdx(i).Word).Where(Function(w) w Like "p*e").ToList()
        Assert.Equal({"pêche", "père", "prendre"}, hits)
    End Sub

    <Fact> Public Sub QuavefenInstalledThroughFrmAddDictThenDeleted()
        Dim dl = FirstStart()
        ' The package is read from the tests/data folder beside the output folder.
        Dim pkg = Path.Combine(OutDir, "..", "tests", "data", "proverbes.quavefen")
        Dim dlg As New frmAddDict(pkg, Path.Combine(OutDir, "Peldatia.exe"), dl)
        Dim clicked As Boolean
        ' A WinForms timer ticks on the UI thread inside the loop that ShowDialog runs, so it can
        ' answer the dialogs that the install opens.
        Dim t As New System.Windows.Forms.Timer With {.Interval = 300}
        ' Answers the message boxes with their first button (Yes / OK), then presses OK.
        AddHandler t.Tick, Sub()
                               ' OpenForms is copied first, because clicking or closing a form
                               ' changes the collection while it is being walked.
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                   If f IsNot dlg Then
                                       Dim b = f.Controls.OfType(Of Button).FirstOrDefault()
                                       ' A form with no button is closed. Return handles one other
                                       ' form per tick and leaves the next one for the following
                                       ' tick.
                                       If b IsNot Nothing Then b.PerformClick() Else f.Close()
                                       Return
                                   End If
                               Next
                               ' clicked limits the accept button to one press. BeginInvoke queues
                               ' the click so it runs after this tick has returned.
                               If dlg.Visible AndAlso Not clicked Then
                                   clicked = True
                                   dlg.BeginInvoke(New MethodInvoker(AddressOf DirectCast(dlg.AcceptButton, Button).PerformClick))
                               End If
                           End Sub
        t.Start()
        Assert.Equal(DialogResult.OK, dlg.ShowDialog())
        t.Stop()
        Assert.Contains(1001, dl.ExpOrderList)
        Dim idx As DBIndex = Nothing
        dl.GetDicIdx("chat", False, idx, False)
        ' The picture is deleted before the page is built, so finding it again afterwards shows
        ' that building the page wrote the library's picture.
        File.Delete(OutDir & "\dat\res\chat.png")
        Assert.Contains("La nuit, tous les chats sont gris", dl.GetHTMLExplain(idx, New ManualResetEvent(False)))
        Assert.True(File.Exists(OutDir & "\dat\res\chat.png"))
        ' Deleting the library must remove its file from the user folder and drop 1001 from the
        ' order that a restart reads.
        Assert.True(dl.DeleteLib(1001))
        Assert.False(File.Exists(FrDBConstants.myUserAppDataPath & "\1001.eudb"))
        Assert.DoesNotContain(1001, Restart().ExpOrderList)
    End Sub

    <Fact> Public Sub LibrariesReorderedAndHiddenStaySoAfterRestart()
        Dim dl = FirstStart()
        Dim expOrder As New List(Of DicInfo), mouseOrder As New List(Of DicInfo)
        ' Both lists are filled as the options page shows them. FE is moved to the front, and
        ' library 9 is hidden in both lists before ReGenDicLibCfg saves them.
        dl.BuildExpOrderList(expOrder, mouseOrder)
        Dim fe = expOrder.First(Function(d) d.LibID = DicLibsBase.MainDB.FE)
        expOrder.Remove(fe)
        expOrder.Insert(0, fe)
        expOrder.First(Function(d) d.LibID = 9).IsVisible = False
        mouseOrder.First(Function(d) d.LibID = 9).IsVisible = False
        dl.ReGenDicLibCfg(expOrder, mouseOrder)
        ' wanted copies the order that ReGenDicLibCfg produced, for comparison after each restart.
        Dim wanted = dl.ExpOrderList.ToList()

        ' Two rounds are run. After each restart the order and the hidden library must be kept,
        ' and saving the unchanged lists again must not alter them; the second restart checks
        ' that.
        For i = 1 To 2
            dl = Restart()
            Assert.Equal(wanted, dl.ExpOrderList)
            Assert.DoesNotContain(9, dl.MouseExpOrderList)
            dl.BuildExpOrderList(expOrder, mouseOrder)
            Assert.False(expOrder.First(Function(d) d.LibID = 9).IsVisible)
            dl.ReGenDicLibCfg(expOrder, mouseOrder) ' the options page closed again unchanged
        Next
    End Sub

    <Fact> Public Sub DeConjugaisonFormatsAGermanVerbLine()
        ' The constructor parses a single "#"-separated line whose conjugation rows are
        ' "@"-separated by person.
        Dim cg As New DeConjugaison("setzen#haben##1#setze@setzt@setzt@setzen@setzt@setzen#setzte@setztest@setzte@setzten@setztet@setzten#setze@setzest@setze@setzen@setzet@setzen#setzte@setztest@setzte@setzten@setztet@setzten#setz@setzen@setzt@setzen#setzend#gesetzt")
        ' The output adds reflexive pronouns, and each person ends in " <br />" and a tab,
        ' including the last person of the imperative.
        Assert.StartsWith("ich setze mich <br />" & vbTab & "du setzt dich", cg.Indikativ_Präsens)
        Assert.Contains("er/sie/es hat gesetzt", cg.Indikativ_Perfekt)
        Assert.Equal("setz dich <br />" & vbTab & " setzen wir uns <br />" & vbTab & " setzt euch <br />" & vbTab & " setzen Sie sich <br />" & vbTab, cg.Imperativ_Präsens)
    End Sub
End Class
