Imports System.Threading
Imports Browser
Imports Peldatia
Imports Peldatia.FrDataBase
Imports Peldatia.Html
Imports Xunit

''' <summary>The user's own data (CustomizeSQL), each test on a fresh store; the user's own store is put back afterwards.</summary>
Public Class UserDataTests
    Implements IDisposable
    ''' <summary>
    ''' The user's store in the roaming application data folder; CustomizeSQL works on this file, so
    ''' deleting it gives each test an empty store.
    ''' </summary>
    Private ReadOnly dbFile As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Selvafen", "Peldatia", "Customize.db")
    Private ReadOnly saved As Byte()

    Public Sub New()
        ' xUnit makes a new instance of the class for every test, so this constructor and Dispose
        ' wrap each test: the existing store is kept in memory and then removed.
        If IO.File.Exists(dbFile) Then saved = IO.File.ReadAllBytes(dbFile)
        IO.File.Delete(dbFile)
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' With no saved store the test's file is deleted; otherwise the user's bytes are written
        ' back over it.
        If saved Is Nothing Then IO.File.Delete(dbFile) Else IO.File.WriteAllBytes(dbFile, saved)
    End Sub

    ''' <summary>
    ''' Every entry built here is a dictionary item keyed by its word.
    ''' </summary>
    Private Shared Function Entry(ByVal word As String) As DBIndex
        Return New DBIndex(DBEnums.RecordItem_TYPE.DIC_Item, word)
    End Function
    Private Shared Function Words(ByVal l As List(Of CustomizeListItemSQL)) As String
        Return String.Join(" ", l.Select(Function(x) x.Word))
    End Function
    ''' <summary>
    ''' CreateControl gives the viewer its handle, at a fixed size, before the page is loaded,
    ''' without putting it on a form.
    ''' </summary>
    Private Shared Function View(ByVal html As String) As HtmlControl
        Dim h As New HtmlControl With {.Size = New Size(400, 300)}
        h.CreateControl()
        h.LoadHtml(html)
        Return h
    End Function
    ' Answers the dialogs a call opens (on the UI thread, while the dialog runs) and counts them.
    Private Shared Function Answering(ByVal call_ As Action, ByVal answer As Action(Of Form)) As Integer
        ' Every new form on each tick is answered, not a fixed sequence of steps, and the number
        ' of answers is returned; known is never updated, so a form still open on the next tick is
        ' answered and counted again, which is why answer closes it.
        Dim n = 0, known = Application.OpenForms.Cast(Of Form).ToList()
        Using t As New Windows.Forms.Timer With {.Interval = 300}
            AddHandler t.Tick, Sub()
                                   For Each f In Application.OpenForms.Cast(Of Form).Except(known).ToList()
                                       n += 1
                                       answer(f)
                                   Next
                               End Sub
            t.Start()
            ' call_ runs while the timer is live, and its dialogs are answered inside their modal
            ' loops; the Using disposes the timer once call_ returns.
            call_()
        End Using
        Return n
    End Function

    ''' <summary>
    ''' In Visual Basic a control declared WithEvents is a property, so a dialog's button is found
    ''' with GetProperty; a name with no such property makes GetValue fail on Nothing.
    ''' </summary>
    Private Shared Function Member(ByVal o As Object, ByVal name As String) As Object
        Return o.GetType().GetProperty(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(o)
    End Function

    <Fact> Public Sub StudyWordsReadBackSortedByTimeNameAndRating()
        Dim s As New CustomizeSQL
        For Each w In {"chat", "abeille", "zèbre"}
            Assert.True(s.AddStudyListItem(Entry(w), 1, s.CurrentDefaultStudyCategory))
            ' The short sleeps give each word its own add time, so sorting by time has a set
            ' order.
            Thread.Sleep(20)
        Next
        ' A word already in that category is not added a second time, and AddStudyListItem returns
        ' False.
        Assert.False(s.AddStudyListItem(Entry("chat"), 1, s.CurrentDefaultStudyCategory))
        ' An item given only a word and a rating still counts in the default category, as the
        ' count of 4 shows.
        s.AddStudyList(New CustomizeListItemSQL With {.Word = "maison", .Rating = 3})
        Assert.Equal(4, s.StudyListCount(s.CurrentDefaultStudyCategory))
        ' Sort 0 is newest first (maison was added last), sort 1 is by word, and sort 2 is highest
        ' rating first with ties by word, which puts maison, rated 3, ahead of the three rated 1.
        Assert.Equal("maison zèbre abeille chat", Words(s.GetSortedList(CustomizeSQL.CustomizeListType.StudyList, 0)))
        Assert.Equal("abeille chat maison zèbre", Words(s.GetSortedList(CustomizeSQL.CustomizeListType.StudyList, 1)))
        Assert.Equal("maison abeille chat zèbre", Words(s.GetSortedList(CustomizeSQL.CustomizeListType.StudyList, 2)))
        Dim first = s.GetSortedList(CustomizeSQL.CustomizeListType.StudyList, 0)(0)
        ' Rows read back carry their category, an index still marked LazyLoad, and the time they
        ' were added.
        Assert.True(first.CategoryTag.Contains(s.CurrentDefaultStudyCategory) AndAlso first.dbidx.LazyLoad AndAlso (Now - first.ItemAddtime).TotalMinutes < 1)
    End Sub

    <Fact> Public Sub ListRowsResolvedToTheirEntriesWhenSelected()
        ' The output folder is taken from the assembly's location; the dictionaries and the
        ' conjugation file cg.bin are loaded from there.
        Dim outDir = IO.Path.GetDirectoryName(New Uri(GetType(CustomizeSQL).Assembly.CodeBase).LocalPath), exe = IO.Path.Combine(outDir, "Peldatia.exe")
        FrDBConstants.ApplicationPath = outDir
        Dim dl As New DicLibsWindows(exe, True), cg As New ConjugaisonFetchPC(outDir & "\dic\cg.bin", exe)
        dl.LoadLibs()
        Dim verb = cg.FindCG("venir")
        verb.WhichCg = 3
        Dim s As New CustomizeSQL
        s.AddStudyListItem(Entry("été"), 1, 1)
        s.AddStudyListItem(verb, 0, 1)
        Dim rows = s.GetSortedList(CustomizeSQL.CustomizeListType.StudyList, 1).Select(Function(x) x.dbidx).ToList()
        ' GetRealDbIdx fills a lazy row in place from the dictionaries or the conjugation table.
        ' Afterwards LazyLoad is False and RecordId is positive. The dictionary entry reports
        ' library 1, and the verb keeps the conjugation number 3 it was stored with.
        CustomizeSQL.GetRealDbIdx(rows(0), dl, cg)
        CustomizeSQL.GetRealDbIdx(rows(1), dl, cg)
        Assert.Equal("été 1 False|venir 3 False", String.Join("|", rows.Select(Function(r) r.Word & " " & If(r.IsCg, r.WhichCg, r.LibID) & " " & r.LazyLoad)))
        Assert.True(rows(0).RecordId > 0 AndAlso rows(1).RecordId > 0)
    End Sub

    <Fact> Public Sub RatingChangedIsStoredAndShown()
        Dim s As New CustomizeSQL, h = View("<p>chat</p><a href=""cmd://studyflag1"">x</a><a href=""cmd://studyflag2"">x</a><a href=""cmd://studyflag3"">x</a>")
        ' (An entry not yet in a list would be added with a tray balloon; Mono keeps that balloon as an open form.)
        s.AddStudyListItem(Entry("chat"), 1, 1)
        Using tray As New NotifyIcon
            ' Rating 3 and then 2: the later rating replaces the earlier one, both in the store
            ' and on the page, giving two filled stars and one empty one.
            s.UpdateStudyListRating(Entry("chat"), 3, h, tray)
            s.UpdateStudyListRating(Entry("chat"), 2, h, tray)
            h.SelectAll()
            Assert.Equal("chat" & vbLf & "★★☆", h.SelectedText.Trim())
            ' Rating an entry that is in no list with 0 adds nothing: category 1 still holds one
            ' item.
            s.UpdateStudyListRating(Entry("chien"), 0, h, tray)
        End Using
        Assert.Equal(2, s.SqlGetStudyListItemRating(Entry("chat")))
        Assert.Equal(1, s.StudyListCount(1))
        s.SqlDeleteStudyListItem(Entry("chat"))
        ' After the item is deleted its rating reads 0, the same as for an entry never stored.
        Assert.Equal(0, s.SqlGetStudyListItemRating(Entry("chat")))
    End Sub

    <Fact> Public Sub RatingAddsToTheDefaultListOnlyAnEntryInNoList()
        Dim s As New CustomizeSQL, h = View("<a href=""cmd://studyflag1"">x</a>")
        ' maison goes into a new category, animaux, and not into the default list, 1.
        s.AddStudyListItem(Entry("maison"), 1, s.AddStudyCategory("animaux"))
        Using tray As New NotifyIcon
            s.UpdateStudyListRating(Entry("maison"), 3, h, tray)
            s.UpdateStudyListRating(Entry("chat"), 2, h, tray)
        End Using
        ' Only chat, which was in no list, lands in category 1; maison keeps its own category and
        ' only takes rating 3.
        Assert.Equal("chat", Words(s.GetSortedList(CustomizeSQL.CustomizeListType.StudyList, 1).Where(Function(x) x.CategoryTag.Contains(1)).ToList()))
        Assert.Equal(3, s.SqlGetStudyListItemRating(Entry("maison")))
    End Sub

    <Fact> Public Sub NoteAndHighlightShownAgainOnReturnToTheEntry()
        Dim page = "<p>le chat noir</p><div id=""elCustomNoteChild""></div>"
        Dim s As New CustomizeSQL, h = View(page), idx = Entry("chat")
        ' AddNote opens a dialog with a single text box; the answer types a two-line note and
        ' presses OK through the private btnOK.
        Answering(Sub() s.AddNote(idx), Sub(f)
                                             f.Controls.OfType(Of TextBox).Single().Text = "mon chat" & Environment.NewLine & "gris"
                                             CType(Member(f, "btnOK"), Button).PerformClick()
                                         End Sub)
        ' The viewer's first child control is the PageView showing the text; selecting "chat"
        ' there is what HighLightSelection marks.
        Dim e = CType(h.Controls(0), PageView)
        e.SelectRange(e.PageText.IndexOf("chat"), 4)
        ' HighLightSelection returns the highlight as a text, which AddHighLight stores with the
        ' entry.
        s.AddHighLight(idx, h.HighLightSelection("Yellow"))
        ' An entry with a note or highlight shows up in today's list.
        Assert.Equal("chat", Words(s.GetSortedList(CustomizeSQL.CustomizeListType.TodayList, 0)))
        ' Reloading the page drops the note and highlight from the view, and ShowAnno has to bring
        ' both back; the note typed with Environment.NewLine reads back with a line feed.
        h.LoadHtml(page)
        s.ShowAnno(idx, h)
        Assert.Equal("mon chat" & vbLf & "gris", h.GetInnerText("elCustomNoteChild"))
        e.SelectRange(0, 0)
        Assert.Equal("Yellow|0|chat", h.HighLightSelection("Yellow"))
        ' RemoveAnnoHighlight returns True when it removed a highlight, after which the page
        ' reports none.
        Assert.True(s.RemoveAnnoHighlight(idx, h))
        Assert.Equal("", h.HighLightSelection("Yellow"))
        ' Removing the annotation item leaves today's list empty.
        s.RemoveAnnoListItem(idx)
        Assert.Empty(s.GetSortedList(CustomizeSQL.CustomizeListType.TodayList, 0))
    End Sub

    <Fact> Public Sub HistorySteppedBackAndForwardAfterRestart()
        Dim s As New CustomizeSQL
        s.AddHistory(New DBIndex(DBEnums.RecordItem_TYPE.Phrase_Item, "chat"))
        ' Adding the same phrase twice in a row leaves one chat in the history, which is read back
        ' newest first.
        s.AddHistory(New DBIndex(DBEnums.RecordItem_TYPE.Phrase_Item, "chat"))
        s.AddHistory(New DBIndex(CType(3, DBEnums.RecordItem_TYPE), "aller"))
        s.AddHistory(Entry("maison"))
        ' SaveLists writes the history to the store, and a new CustomizeSQL reads it back as after
        ' a restart.
        s.SaveLists(Nothing)
        s = New CustomizeSQL
        Assert.Equal("maison aller chat", Words(s.HisList))
        ' currentHisIdx is an index into HisList; stepping it forward and back lands on rows whose
        ' stored record type is checked, chat coming back as a dictionary item and aller as type
        ' 3.
        s.currentHisIdx += 2
        Assert.Equal(DBEnums.RecordItem_TYPE.DIC_Item, s.HisList(s.currentHisIdx).dbidx.RecordType)
        s.currentHisIdx -= 1
        Assert.Equal(3, CInt(s.HisList(s.currentHisIdx).dbidx.RecordType))
        Dim c As New Configuration
        s.GenerateStartupList(c)
        Assert.Equal("<a href=""dic://maison"">maison</a><br><a href=""cga://aller"">aller</a><br><a href=""dic://chat"">chat</a>", c.System_Startup_HisList)
    End Sub

    <Fact> Public Sub BackedUpChangedAndRestored()
        ' GetTempFileName creates an empty file, which PerformBackup then overwrites.
        Dim s As New CustomizeSQL, bak = IO.Path.GetTempFileName()
        s.AddStudyListItem(Entry("chat"), 1, 1)
        s.AddHistory(Entry("chat"))
        s.TimeLeft = 45
        Assert.True(s.PerformBackup(bak))
        s.AddStudyListItem(Entry("chien"), 1, 1)
        s.AddHistory(Entry("chien"))
        ' These changes come after the backup: the restore undoes the list and history changes,
        ' but TimeLeft stays at 30 rather than the backed-up 45.
        s.TimeLeft = 30
        s.PerformRestore(bak)
        Assert.Equal("chat", Words(s.GetSortedList(CustomizeSQL.CustomizeListType.StudyList, 0)))
        Assert.Equal("chat", Words(s.HisList))
        Assert.Equal(30, s.TimeLeft)
        IO.File.WriteAllText(bak, "pas une sauvegarde")
        ' Restoring from a file that is not a backup throws and leaves the store as it was, with
        ' one item in category 1.
        Assert.ThrowsAny(Of Exception)(Sub() s.PerformRestore(bak))
        Assert.Equal(1, s.StudyListCount(1))
    End Sub

    <Fact> Public Sub CategoriesAddedRenamedRemoved()
        Dim s As New CustomizeSQL
        Dim id = s.AddStudyCategory("verbes")
        ' The default list has id 1; AddStudyCategory returns the id of each new category.
        s.RenameStudyCategory(id, "verbes du 1er groupe")
        s.AddStudyListItem(Entry("aimer"), 1, id)
        s.AddStudyListItem(Entry("chat"), 1, id)
        s.AddStudyListItem(Entry("chat"), 1, 1)
        ' The default category's name comes first, followed by the renamed one.
        Assert.Equal("我的生词本|verbes du 1er groupe", String.Join("|", s.StudyCategory.Select(Function(c) c.Name)))
        ' Removing a category marks it with Tombstone instead of deleting it, makes the remaining
        ' category the default, and empties its own list; chat, also filed under the other
        ' category, stays there.
        s.RemoveStudyCategory(1)
        Assert.True(s.StudyCategory.Single(Function(c) c.CategoryId = 1).Tombstone)
        Assert.Equal(id, s.CurrentDefaultStudyCategory)
        Assert.Equal(0, s.StudyListCount(1))
        Assert.Equal("aimer chat", Words(s.GetSortedList(CustomizeSQL.CustomizeListType.StudyList, 1)))
        ' Removing the last category leaves no study items.
        s.RemoveStudyCategory(id)
        Assert.Empty(s.GetSortedList(CustomizeSQL.CustomizeListType.StudyList, 1))
    End Sub

    <Fact> Public Sub ListsSyncedThroughTheAccountToAnotherStore()
        ' A random account name keeps runs from sharing server data; the account is created
        ' through NewAccount.aspx, found next to the sync root.
        Dim user = "u" & Guid.NewGuid().ToString("N").Substring(0, 8)
        SystemCtrl.DownloadWebDataString(SyncManager.SyncRoot.Replace("sync/", "NewAccount.aspx?user=" & user & "&pass=pw"))
        Dim c As New Configuration, s As New CustomizeSQL, result As String = Nothing, done As New AutoResetEvent(False)
        s.AddStudyListItem(Entry("chat"), 1, s.AddStudyCategory("animaux"))
        s.AddHighLight(Entry("chat"), "Yellow|0|chat")
        Dim m As New SyncManager(s, c)
        ' In this single-line If, both statements after Else belong to the failure branch, so on
        ' success done is set only later by SyncCompleted.
        AddHandler m.LoginCompleted, Sub(ok, err) If ok Then m.DoSync() Else result = "login " & err : done.Set()
        AddHandler m.SyncCompleted, Sub(ok, err)
                                        ' result is ok followed by the error text, so "True" alone
                                        ' means success with an empty error.
                                        result = ok & err
                                        done.Set()
                                    End Sub
        m.DoLogin(user, "pw")
        Assert.True(done.WaitOne(20000))
        Assert.Equal("True", result)
        ' Deleting the store file makes s2 start empty, so all it shows after its sync came from
        ' the account; the same Configuration is reused, and m2 syncs without logging in.
        IO.File.Delete(dbFile)
        Dim s2 As New CustomizeSQL, m2 As New SyncManager(s2, c)
        AddHandler m2.SyncCompleted, Sub(ok, err)
                                         result = ok & err
                                         done.Set()
                                     End Sub
        m2.DoSync()
        Assert.True(done.WaitOne(20000))
        Assert.Equal("True", result)
        Assert.Equal("chat", Words(s2.GetSortedList(CustomizeSQL.CustomizeListType.StudyList, 0)))
        ' The category name comes down with the item and is found through the item's first
        ' category id.
        Assert.Equal("animaux", s2.StudyCategory.Single(Function(x) x.CategoryId = s2.GetSortedList(CustomizeSQL.CustomizeListType.StudyList, 0)(0).CategoryTag(0)).Name)
        ' The highlight made chat a today item, and that list arrives through the sync as well.
        Assert.Equal("chat", Words(s2.GetSortedList(CustomizeSQL.CustomizeListType.TodayList, 0)))
    End Sub

    <Fact> Public Sub UnregisteredUserIsRefusedRestoreAndSync()
        ' A user name is set but no sync token, and the token has to stay empty afterwards.
        Dim s As New CustomizeSQL, c As New Configuration With {.Sync_UserName = "quelqu'un"}, bak = IO.Path.GetTempFileName()
        s.PerformBackup(bak)
        s.AddStudyListItem(Entry("chat"), 1, 1)
        Dim closed As Integer, result As DialogResult
        Using b As New frmBackup(s, c, False), f As New frmSync(s, c, False)
            closed = Answering(Sub()
                                   ' The click handlers are invoked directly by reflection with no
                                   ' sender; each has to open one refusal dialog, which the answer
                                   ' closes, hence the count of 2.
                                   GetType(frmBackup).GetMethod("btnRestore_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(b, {Nothing, EventArgs.Empty})
                                   GetType(frmSync).GetMethod("btnStart_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {Nothing, EventArgs.Empty})
                               End Sub, Sub(x) x.Close())
            result = b.DialogResult
        End Using
        Assert.Equal(2, closed)
        ' The backup form must not end with Retry, and the item added after the backup is still
        ' there, so no restore took place.
        Assert.NotEqual(DialogResult.Retry, result)
        Assert.Equal(1, s.StudyListCount(1))
        Assert.Equal("", c.Sync_Token)
    End Sub
End Class
