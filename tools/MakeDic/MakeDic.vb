Imports System.IO
Imports Peldatia.FrDataBase

''' <summary>
''' MakeDic source.txt output: writes a dictionary file in the format DataOutput (or, for
''' type=4, IntellisenseDataOutput) reads. The source starts with key=value lines (id, type,
''' product, version, dictversion, name, desc, cat, meta, fields, res=name:file) up to a blank
''' line; then one record a line, its fields (named by "fields") separated by "|".
''' </summary>
Module MakeDic
    ''' <summary>
    ''' Every record is a nine-slot array in this order, and a name listed in the "fields" header is
    ''' placed into the slot at its position here; slot 0, Word, is the sort and index key.
    ''' </summary>
    Private ReadOnly AllFields As String() = {"Word", "ExpPhonitic", "Exp", "ExpFC", "ExpFF", "ExpFE", "ExpSyn", "ExpSpec", "ExpLJ"}

    ''' <summary>
    ''' Wraps IndexOprt.MyCompare so that OrderBy sorts words with the same comparison that the
    ''' index check and the prefix table use.
    ''' </summary>
    Private Class ByMyCompare
        Implements IComparer(Of String)
        Public Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare
            Return IndexOprt.MyCompare(x, y)
        End Function
    End Class

    Sub Main(args As String())
        Dim lines As String() = File.ReadAllLines(args(0))
        Dim head As New Dictionary(Of String, String)
        Dim res As New List(Of String())
        Dim i As Integer = 0
        ' The header ends at the first empty line; a repeated key overwrites the earlier value,
        ' while every "res" line is kept as a name and file pair.
        While lines(i) <> ""
            ' The split limit of 2 lets a value contain further "=" characters.
            Dim kv As String() = lines(i).Split({"="c}, 2)
            If kv(0) = "res" Then res.Add(kv(1).Split({":"c}, 2)) Else head(kv(0)) = kv(1)
            i += 1
        End While
        Dim fields As String() = head("fields").Split(","c)
        Dim recs As New List(Of String())
        ' Skip(i + 1) steps past the blank line that closes the header.
        For Each l As String In lines.Skip(i + 1)
            If l.Trim() = "" OrElse l.StartsWith("#") Then Continue For
            Dim parts As String() = l.Split("|"c)
            Dim rec As String() = Enumerable.Repeat("", 9).ToArray()
            ' Only min(fields, parts) columns are filled, so extra parts are dropped and a short
            ' line leaves its remaining slots empty.
            For f As Integer = 0 To Math.Min(fields.Length, parts.Length) - 1
                rec(Array.IndexOf(AllFields, fields(f))) = parts(f).Trim()
            Next
            recs.Add(rec)
        Next

        Using w As New BinaryWriter(File.Create(args(1)))
            w.Write(FrDBConstants.DIC_LoaderVersion)
            ' An intellisense dictionary gets only the loader version and then the WriteIntelli
            ' layout, with none of the header or tables below.
            If head("type") = CStr(DBEnums.DICTYPES.Intell) Then
                WriteIntelli(w, recs)
                Return
            End If
            recs = recs.OrderBy(Function(r) r(0), New ByMyCompare()).ToList()
            Dim idxs As List(Of String) = recs.Select(Function(r) IndexOprt.RemoveAccentForIdx(r(0))).ToList()
            For k As Integer = 1 To idxs.Count - 1
                ' The accent-stripped keys must stay in order as well, since the prefix table
                ' searches them; if stripping accents swaps two neighbours, the build fails here.
                If IndexOprt.MyCompare(idxs(k - 1), idxs(k)) > 0 Then Throw New Exception("Idx order breaks at " & recs(k)(0))
            Next

            ' Record strings and resource bytes are buffered first, so every offset counts from
            ' the start of the data block written last.
            Dim data As New MemoryStream()
            Dim dw As New BinaryWriter(data)
            Dim offsets As New List(Of Integer)
            For Each rec As String() In recs
                offsets.Add(CInt(data.Position))
                For Each s As String In rec
                    dw.Write(s)
                Next
            Next
            ' Resources are sorted by lower-cased name, and that lower-cased name is also what
            ' gets written.
            res = res.OrderBy(Function(r) r(0).ToLower(), StringComparer.CurrentCulture).ToList()
            Dim resPos As New List(Of Integer())
            For Each r As String() In res
                Dim bytes As Byte() = File.ReadAllBytes(Path.Combine(Path.GetDirectoryName(args(0)), r(1)))
                resPos.Add({CInt(data.Position), bytes.Length})
                dw.Write(bytes)
            Next

            w.Write(CInt(head("id")))
            w.Write(CInt(head("type")))
            w.Write(CInt(head("product")))
            w.Write(CInt(DBEnums.DIC_CARAS.NoENC_NOCompress_USER))
            w.Write(CUInt(head("version")))
            For Each k As String In {"dictversion", "name", "desc", "cat", "meta"}
                ' A missing optional key is written as an empty string.
                w.Write(If(head.ContainsKey(k), head(k), ""))
            Next
            w.Write(recs.Count)
            For k As Integer = 0 To recs.Count - 1
                w.Write(recs(k)(0))
                w.Write(offsets(k))
            Next
            ' Slots 0-25 are a-z, and slots 26-701 are aa-zz (26 gives "a" & "a", 701 gives "z" &
            ' "z"); each stores the one-based position of the first key not below the prefix, so
            ' for keys {"abc","b"} slot "a" gets 1, with recs.Count used when none qualifies and
            ' for the final slot 702.
            For s As Integer = 0 To 702
                Dim prefix As String = If(s < 26, ChrW(97 + s), ChrW(96 + s \ 26) & ChrW(97 + s Mod 26))
                Dim first As Integer = idxs.FindIndex(Function(x) IndexOprt.MyCompare(x, prefix) >= 0) + 1
                w.Write(If(first = 0 OrElse s = 702, recs.Count, first))
            Next
            w.Write(res.Count)
            For k As Integer = 0 To res.Count - 1
                w.Write(res(k)(0).ToLower())
                w.Write(resPos(k)(0))
                w.Write(resPos(k)(1))
            Next
            w.Write(data.ToArray())
        End Using
    End Sub

    ''' <summary>Records are Word|Rate; a slot lists the nine best-rated words under its prefix.</summary>
    Private Sub WriteIntelli(w As BinaryWriter, recs As List(Of String()))
        ' Culture 2052 is Chinese (PRC); the records are sorted in place by their accent-stripped
        ' words under that culture's comparison.
        Dim zh As Globalization.CompareInfo = Globalization.CompareInfo.GetCompareInfo(2052)
        recs.Sort(Function(a, b) zh.Compare(IndexOprt.RemoveAccentForIdx(a(0)), IndexOprt.RemoveAccentForIdx(b(0))))
        w.Write(CInt(DBEnums.DICTYPES.Intell))
        ' The slots use the same a-z then aa-zz scheme but number 702, without a final slot; each
        ' holds up to nine words, highest number in slot 2 first, joined by "@".
        For s As Integer = 0 To 701
            Dim prefix As String = If(s < 26, ChrW(97 + s), ChrW(96 + s \ 26) & ChrW(97 + s Mod 26))
            w.Write(String.Join("@", recs.Where(Function(r) IndexOprt.RemoveAccentForIdx(r(0)).StartsWith(prefix)) _
                .OrderByDescending(Function(r) CInt(r(2))).Take(9).Select(Function(r) r(0))))
        Next
        ' The full sorted list then follows, each word with its number from slot 2.
        w.Write(recs.Count)
        For Each r As String() In recs
            w.Write(r(0))
            w.Write(CInt(r(2)))
        Next
    End Sub
End Module
