' Turns dictionary data into HTML for display. DeConjugaison splits one '#'-delimited German verb
' record into fields and renders each tense as person-by-person lines joined by a "<br />" plus
' tab separator. It builds compound tenses from fixed auxiliary templates filled with the
' participle or the infinitive. DicHTMLLayout fills page templates loaded from resources and
' appends one wrapped div per dictionary; call NewExp first, then AddExpSection or
' AddAsyncSection, then GetMergedExp. DicLibsBase keeps loaded dictionaries keyed by id, loads
' them lazily through the abstract LoadLibs and LoadLib, and maps every negative id to the main
' database. It searches the dictionaries in a configurable order for a word or its nearest
' following entry.
Imports <xmlns:ns="DicDataBase.xsd">

Imports System.Web.HttpUtility
Imports System.Web

Namespace FrDataBase
    ''' <summary>
    ''' Holds one verb record as the array produced by splitting on '#'. Index 0 is the infinitive,
    ''' 1 the auxiliary, 2 the separable prefix and 3 the reflexive flag. Indexes 4 to 7 hold six
    ''' '@'-separated finite forms, 8 holds four imperative forms, and 9 and 10 the two participles.
    ''' Properties index this array directly, so a record with too few fields throws
    ''' IndexOutOfRangeException on any property that needs a missing index.
    ''' </summary>
    Public Class DeConjugaison
        ''' <summary>
        ''' Placed between persons, so each person's form starts on a new, tab-indented HTML line.
        ''' </summary>
        Private Const t_Seperator As String = "<br />" & vbTab
        Private Const t_Je As String = "ich "
        Private Const t_Tu As String = "du "
        Private Const t_Il As String = "er/sie/es "
        Private Const t_Nous As String = "wir "
        Private Const t_Vous As String = "ihr "
        Private Const t_Ils As String = "sie/Sie "
        Private Const t_Sie As String = "Sie "
        ''' <summary>
        ''' The compound tenses test only for exact equality with "haben"; any other auxiliary
        ''' value, not just "sein", takes the sein templates.
        ''' </summary>
        Friend Const t_haben As String = "haben"
        Friend Const t_Sein As String = "sein"

        Public WhichCg As Integer ' 第几态

        Public CgStructData As String()
        ''' <summary>
        ''' CgStructData stays Nothing here, so it must be assigned before any property is read.
        ''' </summary>
        Sub New()

        End Sub
        Sub New(ByVal s As String)
            If CgStructData IsNot Nothing Then
                CgStructData = Nothing
            End If
            ' Split keeps empty fields, so a record such as "gehen#sein##..." still puts the
            ' prefix at index 2 (as ""), and every later index stays aligned.
            CgStructData = s.Split("#"c)
        End Sub
        ''' <summary>
        ''' the conjugation word
        ''' </summary>
        Public Property Word() As String
            Get
                Return CgStructData(0)
            End Get
            Set(ByVal value As String)
                ' Writes into the shared array, so tenses rendered afterwards from Word (Futur I,
                ' Konditional Präsens, Konjunktiv Futur I) pick up the new value.
                CgStructData(0) = value
            End Set
        End Property
        Public ReadOnly Property CurrentCGOriginalForm() As String
            Get
                Return Word
            End Get
        End Property
        ''' <summary>
        ''' the conjugation word idx
        ''' </summary>
        Public ReadOnly Property Idx() As String
            Get
                ' Recomputed from Word on every read rather than stored, so it follows changes to
                ' Word.
                Return IndexOprt.RemoveAccentForIdx(Word)
            End Get
        End Property
        ''' <summary>
        ''' the auxiliary verb
        ''' </summary>
        Public Property Auxiliary_Verb() As String
            Get
                Return CgStructData(1)
            End Get
            Set(ByVal value As String)
                ' Debug.Assert runs only in debug builds; release builds store any string.
                Debug.Assert(value = t_haben OrElse
                             value = t_Sein)
                CgStructData(1) = value
            End Set
        End Property
        ''' <summary>
        ''' the prefix part
        ''' </summary>
        Public Property Prefix_Verb() As String
            Get
                Return CgStructData(2)
            End Get
            Set(ByVal value As String)
                CgStructData(2) = value
            End Set
        End Property
        ''' <summary>
        ''' is reflex verb?
        ''' </summary>
        Public Property IS_Sich() As Boolean
            Get
                ' Only the exact string "1" means reflexive; empty or any other text means not
                ' reflexive.
                If CgStructData(3) = "1" Then
                    Return True
                Else
                    Return False
                End If
            End Get
            Set(ByVal value As Boolean)
                If value = True Then
                    CgStructData(3) = "1"
                Else
                    ' False is stored as an empty string, which the getter reads back as False.
                    CgStructData(3) = ""
                End If
            End Set
        End Property

        Private Function ProcessOrgLine(ByVal orgLine As String) As String
            Dim splitedCons() As String = orgLine.Split("@"c)
            Dim stringTempToReturn As String = ""
            Debug.Assert(splitedCons.Length = 6)
            ' Any count other than six leaves the result as an empty string.
            If splitedCons.Length = 6 Then
                If IS_Sich = True Then
                    ' The reflexive layout inserts mich, dich, sich, uns, euch and sich after each
                    ' form and before the prefix, e.g. "ich ziehe mich an".
                    stringTempToReturn = t_Je + splitedCons(0) +
                                " mich @predu " + splitedCons(1) +
                                " dich @preer/sie/es " + splitedCons(2) +
                                " sich @prewir " + splitedCons(3) +
                                " uns @preihr " + splitedCons(4) +
                                " euch @presie/Sie " + splitedCons(5) +
                                " sich @pre"
                Else
                    stringTempToReturn = t_Je + splitedCons(0) +
                                " @predu " + splitedCons(1) +
                                " @preer/sie/es " + splitedCons(2) +
                                " @prewir " + splitedCons(3) +
                                " @preihr " + splitedCons(4) +
                                " @presie/Sie " + splitedCons(5) +
                                " @pre"
                End If
                stringTempToReturn = stringTempToReturn.Replace("@pre", Prefix_Verb + t_Seperator)
            End If

            ' After the earlier Replace no "@pre" is left unless Prefix_Verb contains it; on the
            ' wrong-count path this runs on the empty string and returns it unchanged.
            stringTempToReturn = stringTempToReturn.Replace("@pre", Prefix_Verb + t_Seperator)
            Return stringTempToReturn
        End Function
        ''' <summary>
        ''' Indikativ präsens
        ''' 动词第一态，描述现在进行的动作，现在发生的事、理所当然的事用。（陈述语气，现在时)
        ''' </summary>
        Public ReadOnly Property Indikativ_Präsens() As String
            Get
                ' Index 4; the next three tenses use 5, 6 and 7 through the same expansion.
                Return ProcessOrgLine(CgStructData(4))
            End Get
        End Property
        ''' <summary>
        ''' Indikativ präteritum
        ''' 动词的第二态，描述过去发生的事。（陈述语气，过去时）
        ''' </summary>
        Public ReadOnly Property Indikativ_Präteritum() As String
            Get
                Return ProcessOrgLine(CgStructData(5))
            End Get
        End Property
        ''' <summary>
        ''' Konjunktiv präsens
        ''' 动词的虚拟式第一态，表示要求、劝告、愿望，或是表示客观上负有的义务。
        ''' </summary>
        Public ReadOnly Property Konjunktiv_Präsens() As String
            Get
                Return ProcessOrgLine(CgStructData(6))
            End Get
        End Property
        ''' <summary>
        ''' Konjunktiv präteritum
        ''' 动词的虚拟式第二态，表示假想，假设。
        ''' </summary>
        Public ReadOnly Property Konjunktiv_Präteritum() As String
            Get
                Return ProcessOrgLine(CgStructData(7))
            End Get
        End Property
        ''' <summary>
        ''' Imperativ präsens
        ''' </summary>
        Public ReadOnly Property Imperativ_Präsens() As String
            Get
                ' The imperative field holds four forms, for du, wir, ihr and Sie in that order,
                ' and has no "ich" line.
                Dim splitedCons() As String = CgStructData(8).Split("@"c)
                Dim stringTempToReturn As String = Nothing
                Debug.Assert(splitedCons.Length = 4)
                ' Unlike ProcessOrgLine, a wrong form count returns Nothing rather than an empty
                ' string.
                If splitedCons.Length = 4 Then
                    If IS_Sich = True Then
                        ' Reflexive forms carry the pronoun, e.g. forms "zieh@ziehen@zieht@ziehen"
                        ' with prefix "an" yield "zieh dich an", "ziehen wir uns an", "zieht euch
                        ' an" and "ziehen Sie sich an". The space after each marker leaves a
                        ' leading space on the next line.
                        stringTempToReturn = splitedCons(0) +
                                " dich @pre " + splitedCons(1) +
                                " wir uns @pre " + splitedCons(2) +
                                " euch @pre " + splitedCons(3) +
                                " Sie sich @pre"
                    Else
                        ' Non-reflexive layout attaches "wir" after the second form and "Sie"
                        ' after the fourth. Example: "mach@machen@macht@machen" with prefix "auf"
                        ' gives "mach auf", "machen wir auf", "macht auf" and "machen Sie auf",
                        ' each followed by the separator.
                        stringTempToReturn = splitedCons(0) +
                                " @pre" + splitedCons(1) +
                                " wir @pre" + splitedCons(2) +
                                " @pre" + splitedCons(3) +
                                " Sie @pre"
                    End If
                    stringTempToReturn = stringTempToReturn.Replace("@pre", Prefix_Verb + t_Seperator)
                End If
                Return stringTempToReturn
            End Get
        End Property
        ''' <summary>
        ''' Partizip präsens
        ''' </summary>
        Public ReadOnly Property Partizip_Präsens() As String
            Get
                ' Returned raw, without separators or prefix handling.
                Return CgStructData(9)
            End Get
        End Property
        ''' <summary>
        ''' Partizip perfekt
        ''' </summary>
        Public ReadOnly Property Partizip_Perfekt() As String
            Get
                Return CgStructData(10)
            End Get
        End Property
        ''' <summary>
        ''' Indikativ perfekt
        ''' 描述已完成的动作。(陈述语气，陈述过去时和现在时之间)
        ''' </summary>
        Public ReadOnly Property Indikativ_Perfekt() As String
            Get
                ' The compound tenses share one pattern: the template holds "@verb" and "@sept".
                ' "@sept" is replaced first, so text coming from the participle is never scanned
                ' for the separator marker.
                Dim stringTempToReturn As String
                If Auxiliary_Verb = t_haben Then
                    stringTempToReturn = "ich habe @verb @sept " +
                "du hast @verb @sept " +
                "er/sie/es hat @verb @sept " +
                "wir haben @verb @sept " +
                "ihr habt @verb @sept " +
                "sie/Sie haben @verb "
                Else
                    Debug.Assert(Auxiliary_Verb = t_Sein)
                    stringTempToReturn = "ich bin @verb @sept " +
                            "du bist @verb @sept " +
                            "er/sie/es ist @verb @sept " +
                            "wir sind @verb @sept " +
                            "ihr seid @verb @sept " +
                            "sie/Sie sind @verb"
                End If
                stringTempToReturn = stringTempToReturn.Replace("@sept", t_Seperator)
                ' Uses Partizip_Perfekt (index 10); the prefix field is not applied here.
                Return stringTempToReturn.Replace("@verb", Partizip_Perfekt)
            End Get
        End Property
        ''' <summary>
        ''' Indikativ plusquamperfekt
        ''' 描述刚刚完成的动作（陈述语气，过去完成时）
        ''' </summary>
        Public ReadOnly Property Indikativ_Plusquamperfekt() As String
            Get
                Dim stringTempToReturn As String
                If Auxiliary_Verb = t_haben Then
                    stringTempToReturn = "ich hatte @verb @sept " +
                "du hattest @verb @sept " +
                "er/sie/es hatte @verb @sept " +
                "wir hatten @verb @sept " +
                "ihr hattet @verb @sept " +
                "sie/Sie hatten @verb"
                Else
                    Debug.Assert(Auxiliary_Verb = t_Sein)
                    stringTempToReturn = "ich war @verb @sept " +
                                "du warst @verb @sept " +
                                "er/sie/es war @verb @sept " +
                                "wir waren @verb @sept " +
                                "ihr wart @verb @sept " +
                                "sie/Sie waren @verb"
                End If
                stringTempToReturn = stringTempToReturn.Replace("@sept", t_Seperator)
                Return stringTempToReturn.Replace("@verb", Partizip_Perfekt)
            End Get
        End Property
        ''' <summary>
        ''' Indikativ futur I
        ''' 描述将来一定发生的事
        ''' </summary>
        Public ReadOnly Property Indikativ_Futur_I() As String
            Get
                Dim stringTempToReturn As String =
                "ich werde @verb @sept " +
                "du wirst @verb @sept " +
                "er/sie/es wird @verb @sept " +
                "wir werden @verb @sept " +
                "ihr werdet @verb @sept " +
                "sie/Sie werden @verb"
                stringTempToReturn = stringTempToReturn.Replace("@sept", t_Seperator)
                Return stringTempToReturn.Replace("@verb", Word)
            End Get
        End Property
        ''' <summary>
        ''' Indikativ futur II
        ''' 描述未来已经完成的动作
        ''' </summary>
        Public ReadOnly Property Indikativ_Futur_II() As String
            Get
                Dim stringTempToReturn As String

                ' Futur II places the auxiliary's infinitive ("haben" or "sein") after the
                ' participle, e.g. "ich werde gegangen sein".
                If Auxiliary_Verb = t_haben Then
                    stringTempToReturn = "ich werde @verb haben @sept " +
                "du wirst @verb haben @sept " +
                "er/sie/es wird @verb haben @sept " +
                "wir werden @verb haben @sept " +
                "ihr werdet @verb haben @sept " +
                "sie/Sie werden @verb haben"
                Else
                    Debug.Assert(Auxiliary_Verb = t_Sein)
                    stringTempToReturn = "ich werde @verb sein @sept " +
                                "du wirst @verb sein @sept " +
                                "er/sie/es wird @verb sein @sept " +
                                "wir werden @verb sein @sept " +
                                "ihr werdet @verb sein @sept " +
                                "sie/Sie werden @verb sein"
                End If

                stringTempToReturn = stringTempToReturn.Replace("@sept", t_Seperator)
                Return stringTempToReturn.Replace("@verb", Partizip_Perfekt)
            End Get
        End Property
        ''' <summary>
        ''' Konditional präsens
        ''' </summary>
        Public ReadOnly Property Konditional_Präsens() As String
            Get
                ' Fills in the infinitive from Word, like Futur I.
                Dim stringTempToReturn As String = "ich würde @verb @sept " +
                "du würdest @verb @sept " +
                "er/sie/es würde @verb @sept " +
                "wir würden @verb @sept " +
                "ihr würdet @verb @sept " +
                "sie/Sie würden @verb"

                stringTempToReturn = stringTempToReturn.Replace("@sept", t_Seperator)
                Return stringTempToReturn.Replace("@verb", Word)
            End Get
        End Property
        ''' <summary>
        ''' Konditional perfekt
        ''' </summary>
        Public ReadOnly Property Konditional_Perfekt() As String
            Get

                Dim stringTempToReturn As String

                ' Same as Futur II but with the würde forms, e.g. "du würdest gemacht haben".
                If Auxiliary_Verb = t_haben Then
                    stringTempToReturn = "ich würde @verb haben @sept " +
            "du würdest @verb haben @sept " +
            "er/sie/es würde @verb haben @sept " +
            "wir würden @verb haben @sept " +
            "ihr würdet @verb haben @sept " +
            "sie/Sie würden @verb haben"
                Else
                    Debug.Assert(Auxiliary_Verb = t_Sein)
                    stringTempToReturn = "ich würde @verb sein @sept " +
                                "du würdest @verb sein @sept " +
                                "er/sie/es würde @verb sein @sept " +
                                "wir würden @verb sein @sept " +
                                "ihr würdet @verb sein @sept " +
                                "sie/Sie würden @verb sein"
                End If

                stringTempToReturn = stringTempToReturn.Replace("@sept", t_Seperator)
                Return stringTempToReturn.Replace("@verb", Partizip_Perfekt)
            End Get
        End Property
        ''' <summary>
        ''' Konjunktiv perfekt
        ''' 描述虚拟式第一态的完成时
        ''' </summary>
        Public ReadOnly Property Konjunktiv_Perfekt() As String
            Get
                Dim stringTempToReturn As String
                ' Uses the subjunctive forms of haben or sein, e.g. "er/sie/es sei gegangen".
                If Auxiliary_Verb = t_haben Then
                    stringTempToReturn = "ich habe @verb @sept " +
                "du habest @verb @sept " +
                "er/sie/es habe @verb @sept " +
                "wir haben @verb @sept " +
                "ihr habet @verb @sept " +
                "sie/Sie haben @verb"
                Else
                    Debug.Assert(Auxiliary_Verb = t_Sein)
                    stringTempToReturn = "ich sei @verb @sept " +
                                "du seiest @verb @sept " +
                                "er/sie/es sei @verb @sept " +
                                "wir seien @verb @sept " +
                                "ihr seiet @verb @sept " +
                                "sie/Sie seien @verb"
                End If
                stringTempToReturn = stringTempToReturn.Replace("@sept", t_Seperator)
                Return stringTempToReturn.Replace("@verb", Partizip_Perfekt)
            End Get
        End Property
        ''' <summary>
        ''' Konjunktiv plusquamperfekt
        ''' 描述虚拟式第二态已完成的动作,用在虚拟式第二态的不可能实现的假设，没有实现的后果。
        ''' </summary>
        Public ReadOnly Property Konjunktiv_Plusquamperfekt() As String
            Get
                Dim stringTempToReturn As String
                ' Uses hätte or wäre forms with the participle.
                If Auxiliary_Verb = t_haben Then
                    stringTempToReturn = "ich hätte @verb @sept " +
                "du hättest @verb @sept " +
                "er/sie/es hätte @verb @sept " +
                "wir hätten @verb @sept " +
                "ihr hättet @verb @sept " +
                "sie/Sie hätten @verb"
                Else
                    Debug.Assert(Auxiliary_Verb = t_Sein)
                    stringTempToReturn = "ich wäre @verb @sept " +
                                "du wärest @verb @sept " +
                                "er/sie/es wäre @verb @sept " +
                                "wir wären @verb @sept " +
                                "ihr wäret @verb @sept " +
                                "sie/Sie wären @verb"
                End If
                stringTempToReturn = stringTempToReturn.Replace("@sept", t_Seperator)
                Return stringTempToReturn.Replace("@verb", Partizip_Perfekt)
            End Get
        End Property
        ''' <summary>
        ''' Konjunktiv futur I
        ''' </summary>
        Public ReadOnly Property Konjunktiv_Futur_I() As String
            Get
                ' Subjunctive werde forms with the infinitive from Word.
                Dim stringTempToReturn As String = "ich werde @verb @sept " +
                                    "du werdest @verb @sept " +
                                    "er/sie/es werde @verb @sept " +
                                    "wir werden @verb @sept " +
                                    "ihr werdet @verb @sept " +
                                    "sie/Sie werden @verb"
                stringTempToReturn = stringTempToReturn.Replace("@sept", t_Seperator)
                Return stringTempToReturn.Replace("@verb", Word)
            End Get
        End Property
        ''' <summary>
        ''' Konjunktiv futur II
        ''' </summary>
        Public ReadOnly Property Konjunktiv_Futur_II() As String
            Get
                Dim stringTempToReturn As String
                ' Subjunctive werde forms with the participle, followed by "haben" or "sein".
                If Auxiliary_Verb = t_haben Then
                    stringTempToReturn = "ich werde @verb haben @sept " +
                            "du werdest @verb haben @sept " +
                            "er/sie/es werde @verb haben @sept " +
                            "wir werden @verb haben @sept " +
                            "ihr werdet @verb haben @sept " +
                            "sie/Sie werden @verb haben"
                Else
                    Debug.Assert(Auxiliary_Verb = t_Sein)
                    stringTempToReturn = "ich werde @verb sein @sept " +
                                "du werdest @verb sein @sept " +
                                "er/sie/es werde @verb sein @sept " +
                                "wir werden @verb sein @sept " +
                                "ihr werdet @verb sein @sept " +
                                "sie/Sie werden @verb sein "
                End If

                stringTempToReturn = stringTempToReturn.Replace("@sept", t_Seperator)
                Return stringTempToReturn.Replace("@verb", Partizip_Perfekt)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' html 布局类
    ''' </summary>
    Public Class DicHTMLLayout

        ''' <summary>
        ''' Normal wraps the output in the full dictionary page template and MouseCap in the
        ''' mouse-capture template. Any other value, including MouseDicDiv, uses a bare
        ''' "&lt;!--DicPos--&gt;" marker, so only the section divs are produced.
        ''' </summary>
        Public Enum ExpFrameStyle
            Normal = 0
            MouseCap = 1
            MouseDicDiv = 2
        End Enum
        ''' <summary>
        ''' Shared, yet rewritten by LoadHtmlTmple on every construction, so each new instance
        ''' rereads the resource files and replaces these templates for all instances.
        ''' </summary>
        Public Shared HtmlTemple_Dic As String, HtmlTemple_MouseCapBase As String ' 自定义词典解释语法
        Private HtmlTemple_MouseCap As String
        Public Shared HtmlTemple_DicDIV As String

        ''' <summary>
        ''' Working page template for the current entry; NewExp sets it and GetMergedExp fills it.
        ''' Calling GetMergedExp before NewExp fails because it is still Nothing.
        ''' </summary>
        Private _ExpTmp As String

        ''' <summary>
        ''' already merged html code
        ''' </summary>
        Public DicSections As String

        ''' <summary>
        ''' The names and ids lists run parallel to the order of sections appended synchronously;
        ''' async and placeholder sections are not recorded.
        ''' </summary>
        Public DicSectionNames As List(Of String)
        Public DicSectionIDs As List(Of String)


        ''' <summary>
        ''' Shared, but set by each constructor, so the most recently constructed layout decides the
        ''' mode for every instance. NoRegTag is loaded only on instances built unregistered.
        ''' </summary>
        Public Shared IsReg As Boolean
        Private NoRegTag As String

        ''' <summary>
        ''' Templates are loaded before the registration flag is set; neither depends on the other.
        ''' </summary>
        Public Sub New(ByVal _isReg As Boolean)
            LoadHtmlTmple()
            IsReg = _isReg
            If IsReg = False Then
                NoRegTag = FrResource.GetText("HtmlTemple.NoRegTag")
            End If
        End Sub

        Public Sub LoadHtmlTmple()
            Dim cssFile As String = FrResource.GetMainStyleFile()
            Dim cssStr As String = IO.File.ReadAllText(cssFile)
            ' File.ReadAllText throws if the stylesheet or the main.js under dat\res is missing,
            ' so construction fails.
            Dim jsStr As String = IO.File.ReadAllText(FrDBConstants.ApplicationPath & "\dat\res\main.js")
            ' The stylesheet and script are inlined at comment markers in the Dic and MouseCapBase
            ' templates only; the MouseCap and DicDIV templates are used as stored.
            HtmlTemple_Dic = FrResource.GetText("HtmlTemple.Dic").Replace("<!--cssstyle-->", cssStr).Replace("//_extra_javascript", jsStr)

            HtmlTemple_MouseCap = FrResource.GetText("HtmlTemple.MouseCap")

            HtmlTemple_MouseCapBase = FrResource.GetText("HtmlTemple.MouseCapBase").Replace("<!--cssstyle-->", cssStr).Replace("//_extra_javascript", jsStr)

            HtmlTemple_DicDIV = FrResource.GetText("HtmlTemple.DicDIV")
        End Sub

        ''' <summary>
        ''' Starts a new entry: it clears the section buffers, then chooses the page template for
        ''' the frame style.
        ''' </summary>
        Public Sub NewExp(ByVal HeadText As String, ByVal ExpPhonitic As String, ByVal frameStyle As ExpFrameStyle)
            Me.DicSections = ""
            Me.DicSectionNames = New List(Of String)
            Me.DicSectionIDs = New List(Of String)
            If FrResource.EnableBig5 Then
                Peldatia.SystemCtrl.GetBig5(HeadText)
            End If

            Select Case frameStyle
                Case ExpFrameStyle.MouseCap
                    _ExpTmp = HtmlTemple_MouseCap.Replace("@HEADTEXT", HeadText)
                Case ExpFrameStyle.Normal

                    _ExpTmp = HtmlTemple_Dic.Replace("@HEADTEXT", HeadText)
                Case Else

                    _ExpTmp = "<!--DicPos-->"
            End Select

            ' In VB, comparing a String with Nothing treats Nothing as "", so both Nothing and an
            ' empty phonetic skip this and leave the <!--PHON--> marker in place.
            If ExpPhonitic <> Nothing Then
                _ExpTmp = _ExpTmp.Replace("<!--PHON-->", ExpPhonitic)
            End If

            ' The same Nothing-as-empty rule keeps HeadText(0) from running on an empty head text.
            ' For a Chinese first character, the block between the speak markers is cut out of the
            ' template.
            If HeadText <> Nothing AndAlso Peldatia.SystemCtrl.CheckCharType(HeadText(0)) = DBEnums.CHAR_TYPE.CHINESE_CHAR Then
                _ExpTmp = IndexOprt.RemoveSubStr(_ExpTmp, "<!--_spk-->", "<!--spkE-->", 0)
            End If
        End Sub

        ''' <summary>
        ''' Adds the exp section.
        ''' </summary>
        ''' <param name="DicID">The dic ID.</param>
        ''' <param name="DicName">Name of the dic.</param>
        ''' <param name="Exp">The exp.</param>
        ''' <param name="AddExpAsync">if set to <c>true</c> [add exp async].</param>
        ''' <returns>String.</returns>
        Public Function AddExpSection(ByVal DicID As String, ByVal DicName As String, ByRef Exp As String, Optional ByVal AddExpAsync As Boolean = False) As String
            ' An empty or Nothing explanation adds nothing and returns Nothing.
            If Exp <> "" Then
                ' When unregistered, the explanation from FF, FE or any dictionary whose id starts
                ' with "ID" is replaced by the no-registration notice.
                If IsReg = False AndAlso (DicID = "FF" OrElse DicID = "FE" OrElse DicID.StartsWith("ID")) Then
                    Exp = NoRegTag
                End If
                If FrResource.EnableBig5 Then
                    Peldatia.SystemCtrl.GetBig5(Exp)
                    Peldatia.SystemCtrl.GetBig5(DicName)
                End If
                ' Exp is ByRef, so the caller's variable receives the wrapped div. "@exp" is
                ' substituted last, so placeholder-like text inside the explanation is not
                ' replaced.
                Exp = HtmlTemple_DicDIV.Replace("@DicName", DicName).Replace("@DicID", DicID).Replace("@exp", Exp)


                ' Only the FC section gets the thumbnail-image container, inserted at its comment
                ' marker.
                If DicID = "FC" Then
                    Exp = Exp.Replace("<!--word-thumbnail-image-->", "<div id=""word-thumbnail-image""></div>")
                End If


                ' In async mode the section is wrapped and handed back through Exp but is not
                ' appended or recorded.
                If Not AddExpAsync Then
                    Me.DicSections = DicSections & Exp
                    Me.DicSectionNames.Add(DicName)
                    Me.DicSectionIDs.Add(DicID)
                End If


                ' Returning the id signals that a section was produced.
                Return DicID
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Adds an empty div with the given id and records nothing in the name or id lists.
        ''' </summary>
        Public Sub AddAsyncSection(ByVal divID As String)
            DicSections &= "<div id=""" & divID & """></div>"
        End Sub

        Public Function GetMergedExp() As String
            ' Both Nothing and "" count as no sections here. A not-found message replaces them,
            ' and the template block between the noFound markers is removed.
            If DicSections = Nothing Then
                DicSections = "抱歉，找不到该单词的解释。 您可以尝试在""设置中心""-""词库管理器""中添加更多的词库。"
                _ExpTmp = IndexOprt.RemoveSubStr(_ExpTmp, "<!--_noFound-->", "<!--_noFoundE-->", 0)
            End If

            ' All sections land at the single "<!--DicPos-->" marker; in MouseDicDiv mode the
            ' template is only that marker, so the result is just the sections.
            Return _ExpTmp.Replace("<!--DicPos-->", DicSections)
        End Function

        ''' <summary>
        ''' Returns only the section HTML, with no page template and no not-found fallback.
        ''' </summary>
        Public Function GetExportExp() As String
            Return DicSections
        End Function

        Public Shared FontSize As Integer

    End Class

    Public MustInherit Class DicLibsBase
        Implements IDisposable

        ''' <summary>
        ''' Loaded dictionaries keyed by library id; Nothing means they have not been loaded yet.
        ''' </summary>
        Friend _Libs As Dictionary(Of Integer, DictionaryFetchBase)

        ''' <summary>
        ''' the libs order to find the word
        ''' </summary>
        Public ExpOrderList As List(Of Integer)

        ''' <summary>
        ''' Search order used when isMouse is True; ExpOrderList serves otherwise. Ids that cannot
        ''' be resolved are skipped.
        ''' </summary>
        Public MouseExpOrderList As List(Of Integer)

        ''' <summary>
        ''' The first access triggers LoadLibs with Reload False, which must set _Libs.
        ''' </summary>
        Friend ReadOnly Property Libs() As Dictionary(Of Integer, DictionaryFetchBase)
            Get
                If _Libs Is Nothing Then
                    LoadLibs()
                End If
                Return _Libs
            End Get
        End Property

        ''' <summary>
        ''' Descriptions of libraries that may be loaded on demand; used by GetDicFetch when
        ''' loadInvisibleLib is True and by GetLibIdByName.
        ''' </summary>
        Friend _LibInfos As Dictionary(Of Integer, DicInfo)

        ''' <summary>
        ''' GetDicFetch looks the id up in _Libs again after a successful call, so an implementation
        ''' must register the loaded fetcher there under that id.
        ''' </summary>
        Public MustOverride Function LoadLib(ByVal DicPath As String, ByRef dicId As Integer) As Boolean

        Public MustOverride Sub LoadLibs(Optional ByVal Reload As Boolean = False)


        Public ReadOnly Property DatabaseVersion() As String
            Get
                Return MainDataBase.DatabaseVersion
            End Get
        End Property

#Region "Dispose"

        ''' <summary>
        ''' Disposes every loaded fetcher, then clears _Libs, so a later access to Libs loads
        ''' everything again.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            For Each dicFetch As DictionaryFetchBase In Libs.Values
                dicFetch.Dispose()
            Next


            _Libs = Nothing
            GC.SuppressFinalize(Me)
        End Sub

#End Region
        ''' <summary>
        ''' Resolution order: the unknown id fails, any negative id gives the main database, and a
        ''' loaded id is returned directly. A library that is not loaded is loaded from _LibInfos
        ''' only when loadInvisibleLib is True.
        ''' </summary>
        Public Function GetDicFetch(ByVal DicID As Integer, ByRef thisFetch As DictionaryFetchBase, ByVal loadInvisibleLib As Boolean) As Boolean
            If DicID = UNKNOWN_DICID Then
                Return False
            End If

            ' All MainDB values are negative, so FC, FF, FE, SYN, SPEC and IMAGE all yield the
            ' same main-database fetcher.
            If DicID < 0 Then
                thisFetch = MainDataBase
                Return True
            End If

            If Libs.TryGetValue(DicID, thisFetch) Then
                Return True
            Else
                If loadInvisibleLib = False Then
                    Return False
                End If

                Dim info As DicInfo = Nothing

                If _LibInfos IsNot Nothing AndAlso _LibInfos.TryGetValue(DicID, info) Then
                    ' Success still depends on LoadLib registering the fetcher under DicID;
                    ' otherwise the lookup below returns False.
                    If LoadLib(info.DicPath, info.LibID) Then
                        Return _Libs.TryGetValue(DicID, thisFetch)
                    End If
                End If

                Return False
            End If
        End Function
        ''' <summary>
        ''' Returns the main database's info relabelled for MainDB pseudo-ids, the fetcher's own
        ''' info for other ids, and an empty DicInfo when no fetcher resolves.
        ''' </summary>
        Public Function GetDicInfo(ByVal DicID As Integer) As DicInfo
            Dim dbInfo = New DicInfo

            Select Case DicID
                ' Each MainDB case takes the main database's info and overwrites its name (from
                ' resources, or a fixed text for IMAGE) and its LibID with the pseudo-id.
                Case MainDB.FC
                    dbInfo = MainDataBase.Database.GetDicInfo
                    dbInfo.DicName = FrResource.GetText("Lib.MainDB_OC")
                    dbInfo.LibID = MainDB.FC
                Case MainDB.FF
                    dbInfo = MainDataBase.Database.GetDicInfo
                    dbInfo.DicName = FrResource.GetText("Lib.MainDB_OO")
                    dbInfo.LibID = MainDB.FF
                Case MainDB.FE
                    dbInfo = MainDataBase.Database.GetDicInfo
                    dbInfo.DicName = FrResource.GetText("Lib.MainDB_OE")
                    dbInfo.LibID = MainDB.FE
                Case MainDB.SYN
                    dbInfo = MainDataBase.Database.GetDicInfo
                    dbInfo.DicName = FrResource.GetText("Lib.MainDB_SYN")
                    dbInfo.LibID = MainDB.SYN
                Case MainDB.SPEC
                    dbInfo = MainDataBase.Database.GetDicInfo
                    dbInfo.DicName = FrResource.GetText("Lib.MainDB_SPEC")
                    dbInfo.LibID = MainDB.SPEC
                Case MainDB.IMAGE
                    dbInfo = MainDataBase.Database.GetDicInfo
                    dbInfo.DicName = "常用图片解析词典"
                    dbInfo.LibID = MainDB.IMAGE
                ' A negative id outside the enum, e.g. -7, still resolves through GetDicFetch to
                ' the main database and returns its unrelabelled info.
                Case Else
                    Dim fetch As DictionaryFetchBase = Nothing
                    If GetDicFetch(DicID, fetch, True) Then
                        dbInfo = fetch.Database.GetDicInfo
                    Else
                        Return New DicInfo
                    End If
            End Select
            Return dbInfo
        End Function
        ''' <summary>
        ''' Reverse of GetDicInfo's naming. The cases are checked top to bottom against the current
        ''' resource texts, then against _LibInfos; 0 means no match.
        ''' </summary>
        Public Function GetLibIdByName(ByVal dicName As String) As Integer
            Select Case dicName
                Case FrResource.GetText("Lib.MainDB_OC")
                    Return MainDB.FC
                Case FrResource.GetText("Lib.MainDB_OO")
                    Return MainDB.FF
                Case FrResource.GetText("Lib.MainDB_OE")
                    Return MainDB.FE
                Case FrResource.GetText("Lib.MainDB_SYN")
                    Return MainDB.SYN
                Case FrResource.GetText("Lib.MainDB_SPEC")
                    Return MainDB.SPEC
                Case "常用图片解析词典"
                    Return MainDB.IMAGE
                Case Else
                    ' When two libraries share a name, the first one enumerated wins.
                    For Each itm As DicInfo In _LibInfos.Values
                        If itm.DicName = dicName Then
                            Return itm.LibID
                        End If
                    Next
            End Select
            Return 0
        End Function
        ''' <summary>
        ''' Every negative id passed to GetDicFetch resolves to this fetcher.
        ''' </summary>
        Public Overridable ReadOnly Property MainDataBase() As DictionaryFetchBase
            Get
                ' The main database lives under key 1. When it is missing, the libraries are
                ' reloaded, which puts it back or throws.
                If Libs.ContainsKey(DICT_MainDICFileID) Then
                    Return Libs(DICT_MainDICFileID)
                Else
                    LoadLibs(True)
                    Return Libs(DICT_MainDICFileID)
                End If
            End Get

        End Property

        ''' <summary>
        ''' Pseudo-ids for the built-in sections of the main database; being negative, they never
        ''' collide with loaded library keys and always map to MainDataBase.
        ''' </summary>
        Public Enum MainDB
            FC = -1
            FF = -2
            FE = -3
            SYN = -4
            SPEC = -5
            IMAGE = -6
        End Enum
        ''' <summary>
        ''' Resolves a placeholder index by its word across all searchable dictionaries (FindByIdx
        ''' False). On a miss it returns the same placeholder, marked as a custom-dictionary item.
        ''' </summary>
        Public Function GetDicIdx(ByVal FakeDbIdx As DBIndex, ByVal isMouse As Boolean) As DBIndex
            ' -9999 is the record id that marks a placeholder; the check runs in debug builds
            ' only.
            Debug.Assert(FakeDbIdx.RecordId = -9999)
            Dim thisIdx As DBIndex = Nothing
            If GetDicIdx(FakeDbIdx.Word, False, thisIdx, isMouse) Then
                Return thisIdx
            Else
                ' DBIndex is a reference type (it is tested with Is Nothing below), so this marks
                ' the caller's own object, which is then returned.
                FakeDbIdx.RecordType = DBEnums.RecordItem_TYPE.CUSTOMDIC_Item
                Return FakeDbIdx
            End If
        End Function
        ''' <summary>
        ''' Reads one record from a loaded library; hidden libraries are not loaded, and an
        ''' unresolved id yields a fresh, empty DBIndex.
        ''' </summary>
        Public Function GetDicIdx(ByVal RecordId As Integer, ByVal LibID As Integer) As DBIndex
            Dim df As DictionaryFetchBase = Nothing
            If GetDicFetch(LibID, df, False) Then
                Return df.Database.ReadIndex(RecordId)
            Else
                Return New DBIndex
            End If
        End Function
        ''' <summary>
        ''' Walks the chosen order list and returns True with the first exact hit. Otherwise it
        ''' keeps in RecIdx the best near match reported by the dictionaries and returns False.
        ''' </summary>
        Public Function GetDicIdx(ByVal WordToFind As String, ByVal FindByIdx As Boolean, ByRef RecIdx As DBIndex, ByVal isMouse As Boolean) As Boolean
            Dim thisDic As DictionaryFetchBase = Nothing
            Dim tmpRecIdx As DBIndex = Nothing
            Try
                ' With no libraries, RecIdx is returned untouched.
                If Libs.Count = 0 Then
                    Return False
                End If
                Dim queued As List(Of Integer)
                If isMouse Then
                    queued = MouseExpOrderList
                Else
                    queued = ExpOrderList
                End If
                ' Order matters: the first dictionary in the list that finds the word wins, even
                ' if later ones also have it.
                For Each x As Integer In queued
                    If GetDicFetch(x, thisDic, False) Then
                        ' Online dictionaries are never searched here.
                        If thisDic.Database.Header.DICT_TYPE <> DBEnums.DICTYPES.OnlineDic Then
                            If thisDic.GetDicIdx(WordToFind, FindByIdx, tmpRecIdx) Then
                                RecIdx = tmpRecIdx
                                Return True
                            Else
                                ' A non-empty RecIdx passed in by the caller acts as the starting
                                ' candidate; otherwise the first reported near match is taken.
                                If RecIdx Is Nothing OrElse RecIdx.Word Is Nothing Then
                                    RecIdx = tmpRecIdx
                                Else
                                    ' Replaces the candidate when the new word sorts after the
                                    ' searched word but before the current candidate under
                                    ' MyCompare. Example: searching "Hand" with candidate "Handel"
                                    ' and new "Handball" keeps "Handball", the closest following
                                    ' entry.
                                    If IndexOprt.MyCompare(WordToFind, tmpRecIdx.Word) < 0 AndAlso IndexOprt.MyCompare(RecIdx.Word, tmpRecIdx.Word) > 0 Then
                                        RecIdx = tmpRecIdx
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

            Catch
                ' Any exception during the search discards the candidate, leaving RecIdx as an
                ' empty DBIndex, and the result is False.
                RecIdx = New DBIndex
            End Try
            ' False is returned even when a near match was found; the caller reads that match from
            ' RecIdx.
            Return False
        End Function
    End Class

End Namespace
