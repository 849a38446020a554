Namespace FrDataBase
    ''' <summary>
    ''' The French conjugation of one verb: a line of dic\cg.bin split at '#' (the fields are
    ''' described at the top of that file). WhichCg is the category shown, 99 for all of them.
    ''' </summary>
    Public Class FrConjugaison
        Public WhichCg As Integer = DBEnums.RecordItem_TYPE.ERROR
        Public CgStructData As String()
        ''' <summary>
        ''' The auxiliary's own conjugation, for the compound tenses.
        ''' </summary>
        Public AuxData As FrConjugaison

        Sub New()
        End Sub
        Sub New(ByVal s As String)
            CgStructData = s.Split("#"c)
            WhichCg = ConjugaisonFetchPC.ALL_CG
        End Sub
        Public ReadOnly Property Word() As String
            Get
                Return CgStructData(0)
            End Get
        End Property
        Public ReadOnly Property Auxiliary_Verb() As String
            Get
                Return CgStructData(1)
            End Get
        End Property
        Public Function Forms(ByVal field As Integer) As String()
            Return CgStructData(field).Split("@"c)
        End Function
    End Class

    ''' <summary>
    ''' A row of the conjugation panel: GetWhichCg is the category it shows, ShortName its label
    ''' and ToString its description (the row's tooltip).
    ''' </summary>
    Public Class CgCategoryItem
        Public ReadOnly GetWhichCg As Integer
        ''' <summary>
        ''' The cg.bin field holding the forms; negative: a compound tense made of the auxiliary's
        ''' field and the participe passé.
        ''' </summary>
        Public ReadOnly Field As Integer
        Public ReadOnly ShortName As String
        Private ReadOnly Description As String

        Public Sub New(ByVal def As String)
            Dim p As String() = def.Split("|"c)
            GetWhichCg = CInt(p(0))
            Field = CInt(p(1))
            ShortName = p(2)
            Description = p(3)
        End Sub
        Public Overrides Function ToString() As String
            Return Description
        End Function
    End Class

    ''' <summary>
    ''' French conjugation over dic\cg.bin (UTF-8 text, one verb a line): finds the verb of an
    ''' infinitive or of any simple conjugated form and builds its conjugation pages.
    ''' </summary>
    Public Class ConjugaisonFetchPC
        Public Const ALL_CG As Integer = 99
        Private Const F_PPR As Integer = 2, F_PP As Integer = 3, F_IMP As Integer = 11

        ' Row 0 shows every category; rows 1..VERBPP are the categories of the same value.
        Private Shared ReadOnly CgTable As String() = {
            "99|0|Tous les temps|全部时态：该动词的全部变位",
            "1|4|Indicatif présent|直陈式现在时：表示现在发生的动作或存在的状态",
            "2|5|Indicatif imparfait|直陈式未完成过去时：表示过去持续或重复的动作、过去的描写",
            "3|6|Indicatif passé simple|直陈式简单过去时：书面语中表示过去已完成的动作",
            "4|7|Indicatif futur simple|直陈式简单将来时：表示将来发生的动作",
            "5|-4|Indicatif passé composé|直陈式复合过去时：表示过去已完成的动作",
            "6|-5|Indicatif plus-que-parfait|直陈式愈过去时：表示在另一过去动作之前已完成的动作",
            "7|-6|Indicatif passé antérieur|直陈式先过去时：书面语中表示紧接在另一过去动作之前完成的动作",
            "8|-7|Indicatif futur antérieur|直陈式先将来时：表示在另一将来动作之前完成的动作",
            "9|8|Conditionnel présent|条件式现在时：表示假设条件下的结果，或委婉的语气",
            "10|-8|Conditionnel passé|条件式过去时：表示过去未实现的假设的结果",
            "11|9|Subjonctif présent|虚拟式现在时：用于表示愿望、情感、必要等的从句",
            "12|10|Subjonctif imparfait|虚拟式未完成过去时：书面语",
            "13|-9|Subjonctif passé|虚拟式过去时：表示已完成的虚拟动作",
            "14|-10|Subjonctif plus-que-parfait|虚拟式愈过去时：书面语",
            "15|11|Impératif présent|命令式：表示命令、请求、劝告",
            "16|2|Participe présent|现在分词",
            "17|3|Participe passé|过去分词"}
        Private Shared ReadOnly Persons As String() = {"je ", "tu ", "il/elle ", "nous ", "vous ", "ils/elles "}

        Public CGCategoryList As New List(Of CgCategoryItem)
        Public currentCGData As New FrConjugaison
        Private Verbs As New List(Of FrConjugaison)
        ' accent-free form -> (verb, category, form) of every simple form and infinitive
        Private FormIdx As New Dictionary(Of String, List(Of Object()))
        Private css As String

        Public Sub New(ByVal cgFile As String, ByVal MotherExe As String)
            For Each def As String In CgTable
                CGCategoryList.Add(New CgCategoryItem(def))
            Next
            For Each line As String In IO.File.ReadAllLines(cgFile, System.Text.Encoding.UTF8)
                If line.Trim = "" OrElse line.StartsWith(";") Then Continue For
                Dim d As New FrConjugaison(line)
                Verbs.Add(d)
                AddForm(d.Word, Verbs.Count - 1, ALL_CG)
                For Each c As CgCategoryItem In CGCategoryList
                    If c.Field > 0 Then
                        For Each f As String In d.Forms(c.Field)
                            AddForm(f, Verbs.Count - 1, c.GetWhichCg)
                        Next
                    End If
                Next
            Next
            For Each d As FrConjugaison In Verbs
                d.AuxData = Verbs.Find(Function(x) x.Word = d.Auxiliary_Verb)
            Next
            css = IO.File.ReadAllText(FrResource.GetMainStyleFile())
        End Sub

        Private Sub AddForm(ByVal form As String, ByVal verb As Integer, ByVal cg As Integer)
            Dim key As String = IndexOprt.RemoveAccentForIdx(form)
            If Not FormIdx.ContainsKey(key) Then FormIdx(key) = New List(Of Object())
            For Each h As Object() In FormIdx(key)
                If h(0) = verb AndAlso h(1) = cg AndAlso h(2) = form Then Return
            Next
            FormIdx(key).Add(New Object() {verb, cg, form})
        End Sub

        ''' <summary>
        ''' The (verb, category, form) hits of a word: those spelled exactly like it, else those
        ''' that differ only by accents. A pronoun before the form ("j'ai", "nous allons") is
        ''' dropped.
        ''' </summary>
        Private Function GetHits(ByVal word As String) As List(Of Object())
            Dim hits As New List(Of Object())
            If word Is Nothing Then Return hits
            word = word.Trim.ToLower
            word = word.Substring(word.LastIndexOfAny({" "c, "'"c}) + 1)
            Dim all As List(Of Object()) = Nothing
            If Not FormIdx.TryGetValue(IndexOprt.RemoveAccentForIdx(word), all) Then Return hits
            hits = all.FindAll(Function(h) h(2) = word)
            If hits.Count = 0 Then hits = all
            Return hits
        End Function

        ''' <summary>
        ''' Nothing when the word is no form of a verb in cg.bin. Else Word is the form found and
        ''' RecordType its first category (99 for an infinitive).
        ''' </summary>
        Public Function FindCG(ByVal word As String) As DBIndex
            Dim hits As List(Of Object()) = GetHits(word)
            If hits.Count = 0 Then Return Nothing
            Dim idx As New DBIndex(CType(hits(0)(1), DBEnums.RecordItem_TYPE), hits(0)(2))
            idx.RecordId = hits(0)(0) + 1
            Return idx
        End Function

        ''' <summary>
        ''' Makes the verb of idx.Word the currentCGData and returns the panel rows of the
        ''' categories where that form occurs. SetWhichCg: show the first of them. LibID: there is
        ''' one conjugation library; the callers pass -1.
        ''' </summary>
        Public Function GetCGDATA(ByVal LibID As Integer, ByVal idx As DBIndex, ByVal SetWhichCg As Boolean) As List(Of Integer)
            Dim rows As New List(Of Integer)
            Dim hits As List(Of Object()) = GetHits(idx.Word)
            If hits.Count = 0 Then Return rows
            currentCGData = Verbs(hits(0)(0))
            For Each h As Object() In hits
                If h(0) = hits(0)(0) AndAlso Not rows.Contains(GetCgListIdx(h(1))) Then rows.Add(GetCgListIdx(h(1)))
            Next
            If SetWhichCg Then currentCGData.WhichCg = hits(0)(1)
            Return rows
        End Function

        ''' <summary>
        ''' The panel row showing a category (RecordType of a conjugation entry); row 0 (all) for
        ''' any other value.
        ''' </summary>
        Public Function GetCgListIdx(ByVal RecordType As DBEnums.RecordItem_TYPE) As Integer
            For i As Integer = 0 To CGCategoryList.Count - 1
                If CGCategoryList(i).GetWhichCg = RecordType Then Return i
            Next
            Return 0
        End Function

        Public Function CgToolTip(ByVal i As Integer) As String
            Return CGCategoryList(i).ShortName
        End Function

        ''' <summary>
        ''' The infinitives the form of idx belongs to; tenseTypes gets, in parallel, the
        ''' categories where it occurs. AllowSame: also list an infinitive typed as itself.
        ''' </summary>
        Public Function GetCGOrgVerb(ByVal idx As DBIndex, ByVal tenseTypes As List(Of String), ByVal AllowSame As Boolean) As List(Of String)
            Dim orgVerbs As New List(Of String)
            For Each h As Object() In GetHits(idx.Word)
                Dim inf As String = Verbs(h(0)).Word
                If Not AllowSame AndAlso inf = h(2) Then Continue For
                Dim tense As String = CGCategoryList(GetCgListIdx(h(1))).ShortName
                Dim i As Integer = orgVerbs.IndexOf(inf)
                If i < 0 Then
                    orgVerbs.Add(inf)
                    tenseTypes.Add(tense)
                Else
                    tenseTypes(i) &= ", " & tense
                End If
            Next
            Return orgVerbs
        End Function

#Region "HTML"
        ''' <summary>
        ''' The lines of one category: pronoun and form, or the bare forms of the participles and
        ''' the imperative.
        ''' </summary>
        Private Function CgLines(ByVal d As FrConjugaison, ByVal c As CgCategoryItem) As List(Of String)
            If c.Field = F_PPR OrElse c.Field = F_PP OrElse c.Field = F_IMP Then Return New List(Of String)(d.Forms(c.Field))
            Dim lines As New List(Of String)
            Dim subj As Boolean = c.GetWhichCg >= 11 AndAlso c.GetWhichCg <= 14
            Dim src As String() = If(c.Field > 0, d, d.AuxData).Forms(Math.Abs(c.Field))
            For p As Integer = 0 To 5
                Dim form As String = src(p)
                If c.Field < 0 Then
                    ' With être the participle agrees with the subject.
                    form &= " " & d.Forms(F_PP)(0) & If(d.Auxiliary_Verb = "être", If(p < 3, "(e)", "(e)s"), "")
                End If
                Dim pron As String = Persons(p)
                If p = 0 AndAlso "aeiouhâàéèêîôû".IndexOf(form(0)) >= 0 Then pron = "j'"
                If subj Then pron = If(pron.StartsWith("i"), "qu'", "que ") & pron
                lines.Add(pron & form)
            Next
            Return lines
        End Function

        Private Function CgSection(ByVal d As FrConjugaison, ByVal c As CgCategoryItem) As String
            Dim s As String = "<div class=""cg""><h3>" & c.ShortName & " <small>" & c.ToString & "</small></h3><table>"
            For Each l As String In CgLines(d, c)
                s &= "<tr><td>" & l & "</td></tr>"
            Next
            Return s & "</table></div>"
        End Function

        Private Function CgPage(ByVal isMouse As Boolean, ByVal d As FrConjugaison, ByVal sections As String) As String
            ' The mouse popup shows the tables alone; the main window also gets the verb's head
            ' with links to its dictionary entry and to speaking.
            If isMouse Then Return sections
            Return HtmlPage("<h2>" & d.Word & "</h2><p>助动词：" & d.Auxiliary_Verb &
                            "　<a href=""dic://" & d.Word & """>查看词典解释</a>　<a href=""cmd://speakcg"">朗读</a></p>" & sections)
        End Function

        Private Function HtmlPage(ByVal body As String) As String
            Return "<html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"" /><style type=""text/css"">" &
                css & "</style></head><body>" & body & "</body></html>"
        End Function

        Private Function VerbLinks() As String
            Dim s As String = "<p>词库中的动词："
            For Each d As FrConjugaison In Verbs
                s &= " <a href=""cg_://" & d.Word & """>" & d.Word & "</a>"
            Next
            Return s & "</p>"
        End Function

        Public ReadOnly Property CgStartTemple() As String
            Get
                Return HtmlPage("<h2>法语动词变位</h2><p>请输入动词原形或任一变位形式（如 allons、fait、eu），按回车查看它的全部变位。</p>" & VerbLinks())
            End Get
        End Property

        Public Function CgNoFoundTemple(ByVal word As String) As String
            Return HtmlPage("<h2>" & word & "</h2><p>抱歉，找不到该动词或变位形式。</p>" & VerbLinks())
        End Function

        ''' <summary>
        ''' The page of data's category data.WhichCg (all of them for 99).
        ''' </summary>
        Public Function CG_Generate(ByVal isMouse As Boolean, ByVal data As FrConjugaison) As String
            If data.CgStructData Is Nothing Then Return CgStartTemple
            If data.WhichCg = ALL_CG Then Return CG_GenerateAll(isMouse, data)
            Return CgPage(isMouse, data, CgSection(data, CGCategoryList(GetCgListIdx(data.WhichCg))))
        End Function

        Public Function CG_GenerateAll(ByVal isMouse As Boolean, ByVal data As FrConjugaison) As String
            If data.CgStructData Is Nothing Then Return CgStartTemple
            Dim s As String = ""
            For i As Integer = 1 To CGCategoryList.Count - 1
                s &= CgSection(data, CGCategoryList(i))
            Next
            Return CgPage(isMouse, data, s)
        End Function

        ''' <summary>
        ''' The text read aloud: the forms of the category shown (of all for 99), one pronoun each.
        ''' </summary>
        Public Function CG_GenerateSpeak(ByVal data As FrConjugaison) As String
            If data.CgStructData Is Nothing Then Return ""
            Dim s As New List(Of String)
            For i As Integer = 1 To CGCategoryList.Count - 1
                If data.WhichCg = ALL_CG OrElse CGCategoryList(i).GetWhichCg = data.WhichCg Then
                    s.Add(String.Join(", ", CgLines(data, CGCategoryList(i))))
                End If
            Next
            Return String.Join(". ", s).Replace("/elles", "").Replace("/elle", "").Replace("(e)", "")
        End Function
#End Region
    End Class
End Namespace
