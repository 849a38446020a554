Imports Peldatia.FrDataBase

Partial Public Class CustomizeSQL
    ''' <summary>Completes a list row's index (word and kind only) from the dictionaries or the conjugation table.</summary>
    Public Shared Sub GetRealDbIdx(ByRef idx As DBIndex, ByVal libs As DicLibsWindows, ByVal cg As ConjugaisonFetchPC)
        Dim found As DBIndex = Nothing
        If idx.RecordType = DBEnums.RecordItem_TYPE.CUSTOMDIC_Item Then
            ' An own word is explained from the store, not from a dictionary.
        ElseIf idx.IsCg Then
            found = cg.FindCG(idx.Word)
            If found IsNot Nothing Then found.WhichCg = idx.WhichCg
        ElseIf Not libs.GetDicIdx(idx.Word, False, found, False) Then
            found = Nothing
        End If
        If found IsNot Nothing Then idx = found
        idx.LazyLoad = False
    End Sub
End Class
