Imports System.IO
Imports Peldatia
Imports Peldatia.FrDataBase
Imports Xunit

''' <summary>Base forms, fuzzy search, conjugation and reference pages, called as FormMain calls them.</summary>
Public Class ConjugationTests
    ''' <summary>
    ''' CodeBase is a URI, so it goes through Uri.LocalPath before GetDirectoryName gives the folder
    ''' of the assembly that holds ConjugaisonFetchPC.
    ''' </summary>
    Private Shared ReadOnly OutDir As String = Path.GetDirectoryName(New Uri(GetType(ConjugaisonFetchPC).Assembly.CodeBase).LocalPath)

    ''' <summary>
    ''' Sets the application path and initializes resources before building and loading a fresh
    ''' DicLibsWindows, so each test gets its own loaded libraries.
    ''' </summary>
    Private Shared Function Dic() As DicLibsWindows
        FrDBConstants.ApplicationPath = OutDir
        FrResource.Initialize()
        Dim dl As New DicLibsWindows(Path.Combine(OutDir, "Peldatia.exe"), True)
        dl.LoadLibs()
        Return dl
    End Function

    Private Shared Function Cg() As ConjugaisonFetchPC
        FrDBConstants.ApplicationPath = OutDir
        FrResource.Initialize()
        ' The conjugation data is read from the dic folder under the application path set on the
        ' line above. The second argument points at the program file in the output folder.
        Return New ConjugaisonFetchPC(FrDBConstants.ApplicationPath + "\dic\cg.bin", Path.Combine(OutDir, "Peldatia.exe"))
    End Function

    ' FormMain.DicList_InsertNormalizedItem
    <Fact> Public Sub InflectedFormLeadsToItsBaseForm()
        Dim dl = Dic()
        Dim found As New List(Of String)
        ' RemoveWordEnds yields candidate forms, each with a note of the inflection that was
        ' removed. Only candidates that exist in the main dictionary are kept; here that is a
        ' single one.
        For Each n As NormalizeItem In IndexOprt.RemoveWordEnds("Amies")
            Dim idx As DBIndex = Nothing
            ' The entry's stored word, not the candidate, is joined to the candidate's note by " -
            ' ", so a case difference in the input does not show in the result.
            If dl.MainDataBase.GetDicIdx(n.Word, True, idx) Then found.Add(idx.Word & " - " & n.Ifo)
        Next
        Assert.Equal({"ami - 阴性复数"}, found)
    End Sub

    ' FormMain.AdvanceSearch(2)
    <Fact> Public Sub DistanceSearchGivesNearestWords()
        ' With -1 passed as FormMain passes it, the first result must be "parler", one letter away
        ' from "parlr", and a word as distant as "zéro" must not appear at all.
        Dim words = AdvSearch.PerformDistanceSearch("parlr", Dic().MainDataBase, -1).Select(Function(i) i.Word).ToList()
        Assert.Equal("parler", words(0))
        Assert.DoesNotContain("zéro", words)
    End Sub

    ' FormMain.tbCGEnterPressed, then a category row clicked (CGCategoryClicked)
    <Fact> Public Sub VerbIsConjugated()
        Dim c = Cg()
        Dim idx = c.FindCG("venir")
        ' GetCGDATA loads the verb into currentCGData and returns category list indexes. The first
        ' index must be the one for the record type that FindCG found.
        Assert.Equal(c.GetCgListIdx(idx.RecordType), c.GetCGDATA(-1, idx, True)(0))
        Assert.Contains("je viens", c.CG_Generate(False, c.currentCGData))
        ' Switching WhichCg to the category found for record type 13 makes the next page hold only
        ' that category. The present form "je viens" is gone and the compound form appears.
        c.currentCGData.WhichCg = c.CGCategoryList(c.GetCgListIdx(13)).GetWhichCg
        Dim page = c.CG_Generate(False, c.currentCGData)
        Assert.Contains("qu'il/elle soit venu(e)", page)
        Assert.DoesNotContain("je viens", page)
        ' The spoken form lists each person with its plain ending, separated by commas, and has
        ' none of the "(e)" markers the page shows.
        Assert.Equal("que je sois venu, que tu sois venu, qu'il soit venu, que nous soyons venus, que vous soyez venus, qu'ils soient venus", c.CG_GenerateSpeak(c.currentCGData))
    End Sub

    ' FormMain.DicList_InsertCGItem and tbCGEnterPressed with a conjugated form
    <Fact> Public Sub ConjugatedFormLeadsToItsInfinitive()
        Dim c = Cg()
        Dim idx = c.FindCG("Finissons")
        Dim tenses As New List(Of String)
        ' GetCGOrgVerb returns the infinitive and fills tenses; the two tenses that share the form
        ' "finissons" come back joined by a comma in a single entry.
        Assert.Equal({"finir"}, c.GetCGOrgVerb(idx, tenses, False))
        Assert.Equal({"Indicatif présent, Impératif présent"}, tenses)
        ' For a conjugated form, GetCGDATA returns the matching categories and loads the
        ' infinitive into currentCGData, which CG_Generate then reads.
        Assert.Equal({1, 15}, c.GetCGDATA(-1, idx, True))
        Assert.Equal("finir", c.currentCGData.Word)
        Assert.Contains("nous finissons", c.CG_Generate(False, c.currentCGData))
        ' A word that is not a verb form gives Nothing instead of an index.
        Assert.Null(c.FindCG("chat"))
    End Sub

    ' FormMain.ReferenceNodeSelected (DicLook)
    <Fact> Public Sub ReferencePageReadFromTreeData()
        Dim dl = Dic()
        Dim idx As DBIndex = Nothing
        Assert.True(dl.TreeDataFetch.GetDicIdx("pluriel", False, idx))
        ' The page is built as FormMain builds it: the template's Title and Items markers are
        ' replaced by a title and the entry's explanation HTML.
        Dim s = dl.TreeDataFetch.DicHTMLTemple.Replace("<!--Title-->", "名词的复数").Replace("<!--Items-->", dl.TreeDataFetch.GetDicData(idx).Exp)
        Assert.Contains("un cheval → des chevaux", s)
    End Sub
End Class
