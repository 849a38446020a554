Imports Peldatia.FrDataBase

''' <summary>
''' The dictionary's fuzzy search ("模糊搜索"): the entries nearest to a word by edit distance;
''' and its full-text search.
''' </summary>
Public Class AdvSearch
    Private Const DefaultLimit As Integer = 20

    ''' <summary>
    ''' The entries of db whose accent-free key is at most about a third of the word's length
    ''' away from the word's (at least 1, at most 3 edits), nearest first; limit -1: 20.
    ''' </summary>
    Public Shared Function PerformDistanceSearch(ByVal word As String, ByVal db As DictionaryFetchBase, ByVal limit As Integer) As IEnumerable(Of DBIndex)
        If limit < 0 Then limit = DefaultLimit
        Dim key As String = IndexOprt.RemoveAccentForIdx(word.Trim)
        Dim maxDist As Integer = Math.Min(3, Math.Max(1, key.Length \ 3))
        Dim found As New List(Of KeyValuePair(Of Integer, DBIndex))
        For i As Integer = 1 To db.TotalRecordCount
            Dim rec As DBIndex = db.GetDicIdx(i)
            Dim d As Integer = Distance(key, IndexOprt.RemoveAccentForIdx(rec.Word))
            If d <= maxDist Then found.Add(New KeyValuePair(Of Integer, DBIndex)(d, rec))
        Next
        Return found.OrderBy(Function(f) f.Key).Take(limit).Select(Function(f) f.Value).ToList()
    End Function

    ''' <summary>
    ''' The full-text search ("全文检索"): the entries of db, in their order, whose explanation
    ''' (every section, as plain text) holds the text, case aside; limit -1: 20.
    ''' </summary>
    Public Shared Function PerformFullTextSearch(ByVal text As String, ByVal db As DictionaryFetchBase, ByVal limit As Integer) As IEnumerable(Of DBIndex)
        If limit < 0 Then limit = DefaultLimit
        text = text.Trim
        Dim found As New List(Of DBIndex)
        For i As Integer = 1 To db.TotalRecordCount
            If found.Count >= limit Then Exit For
            Dim rec As DBIndex = db.GetDicIdx(i)
            Dim d As DicData = db.Database.ReadData(rec)
            Dim exp As String = DicData.FilteHTML(String.Join(vbLf, d.Exp, d.ExpFC, d.ExpFF, d.ExpFE, d.ExpSyn, d.ExpSpec, d.ExpLJ), True)
            If exp.IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0 Then found.Add(rec)
        Next
        Return found
    End Function

    ''' <summary>
    ''' Levenshtein distance: the fewest insertions, deletions and substitutions from a to b.
    ''' </summary>
    Private Shared Function Distance(ByVal a As String, ByVal b As String) As Integer
        Dim prev(b.Length) As Integer, cur(b.Length) As Integer
        For j As Integer = 0 To b.Length
            prev(j) = j
        Next
        For i As Integer = 1 To a.Length
            cur(0) = i
            For j As Integer = 1 To b.Length
                cur(j) = Math.Min(Math.Min(prev(j) + 1, cur(j - 1) + 1), prev(j - 1) + If(a(i - 1) = b(j - 1), 0, 1))
            Next
            Dim t As Integer() = prev : prev = cur : cur = t
        Next
        Return prev(b.Length)
    End Function
End Class
