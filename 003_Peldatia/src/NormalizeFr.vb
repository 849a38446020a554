''' <summary>
''' A base-form candidate of an inflected French word: Word is the lower-case form to look up,
''' Ifo names the inflection that was removed (shown after " - " in the word list).
''' </summary>
Public Class NormalizeItem
    Public Word As String
    Public Ifo As String

    Public Sub New(ByVal _word As String, ByVal _ifo As String)
        Word = _word
        Ifo = _ifo
    End Sub
End Class

''' <summary>
''' French de-inflection: strips plural, feminine and verb endings and returns every candidate
''' base form. The caller keeps only the candidates that are dictionary words.
''' </summary>
Public Class NormalizeFr
    ' ending>replacement>note; the longer endings of one kind come first.
    Private Shared ReadOnly PluralRules As String() = {
        "aux>al>复数", "eaux>eau>复数", "eux>eu>复数", "oux>ou>复数", "s>>复数"}
    Private Shared ReadOnly FeminineRules As String() = {
        "euse>eur>阴性", "euse>eux>阴性", "rice>eur>阴性", "ive>if>阴性", "enne>en>阴性",
        "onne>on>阴性", "elle>el>阴性", "ette>et>阴性", "ère>er>阴性", "se>x>阴性", "e>>阴性"}
    Private Shared ReadOnly VerbRules As String() = {
        "ées>er>过去分词", "és>er>过去分词", "ée>er>过去分词", "é>er>过去分词",
        "ies>ir>过去分词", "ie>ir>过去分词", "i>ir>过去分词", "u>re>过去分词", "ue>re>过去分词",
        "issant>ir>现在分词", "ant>er>现在分词",
        "issaient>ir>动词变位", "issions>ir>动词变位", "issiez>ir>动词变位", "issais>ir>动词变位",
        "issait>ir>动词变位", "issons>ir>动词变位", "issez>ir>动词变位", "issent>ir>动词变位",
        "isse>ir>动词变位", "is>ir>动词变位", "it>ir>动词变位", "îmes>ir>动词变位", "îtes>ir>动词变位",
        "irent>ir>动词变位",
        "aient>er>动词变位", "ions>er>动词变位", "iez>er>动词变位", "ais>er>动词变位", "ait>er>动词变位",
        "èrent>er>动词变位", "âmes>er>动词变位", "âtes>er>动词变位", "asse>er>动词变位",
        "ons>er>动词变位", "ez>er>动词变位", "ent>er>动词变位", "es>er>动词变位", "e>er>动词变位",
        "ai>er>动词变位", "as>er>动词变位", "a>er>动词变位"}
    ' Future and conditional endings follow the whole infinitive (-re verbs lose their e).
    Private Shared ReadOnly FutureEndings As String() = {"aient", "ions", "iez", "ais", "ait", "ons", "ont", "ez", "ai", "as", "a"}

    Public Shared Function RemoveWordEnd(ByVal word As String) As List(Of NormalizeItem)
        Dim result As New List(Of NormalizeItem)
        If String.IsNullOrEmpty(word) Then Return result
        word = word.Trim.ToLower

        ' Plural first, then the feminine of both the word and its singular.
        Dim singulars As New List(Of NormalizeItem)
        singulars.Add(New NormalizeItem(word, Nothing))
        ApplyRules(word, PluralRules, Nothing, singulars)
        For Each s As NormalizeItem In singulars
            If s.Ifo IsNot Nothing Then Add(result, s.Word, s.Ifo)
            ApplyRules(s.Word, FeminineRules, If(s.Ifo Is Nothing, Nothing, "阴性复数"), result)
        Next

        ApplyRules(word, VerbRules, Nothing, result)
        For Each e As String In FutureEndings
            If word.Length > e.Length + 2 AndAlso word.EndsWith(e) Then
                Dim stem As String = word.Substring(0, word.Length - e.Length)
                If stem.EndsWith("r") Then
                    Add(result, stem, "将来时/条件式")
                    Add(result, stem & "e", "将来时/条件式")
                End If
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Adds, for each rule whose ending the word has, the word with that ending replaced. A stem
    ''' must keep at least two letters. ifo, when given, replaces the rule's own note.
    ''' </summary>
    Private Shared Sub ApplyRules(ByVal word As String, ByVal rules As String(), ByVal ifo As String, ByVal result As List(Of NormalizeItem))
        For Each r As String In rules
            Dim p As String() = r.Split(">"c)
            If word.Length >= p(0).Length + 2 AndAlso word.EndsWith(p(0)) Then
                Add(result, word.Substring(0, word.Length - p(0).Length) & p(1), If(ifo, p(2)))
            End If
        Next
    End Sub

    Private Shared Sub Add(ByVal result As List(Of NormalizeItem), ByVal word As String, ByVal ifo As String)
        For Each n As NormalizeItem In result
            If n.Word = word Then Return
        Next
        result.Add(New NormalizeItem(word, ifo))
    End Sub
End Class
