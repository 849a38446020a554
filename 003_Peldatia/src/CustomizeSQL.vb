Imports System.IO
Imports Mono.Data.Sqlite
Imports Peldatia.FrDataBase
Imports Peldatia.Html

''' <summary>
''' The store of the user's own data: history, study lists with their categories, notes and
''' highlights, own words, the trial counter's second copy and the sync time. It is one SQLite
''' file, Customize.db, in the user's data folder. An entry is keyed by its word and its kind
''' (0 = conjugation, 1 = other). Study items, categories, notes and own words carry the time of
''' their last change (ModTime, FILETIME UTC) and are removed as tombstones, so sync can merge them.
''' History is kept in HisList (index 0 = newest) and written to the file by SaveLists.
''' </summary>
Partial Public Class CustomizeSQL
    ''' <summary>TodayList is the annotation list (notes, highlights), FavoriteList the own words.</summary>
    Public Enum CustomizeListType
        HistoryList
        StudyList
        TodayList
        FavoriteList
    End Enum

    Private Const MaxHistory As Integer = 500
    Private Const Schema As String =
        "CREATE TABLE IF NOT EXISTS Meta(Name TEXT PRIMARY KEY, Value TEXT);" &
        "CREATE TABLE IF NOT EXISTS History(Pos INTEGER PRIMARY KEY, Word TEXT, RecordType INTEGER, AddTime INTEGER);" &
        "CREATE TABLE IF NOT EXISTS Category(CategoryId INTEGER PRIMARY KEY, Name TEXT, Tombstone INTEGER, ModTime INTEGER);" &
        "CREATE TABLE IF NOT EXISTS StudyList(Word TEXT, Kind INTEGER, RecordType INTEGER, Rating INTEGER, AddTime INTEGER, Categories TEXT, Tombstone INTEGER, ModTime INTEGER, PRIMARY KEY(Word, Kind));" &
        "CREATE TABLE IF NOT EXISTS Anno(Word TEXT, Kind INTEGER, RecordType INTEGER, Note TEXT, HighLight TEXT, Tombstone INTEGER, ModTime INTEGER, PRIMARY KEY(Word, Kind));" &
        "CREATE TABLE IF NOT EXISTS CusWord(Word TEXT PRIMARY KEY, Exp TEXT, Tombstone INTEGER, ModTime INTEGER);"

    Public HisList As New List(Of CustomizeListItemSQL)
    Public currentHisIdx As Integer
    Public NeedRefreshAnno As Boolean
    Private ReadOnly dbPath As String
    Private conn As SqliteConnection

    Public Sub New()
        Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Selvafen", "Peldatia")
        Directory.CreateDirectory(folder)
        dbPath = Path.Combine(folder, "Customize.db")
        Open()
    End Sub

    Private Sub Open()
        conn = New SqliteConnection("Data Source=" & dbPath & ";Version=3")
        conn.Open()
        Exec(Schema)
        ' The first study list; an empty category list would leave the list views empty.
        If CLng(Scalar("SELECT COUNT(*) FROM Category")) = 0 Then
            Exec("INSERT INTO Category VALUES(1, @p0, 0, @p1)", "我的生词本", Stamp())
        End If
        HisList.Clear()
        Using r = Reader("SELECT Word, RecordType, AddTime FROM History ORDER BY Pos")
            While r.Read()
                HisList.Add(NewItem(r.GetString(0), r.GetInt32(1), r.GetInt64(2)))
            End While
        End Using
        currentHisIdx = 0
    End Sub

#Region "SQL"
    Private Function Command(ByVal sql As String, ByVal args As Object()) As SqliteCommand
        Dim c As New SqliteCommand(sql, conn)
        For i = 0 To args.Length - 1
            c.Parameters.AddWithValue("@p" & i, If(args(i), DBNull.Value))
        Next
        Return c
    End Function
    Private Sub Exec(ByVal sql As String, ByVal ParamArray args As Object())
        Using c = Command(sql, args)
            c.ExecuteNonQuery()
        End Using
    End Sub
    Private Function Scalar(ByVal sql As String, ByVal ParamArray args As Object()) As Object
        Using c = Command(sql, args)
            Dim o = c.ExecuteScalar()
            Return If(TypeOf o Is DBNull, Nothing, o)
        End Using
    End Function
    Private Function Reader(ByVal sql As String, ByVal ParamArray args As Object()) As SqliteDataReader
        Using c = Command(sql, args)
            Return c.ExecuteReader()
        End Using
    End Function
    Friend Shared Function Stamp() As Long
        Return Date.UtcNow.ToFileTimeUtc()
    End Function
    Private Shared Function Kind(ByVal idx As DBIndex) As Integer
        Return If(idx.IsCg, 0, 1)
    End Function
    Private Function GetMeta(ByVal name As String, ByVal def As Long) As Long
        Dim v = Scalar("SELECT Value FROM Meta WHERE Name=@p0", name)
        Return If(v Is Nothing, def, CLng(v))
    End Function
    Private Sub SetMeta(ByVal name As String, ByVal value As Long)
        Exec("INSERT OR REPLACE INTO Meta VALUES(@p0, @p1)", name, value.ToString())
    End Sub
    ''' <summary>A list row whose index holds only the word and kind; GetRealDbIdx completes it.</summary>
    Private Shared Function NewItem(ByVal word As String, ByVal recordType As Integer, ByVal addTime As Long) As CustomizeListItemSQL
        Dim itm As New CustomizeListItemSQL
        itm.Word = word
        itm.dbidx = New DBIndex With {.Word = word, .Idx = IndexOprt.RemoveAccentForIdx(word), .RecordType = recordType, .LazyLoad = True}
        itm.ItemAddtime = Date.FromFileTimeUtc(addTime).ToLocalTime()
        Return itm
    End Function
#End Region

    ''' <summary>The trial counter's second copy (820710 = registered).</summary>
    Public Property TimeLeft As Integer
        Get
            Return CInt(GetMeta("TimeLeft", 51))
        End Get
        Set(ByVal value As Integer)
            SetMeta("TimeLeft", value)
        End Set
    End Property

    ''' <summary>When the lists were last synced (FILETIME UTC).</summary>
    Public Property Sync_LastSyncTime As Long
        Get
            Return GetMeta("Sync_LastSyncTime", 125911296000000000L)
        End Get
        Set(ByVal value As Long)
            SetMeta("Sync_LastSyncTime", value)
        End Set
    End Property

#Region "History"
    ''' <summary>Puts the entry at the head of the history; dictionary entries are kept as -9999, conjugations with their tense.</summary>
    Public Sub AddHistory(ByVal idx As DBIndex)
        If idx Is Nothing OrElse String.IsNullOrEmpty(idx.Word) Then Exit Sub
        Dim rt As Integer = If(idx.IsCg, CInt(idx.RecordType), CInt(DBEnums.RecordItem_TYPE.DIC_Item))
        currentHisIdx = 0
        If HisList.Count > 0 AndAlso HisList(0).Word = idx.Word AndAlso HisList(0).dbidx.RecordType = rt Then Exit Sub
        HisList.Insert(0, NewItem(idx.Word, rt, Stamp()))
        If HisList.Count > MaxHistory Then HisList.RemoveAt(MaxHistory)
    End Sub

    ''' <summary>Writes the history to the file; everything else is written as it changes.</summary>
    Public Sub SaveLists(ByVal config As Configuration)
        Using t = conn.BeginTransaction()
            Exec("DELETE FROM History")
            For i = 0 To HisList.Count - 1
                Exec("INSERT INTO History VALUES(@p0, @p1, @p2, @p3)", i, HisList(i).Word, CInt(HisList(i).dbidx.RecordType), HisList(i).ItemAddtime.ToUniversalTime().ToFileTimeUtc())
            Next
            t.Commit()
        End Using
    End Sub

    ''' <summary>The welcome page's lists: the latest ten history words and study words, as links.</summary>
    Public Sub GenerateStartupList(ByVal config As Configuration)
        config.System_Startup_HisList = Links(HisList.Select(Function(x) x.dbidx).Distinct(New SameEntry()).Take(10))
        config.System_Startup_StudyList = Links(GetSortedList(CustomizeListType.StudyList, 0).Take(10).Select(Function(x) x.dbidx))
    End Sub
    Private Shared Function Links(ByVal items As IEnumerable(Of DBIndex)) As String
        Return String.Join("<br>", items.Select(Function(x) "<a href=""" & If(x.IsCg, "cga://", "dic://") & Web.HttpUtility.UrlEncode(x.Word) & """>" & Web.HttpUtility.HtmlEncode(x.Word) & "</a>"))
    End Function
    Private Class SameEntry
        Implements IEqualityComparer(Of DBIndex)
        Public Overloads Function Equals(ByVal x As DBIndex, ByVal y As DBIndex) As Boolean Implements IEqualityComparer(Of DBIndex).Equals
            Return x.Word = y.Word AndAlso x.IsCg = y.IsCg
        End Function
        Public Overloads Function GetHashCode(ByVal x As DBIndex) As Integer Implements IEqualityComparer(Of DBIndex).GetHashCode
            Return x.Word.GetHashCode()
        End Function
    End Class
#End Region

#Region "Study lists"
    ''' <summary>Every category, the removed ones (Tombstone) too.</summary>
    Public ReadOnly Property StudyCategory As List(Of StudyCategoryItemSQL)
        Get
            Dim l As New List(Of StudyCategoryItemSQL)
            Using r = Reader("SELECT CategoryId, Name, Tombstone FROM Category ORDER BY CategoryId")
                While r.Read()
                    l.Add(New StudyCategoryItemSQL With {.CategoryId = r.GetInt64(0), .Name = r.GetString(1), .Tombstone = r.GetInt32(2) <> 0})
                End While
            End Using
            Return l
        End Get
    End Property

    ''' <summary>The first category not removed.</summary>
    Public ReadOnly Property CurrentDefaultStudyCategory As Long
        Get
            Return CLng(If(Scalar("SELECT MIN(CategoryId) FROM Category WHERE Tombstone=0"), 1L))
        End Get
    End Property

    Public Function AddStudyCategory(ByVal name As String) As Long
        Dim id As Long = Math.Max(Stamp(), CLng(Scalar("SELECT MAX(CategoryId) FROM Category")) + 1)
        Exec("INSERT INTO Category VALUES(@p0, @p1, 0, @p2)", id, name, Stamp())
        Return id
    End Function

    Public Sub RenameStudyCategory(ByVal id As Long, ByVal name As String)
        Exec("UPDATE Category SET Name=@p1, ModTime=@p2 WHERE CategoryId=@p0", id, name, Stamp())
    End Sub

    ''' <summary>Marks the category removed and takes its words out of it; a word left in no category is removed too.</summary>
    Public Sub RemoveStudyCategory(ByVal id As Long)
        Using t = conn.BeginTransaction()
            Exec("UPDATE Category SET Tombstone=1, ModTime=@p1 WHERE CategoryId=@p0", id, Stamp())
            Exec("UPDATE StudyList SET Categories=REPLACE(Categories, @p0, ','), ModTime=@p1 WHERE INSTR(Categories, @p0) > 0", "," & id & ",", Stamp())
            Exec("UPDATE StudyList SET Tombstone=1 WHERE Categories=','")
            t.Commit()
        End Using
    End Sub

    ''' <summary>Adds the entry to the category; False when it is already there.</summary>
    Public Function AddStudyListItem(ByVal idx As DBIndex, ByVal itemType As Integer, ByVal category As Long) As Boolean
        Dim tag As String = "," & category & ","
        Dim cats As String = Nothing, dead As Boolean = True
        Using r = Reader("SELECT Categories, Tombstone FROM StudyList WHERE Word=@p0 AND Kind=@p1", idx.Word, itemType)
            If r.Read() Then
                cats = r.GetString(0)
                dead = r.GetInt32(1) <> 0
            End If
        End Using
        If Not dead AndAlso cats.Contains(tag) Then Return False
        If cats Is Nothing OrElse dead Then
            Exec("INSERT OR REPLACE INTO StudyList VALUES(@p0, @p1, @p2, 1, @p3, @p4, 0, @p3)", idx.Word, itemType, CInt(idx.RecordType), Stamp(), tag)
        Else
            Exec("UPDATE StudyList SET Categories=@p2, ModTime=@p3 WHERE Word=@p0 AND Kind=@p1", idx.Word, itemType, cats & tag.Substring(1), Stamp())
        End If
        Return True
    End Function

    ''' <summary>Adds a word (from the reciter's saved list) to the default category with its rating.</summary>
    Public Sub AddStudyList(ByVal item As CustomizeListItemSQL)
        Dim idx As DBIndex = If(item.dbidx, New DBIndex(DBEnums.RecordItem_TYPE.DIC_Item, item.Word))
        If AddStudyListItem(idx, Kind(idx), CurrentDefaultStudyCategory) Then
            Exec("UPDATE StudyList SET Rating=@p2 WHERE Word=@p0 AND Kind=@p1", idx.Word, Kind(idx), item.Rating)
        End If
    End Sub

    Public Function StudyListCount(ByVal category As Long) As Integer
        Return CInt(Scalar("SELECT COUNT(*) FROM StudyList WHERE Tombstone=0 AND INSTR(Categories, @p0) > 0", "," & category & ","))
    End Function

    ''' <summary>The entry's rating (0..5), 0 when it is in no study list.</summary>
    Public Function SqlGetStudyListItemRating(ByVal idx As DBIndex) As Integer
        If idx Is Nothing Then Return 0
        Return CInt(If(Scalar("SELECT Rating FROM StudyList WHERE Word=@p0 AND Kind=@p1 AND Tombstone=0", idx.Word, Kind(idx)), 0))
    End Function

    ''' <summary>Sets the entry's rating and shows it; an entry in no study list is first added to the default one.</summary>
    Public Sub UpdateStudyListRating(ByVal idx As DBIndex, ByVal rating As Integer, ByVal view As HtmlControl, ByVal tray As NotifyIcon)
        If idx Is Nothing Then Exit Sub
        Dim cat As Long = CurrentDefaultStudyCategory
        If rating > 0 AndAlso Scalar("SELECT Word FROM StudyList WHERE Word=@p0 AND Kind=@p1 AND Tombstone=0", idx.Word, Kind(idx)) Is Nothing AndAlso AddStudyListItem(idx, Kind(idx), cat) Then
            ShowNoActivate(Sub() tray.ShowBalloonTip(5000, FrResource.GetText("FrmMain.Ballon.StudyTitle"), String.Format(FrResource.GetText("FrmMain.Ballon.Study"), idx.Word, StudyListCount(cat)), ToolTipIcon.Info))
        End If
        Exec("UPDATE StudyList SET Rating=@p2, ModTime=@p3 WHERE Word=@p0 AND Kind=@p1", idx.Word, Kind(idx), rating, Stamp())
        view.SetStudyRating(SqlGetStudyListItemRating(idx))
    End Sub

    Public Sub SqlDeleteStudyListItem(ByVal idx As DBIndex)
        Exec("UPDATE StudyList SET Tombstone=1, ModTime=@p2 WHERE Word=@p0 AND Kind=@p1", idx.Word, Kind(idx), Stamp())
    End Sub

    ''' <summary>A list: sort 0 = newest first, 1 = by name, 2 = by rating, highest first.</summary>
    Public Function GetSortedList(ByVal t As CustomizeListType, ByVal sortType As Integer) As List(Of CustomizeListItemSQL)
        Dim l As New List(Of CustomizeListItemSQL)
        Dim sql As String = Nothing
        Select Case t
            Case CustomizeListType.HistoryList
                ' Each entry once, at its latest visit.
                l.AddRange(HisList.GroupBy(Function(x) x.Word & vbTab & x.dbidx.IsCg).Select(Function(g) g.First()))
            Case CustomizeListType.StudyList
                sql = "SELECT Word, RecordType, AddTime, Rating, Categories FROM StudyList WHERE Tombstone=0"
            Case CustomizeListType.TodayList
                sql = "SELECT Word, RecordType, ModTime, 0, '' FROM Anno WHERE Tombstone=0"
            Case CustomizeListType.FavoriteList
                sql = "SELECT Word, " & CInt(DBEnums.RecordItem_TYPE.CUSTOMDIC_Item) & ", ModTime, 0, '' FROM CusWord WHERE Tombstone=0"
        End Select
        If sql IsNot Nothing Then
            Using r = Reader(sql)
                While r.Read()
                    Dim itm = NewItem(r.GetString(0), r.GetInt32(1), r.GetInt64(2))
                    itm.Rating = r.GetInt32(3)
                    itm.CategoryTag.AddRange(r.GetString(4).Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) CLng(s)))
                    l.Add(itm)
                End While
            End Using
        End If
        Select Case sortType
            Case 0
                Return l.OrderByDescending(Function(x) x.ItemAddtime).ToList()
            Case 1
                l.Sort(Function(x, y) IndexOprt.MyCompare(x.Word, y.Word))
            Case 2
                Return l.OrderByDescending(Function(x) x.Rating).ThenBy(Function(x) x.Word, StringComparer.CurrentCultureIgnoreCase).ToList()
        End Select
        Return l
    End Function
#End Region

#Region "Notes and highlights"
    Private Function GetAnno(ByVal idx As DBIndex, ByVal column As String) As String
        Return CStr(Scalar("SELECT " & column & " FROM Anno WHERE Word=@p0 AND Kind=@p1 AND Tombstone=0", idx.Word, Kind(idx)))
    End Function
    Private Sub SetAnno(ByVal idx As DBIndex, ByVal column As String, ByVal value As String)
        Exec("INSERT OR IGNORE INTO Anno VALUES(@p0, @p1, @p2, NULL, NULL, 0, 0)", idx.Word, Kind(idx), CInt(idx.RecordType))
        Exec("UPDATE Anno SET " & column & "=@p2, ModTime=@p3 WHERE Word=@p0 AND Kind=@p1", idx.Word, Kind(idx), If(value = "", Nothing, value), Stamp())
        ' An entry with neither note nor highlight leaves the annotation list.
        Exec("UPDATE Anno SET Tombstone=(Note IS NULL AND HighLight IS NULL) WHERE Word=@p0 AND Kind=@p1", idx.Word, Kind(idx))
    End Sub

    ''' <summary>Keeps the page's highlights, as HtmlControl.HighLightSelection gives them all at once.</summary>
    Public Sub AddHighLight(ByVal idx As DBIndex, ByVal html As String)
        If idx Is Nothing Then Exit Sub
        SetAnno(idx, "HighLight", html)
    End Sub

    ''' <summary>Clears the entry's highlights on the page and in the store; False when it had none.</summary>
    Public Function RemoveAnnoHighlight(ByVal idx As DBIndex, ByVal view As HtmlControl) As Boolean
        If idx Is Nothing Then Return False
        view.ShowHighLights(Nothing)
        If String.IsNullOrEmpty(GetAnno(idx, "HighLight")) Then Return False
        SetAnno(idx, "HighLight", Nothing)
        Return True
    End Function

    ''' <summary>Edits the entry's note in frmAnnoAdd.</summary>
    Public Sub AddNote(ByVal idx As DBIndex)
        Using f As New frmAnnoAdd(GetAnno(idx, "Note"), idx.Word)
            If f.ShowDialog() = DialogResult.OK Then SetAnno(idx, "Note", f.myAnnoText)
        End Using
    End Sub

    ''' <summary>Shows the entry's note in the page's element elCustomNoteChild and puts its highlights back.</summary>
    Public Sub ShowAnno(ByVal idx As DBIndex, ByVal view As HtmlControl)
        If idx Is Nothing Then Exit Sub
        view.SetInnerHTML("elCustomNoteChild", If(GetAnno(idx, "Note"), ""))
        view.ShowHighLights(GetAnno(idx, "HighLight"))
    End Sub

    Public Sub RemoveAnnoListItem(ByVal idx As DBIndex)
        Exec("UPDATE Anno SET Note=NULL, HighLight=NULL, Tombstone=1, ModTime=@p2 WHERE Word=@p0 AND Kind=@p1", idx.Word, Kind(idx), Stamp())
    End Sub
#End Region

#Region "Own words"
    ''' <summary>The own words that sort between the search text and the last word of the list; Nothing when none.</summary>
    Public Function GetCusWordList(ByVal search As String, ByVal lastWord As String) As List(Of String)
        Dim l As New List(Of String)
        Using r = Reader("SELECT Word FROM CusWord WHERE Tombstone=0")
            While r.Read()
                Dim w = r.GetString(0)
                If IndexOprt.MyCompare(w, search) >= 0 AndAlso IndexOprt.MyCompare(w, lastWord) <= 0 Then l.Add(w)
            End While
        End Using
        Return If(l.Count = 0, Nothing, l)
    End Function

    Public Function GetCusWordExp(ByVal word As String) As String
        Return CStr(Scalar("SELECT Exp FROM CusWord WHERE Word=@p0 AND Tombstone=0", word))
    End Function

    Public Sub RemoveCuswordItem(ByVal word As String)
        Exec("UPDATE CusWord SET Tombstone=1, ModTime=@p1 WHERE Word=@p0", word, Stamp())
    End Sub
#End Region

#Region "Backup"
    ''' <summary>Copies the whole store (history included) into one file.</summary>
    Public Function PerformBackup(ByVal path As String) As Boolean
        SaveLists(Nothing)
        File.Copy(dbPath, path, True)
        Return True
    End Function

    ''' <summary>Replaces the store with a backup made by PerformBackup; the trial counter stays as it is.</summary>
    Public Sub PerformRestore(ByVal path As String)
        Dim t As Integer = TimeLeft
        ' Opening the backup first checks that it is a store.
        Using c As New SqliteConnection("Data Source=" & path & ";Version=3;Read Only=True")
            c.Open()
            Using cmd As New SqliteCommand("SELECT COUNT(*) FROM StudyList, Meta LIMIT 1", c)
                cmd.ExecuteScalar()
            End Using
        End Using
        conn.Dispose()
        SqliteConnection.ClearAllPools()
        File.Copy(path, dbPath, True)
        Open()
        TimeLeft = t
    End Sub
#End Region

#Region "Sync"
    ''' <summary>
    ''' The synced data as text, one row a line, fields separated by tabs and escaped:
    ''' S word kind recordtype rating addtime categories tombstone modtime (study item),
    ''' C id name tombstone modtime (category), A word kind recordtype note highlight tombstone modtime,
    ''' W word exp tombstone modtime (own word).
    ''' </summary>
    Friend Function ExportSync() As String
        Dim sb As New Text.StringBuilder
        For Each q In {"SELECT 'S', * FROM StudyList", "SELECT 'C', * FROM Category", "SELECT 'A', * FROM Anno", "SELECT 'W', * FROM CusWord"}
            Using r = Reader(q)
                While r.Read()
                    For i = 0 To r.FieldCount - 1
                        If i > 0 Then sb.Append(vbTab)
                        sb.Append(Uri.EscapeDataString(If(r.IsDBNull(i), "", Convert.ToString(r.GetValue(i), Globalization.CultureInfo.InvariantCulture))))
                    Next
                    sb.Append(vbLf)
                End While
            End Using
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Merges rows from ExportSync: a row replaces the local one when it changed later.</summary>
    Friend Sub ImportSync(ByVal data As String)
        Using t = conn.BeginTransaction()
            For Each line In data.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim f As Object() = line.Split(vbTab(0)).Select(Function(s) CObj(Uri.UnescapeDataString(s))).ToArray()
                Dim table As String, keys As String
                Select Case CStr(f(0))
                    Case "S" : table = "StudyList" : keys = "Word=@p1 AND Kind=@p2"
                    Case "C" : table = "Category" : keys = "CategoryId=@p1"
                    Case "A" : table = "Anno" : keys = "Word=@p1 AND Kind=@p2"
                    Case "W" : table = "CusWord" : keys = "Word=@p1"
                    Case Else : Continue For
                End Select
                For i = 1 To f.Length - 1
                    If CStr(f(i)) = "" Then f(i) = Nothing
                Next
                Dim local = Scalar("SELECT ModTime FROM " & table & " WHERE " & keys, f)
                If local IsNot Nothing AndAlso CLng(local) >= CLng(f(f.Length - 1)) Then Continue For
                Dim values = String.Join(",", Enumerable.Range(1, f.Length - 1).Select(Function(i) "@p" & i))
                Exec("INSERT OR REPLACE INTO " & table & " VALUES(" & values & ")", f)
            Next
            t.Commit()
        End Using
    End Sub
#End Region
End Class

''' <summary>A row of a history, study, annotation or own-word list.</summary>
Public Class CustomizeListItemSQL
    Public Word As String
    Public dbidx As DBIndex
    Public Rating As Integer
    Public ItemAddtime As Date
    Public CategoryTag As New List(Of Long)
    Public Tombstone As Boolean
End Class

''' <summary>A study list (category) of the user's.</summary>
Public Class StudyCategoryItemSQL
    Public CategoryId As Long
    Public Name As String
    Public Tombstone As Boolean
End Class

''' <summary>The older list row, still named by the main window's delete handler.</summary>
Public Class CustomizeListItem
    Public IsItemDeleted As Boolean
End Class
