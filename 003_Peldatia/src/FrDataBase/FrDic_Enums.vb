' Defines shared enumerations for dictionary storage formats, dictionary kinds, record item kinds,
' character classes and online sources, plus a product-to-site mapping. IndexOprt holds the string
' helpers that index lookups depend on: case-insensitive comparison, extraction and removal of
' text between delimiters, two accent encodings and tag-to-HTML conversion. RemoveAccent and
' AddAccent form an escape scheme that puts a marker after the base letter. RemoveAccentForIdx is
' a lossy folding used as the index key. IsSimilar and NoAccentIComparable pass both operands
' through RemoveAccentForIdx before matching or ordering, so accents and case do not change the
' result.
Imports System.Collections.Generic
Imports System.Globalization

Namespace FrDataBase
    Public Class DBEnums
        ''' <summary>
        ''' Four storage variants with values 0 to 3; the names pair an ENC/NoENC flag with a
        ''' GZ/NOCompress flag and an ORG/USER origin.
        ''' </summary>
        Public Enum DIC_CARAS
            ENC_GZ_ORG = 0
            ENC_NOCompress_ORG = 1
            NoENC_GZ_USER = 2
            NoENC_NOCompress_USER = 3
        End Enum

        ''' <summary>
        ''' The values are not contiguous (0 to 4, then 10, 12 and 10000), so never treat them as an
        ''' array index or range; IsOnlineDict compares the header's DICT_TYPE against OnlineDic.
        ''' </summary>
        Public Enum DICTYPES
            NormalDic = 0
            CG = 1
            TREE = 2
            UPDATE = 3
            Intell = 4

            OnlineDic = 10

            SpeechSpx = 12


            PREMIUM_DIC = 10000
        End Enum

        ''' <summary>
        ''' Negative values keep the special item kinds apart from the non-negative conjugation
        ''' categories, so a plain sign test separates the two groups.
        ''' </summary>
        Public Enum RecordItem_TYPE
            CONJUGAISON_Item = 0
            CUSTOMDIC_Item = -999
            DIC_Item = -9999               '以-9999开始，是用户的排列位置
            Phrase_Item = -9998
            ' The conjugation categories run 1..VERBPP (participe passé), see ConjugaisonFetchPC;
            ' ERROR: no conjugation loaded.
            VERBPP = 17
            [ERROR] = -1
        End Enum

        Public Enum CHAR_TYPE
            WESTEN_CHAR = 0
            CHINESE_CHAR = 1
            OTHER = 2
            SPACE = 3
            GUILLEMET = 4
        End Enum

        ''' <summary>
        ''' Online source identifiers sit in the 20000 range, well away from the DICTYPES values.
        ''' </summary>
        Public Enum OnlineLibList

            Tresor_Fr = 20001

            Wiki_Fr = 20010
            Wiki_Cn = 20014
            Wiki_En = 20015
            Wiki_Cnt = 20016
            Wiki_De = 20018

            HuDong = 20011
            Baidu = 20012
            DictCn = 20013

        End Enum


        Public Enum TalnoViaSites
            FrDic = 0 '法译图, 属于 peldatia, dehelper, eshelper
            GoDic_DE = 1
            GoDic_ES = 2
            Eudic = 3
        End Enum

        ''' <summary>
        ''' Product identifiers are sparse. AllProducts is 0 and has no case of its own in
        ''' GetSoftSiteID.
        ''' </summary>
        Public Enum TalnoViaProducts
            Peldatia = 1
            Dehelper = 9
            Eshelper = 31
            ChinoisFacile = 11
            Eudic = 23
            AllProducts = 0
        End Enum

        Public Enum OnlineDicGetMethods
            None = 0
            Online = 1
            DB = 2
        End Enum

        ''' <summary>
        ''' Maps four products to their sites; any other value, such as AllProducts (0) or 11, falls
        ''' to Case Else and gets TalnoViaSites value 0.
        ''' </summary>
        Public Shared Function GetSoftSiteID(ByVal ProductID As TalnoViaProducts) As TalnoViaSites
            Select Case ProductID
                Case TalnoViaProducts.Peldatia
                    Return TalnoViaSites.FrDic
                Case TalnoViaProducts.Dehelper
                    Return TalnoViaSites.GoDic_DE
                Case TalnoViaProducts.Eshelper
                    Return TalnoViaSites.GoDic_ES
                Case TalnoViaProducts.Eudic
                    Return TalnoViaSites.Eudic
                Case Else
                    Return TalnoViaSites.FrDic
            End Select
        End Function

    End Class

    Public Class IndexOprt
        ''' <summary>
        ''' Case-insensitive comparison under the current culture; the binary searches in
        ''' DictionaryFetchBase rely on the index being sorted in this same order.
        ''' </summary>
        Public Shared Function MyCompare(ByVal x As String, ByVal y As String) As Integer
            Return String.Compare(x, y, True)
        End Function

        ''' <summary>
        ''' Returns the text strictly between the first StartW at or after StartPos and the next
        ''' EndW, then moves StartPos onto that EndW so repeated calls walk through s. For example,
        ''' s = "a&lt;b&gt;c&lt;/b&gt;", StartW = "&lt;b&gt;", EndW = "&lt;/b&gt;", StartPos = 0:
        ''' StartW found at 1, StartPos1 = 4, EndPos = 5, result "c", StartPos becomes 5.
        ''' </summary>
        Public Shared Function GetSubStr(ByVal s As String, ByVal StartW As String, ByVal EndW As String, ByRef StartPos As Integer) As String
            Dim StartPos1 As Integer
            Dim EndPos As Integer

            ' StartPos must lie between 0 and s.Length, or IndexOf throws.
            StartPos1 = s.IndexOf(StartW, StartPos)

            '-------------------检测开始字符串是否存在--------------------------
            If StartPos1 < 0 Then
                Return Nothing '不包含开始字符串时，返回空
            Else
                StartPos1 = StartPos1 + StartW.Length '包含开始字符串时候，调整StartPos指针到开始字符串之后～
            End If
            '------------------------------------------------------------------

            '-------------------检测结尾串是否存在--------------------------
            EndPos = s.IndexOf(EndW, StartPos1)
            If EndPos < 0 Then '结尾字符串不存在，则返回一个长度为0的字符串
                Return ""
            Else
                ' StartPos is changed only on success; on both failure returns it keeps its old
                ' value.
                StartPos = EndPos '调整指针到搜索完的那个validstr的最后一个位置～
            End If
            '-----------------------------------------------------------------

            Return s.Substring(StartPos1, EndPos - StartPos1)
        End Function

        ''' <summary>
        ''' Deletes only the text between the delimiters and keeps both delimiters:
        ''' "a&lt;b&gt;c&lt;/b&gt;" becomes "a&lt;b&gt;&lt;/b&gt;". StartPos is read but never
        ''' written back.
        ''' </summary>
        Public Shared Function RemoveSubStr(ByVal s As String, ByVal StartW As String, ByVal EndW As String, ByRef StartPos As Integer) As String
            Dim StartPos1 As Integer
            Dim EndPos As Integer

            StartPos1 = s.IndexOf(StartW, StartPos)

            '-------------------检测开始字符串是否存在--------------------------
            If StartPos1 < 0 Then
                Return s
            Else
                StartPos1 = StartPos1 + StartW.Length
            End If
            '------------------------------------------------------------------

            '-------------------检测结尾串是否存在--------------------------
            EndPos = s.IndexOf(EndW, StartPos1)
            ' This test also catches EndPos = -1 (no end delimiter found).
            If EndPos < StartPos1 Then
                Return s 'Error, 必须返回原来的，表示参数不正确
            End If

            Return s.Remove(StartPos1, EndPos - StartPos1)

        End Function

        ''' <summary>
        ''' Lowercase accented letters and the ligatures become the base letter followed by a marker
        ''' (\ ^ / :), and AddAccent reverses this. Uppercase accented letters pass through
        ''' unchanged.
        ''' </summary>
        Public Shared Function RemoveAccent(ByVal WordToRemove As String) As String
            ' In VB, comparing with "" is also true for Nothing, so a Nothing input returns "".
            If WordToRemove = "" Then Return ""

            Dim str0 As String = WordToRemove.Replace("à", "a\")
            str0 = str0.Replace("â", "a^")
            str0 = str0.Replace("é", "e/")
            str0 = str0.Replace("è", "e\")
            str0 = str0.Replace("ê", "e^")
            str0 = str0.Replace("ë", "e:")
            str0 = str0.Replace("î", "i^")
            str0 = str0.Replace("ï", "i:")
            str0 = str0.Replace("ô", "o^")
            str0 = str0.Replace("ö", "o:")
            str0 = str0.Replace("û", "u^")
            str0 = str0.Replace("ù", "u\")
            str0 = str0.Replace("ü", "u:")
            str0 = str0.Replace("ç", "c\")

            str0 = str0.Replace("œ", "o\")
            str0 = str0.Replace("ß", "b\")
            str0 = str0.Replace("ä", "a:")

            Return str0
        End Function

        Public Shared Function RemoveWordEnds(ByVal OrgWord As String) As List(Of Peldatia.NormalizeItem)
            Return Peldatia.NormalizeFr.RemoveWordEnd(OrgWord)
        End Function

        ''' <summary>
        ''' Builds the accent-free, lowercase index key. For example, "Cœur" becomes "cœur", the
        ''' ligature sets hasOe, and the Replace pass yields "coeur". Unlike RemoveAccent, a Nothing
        ''' input gives back Nothing.
        ''' </summary>
        Public Shared Function RemoveAccentForIdx(ByVal WordToRemove As String) As String
            If WordToRemove Is Nothing Then
                Return Nothing
            End If

            Dim str0 As Char() = WordToRemove.ToLower.ToCharArray()

            ' Ligatures expand to two letters, which a fixed-size char array cannot hold. They are
            ' marked here and expanded after the loop, so words without ligatures skip the three
            ' Replace scans.
            Dim hasOe As Boolean = False
            For i As Integer = 0 To str0.Length - 1

                Select Case str0(i)
                    Case "à"c, "â"c, "ä"c, "á"c
                        str0(i) = "a"c
                    Case "è"c, "é"c, "ê"c, "ë"c
                        str0(i) = "e"c
                    Case "ï"c, "î"c, "í"c
                        str0(i) = "i"c
                    Case "ö"c, "ô"c, "ó"c
                        str0(i) = "o"c
                    Case "ü"c, "ù"c, "û"c, "ú"c
                        str0(i) = "u"c
                    Case "ç"c
                        str0(i) = "c"c
                    Case "ñ"c
                        str0(i) = "n"c
                    Case "œ"c, "æ"c, "ß"c
                        hasOe = True
                End Select

            Next
            Dim s As String = New String(str0)

            If hasOe Then
                s = s.Replace("œ", "oe").Replace("æ", "ae").Replace("ß", "ss")
            End If

            Return s
        End Function

        ''' <summary>
        ''' Inverse of RemoveAccent. It also decodes a/, i/, u/ and n~ into á, í, ú and ñ, which
        ''' RemoveAccent never produces.
        ''' </summary>
        Public Shared Function AddAccent(ByVal WordToAdd As String) As String
            If WordToAdd = "" Then Return ""

            Dim str0 As String = WordToAdd.Replace("a\", "à")
            str0 = str0.Replace("a^", "â")
            str0 = str0.Replace("a/", "á")
            str0 = str0.Replace("e/", "é")
            str0 = str0.Replace("e\", "è")
            str0 = str0.Replace("e^", "ê")
            str0 = str0.Replace("e:", "ë")
            str0 = str0.Replace("i^", "î")
            str0 = str0.Replace("i:", "ï")
            str0 = str0.Replace("i/", "í")
            str0 = str0.Replace("o^", "ô")
            str0 = str0.Replace("o:", "ö")
            str0 = str0.Replace("u^", "û")
            str0 = str0.Replace("u\", "ù")
            str0 = str0.Replace("u:", "ü")
            str0 = str0.Replace("u/", "ú")
            str0 = str0.Replace("c\", "ç")

            str0 = str0.Replace("o\", "œ")
            str0 = str0.Replace("a:", "ä")
            str0 = str0.Replace("b\", "ß")
            str0 = str0.Replace("n~", "ñ")

            Return str0
        End Function

        ''' <summary>
        ''' Both words are folded first, so "Été" matches the search "et" ("ete" starts with "et").
        ''' A search containing ? or * is matched with VB Like against the whole word; anything else
        ''' is a prefix test.
        ''' </summary>
        Public Shared Function IsSimilar(ByVal wOrg As String, ByVal wSearch As String) As Boolean
            wSearch = RemoveAccentForIdx(wSearch)
            wOrg = RemoveAccentForIdx(wOrg)

            Dim bRvalue As Boolean
            If InStr(wSearch, "?") > 0 OrElse InStr(wSearch, "*") > 0 Then
                '已经有通配符了，直接调用VB的字符串匹配就可以
                If wOrg Like wSearch Then
                    bRvalue = True
                Else
                    Return False
                End If
            Else
                If wOrg.StartsWith(wSearch) Then
                    bRvalue = True
                Else
                    Return False
                End If
            End If

            Return bRvalue
        End Function

        ''' <summary>
        ''' Turns the explanation tags cara, exp, eg, syno and pdox (all lowercase or all uppercase
        ''' only) into spans whose class is the tag name; "&lt;exp&gt;x&lt;/exp&gt;" becomes
        ''' &lt;span class="exp"&gt;x&lt;/span&gt;. A cara opening also gets a &lt;br&gt; before it,
        ''' and an eg closing gets a &lt;br&gt; after it.
        ''' </summary>
        Public Shared Function SolidExp(ByVal e As String) As String
            ' Nothing and "" both compare equal to Nothing in VB, so an empty string also returns
            ' Nothing.
            If e = Nothing Then Return Nothing
            ' Line breaks are dropped because the <br> tags added below supply the layout.
            e = e.Replace(vbCrLf, Nothing)

            e = e.Replace("</cara>", "</span>").Replace("</exp>", "</span>").Replace("</eg>", "</span><br>").Replace("</syno>", "</span>").Replace("</pdox>", "</span>")
            e = e.Replace("</CARA>", "</span>").Replace("</EXP>", "</span>").Replace("</EG>", "</span><br>").Replace("</SYNO>", "</span>").Replace("</PDOX>", "</span>")

            e = e.Replace("<cara>", "<br><span class=""cara"">").Replace("<exp>", "<span class=""exp"">").Replace("<eg>", "<span class=""eg"">").Replace("<syno>", "<span class=""syno"">").Replace("<pdox>", "<span class=""pdox"">")
            e = e.Replace("<CARA>", "<br><span class=""cara"">").Replace("<EXP>", "<span class=""exp"">").Replace("<EG>", "<span class=""eg"">").Replace("<SYNO>", "<span class=""syno"">").Replace("<PDOX>", "<span class=""pdox"">")
            Return e
        End Function

        ''' <summary>
        ''' Orders strings by their folded form without regard to case, so "Été" and "ete" compare
        ''' equal.
        ''' </summary>
        Public Class NoAccentIComparable
            Implements IComparer(Of String)

            Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements IComparer(Of String).Compare
                ' Debug.Assert runs only in debug builds. The comparison below depends on the
                ' current culture, which the assertion checks against the culture it names.
                Debug.Assert(CultureInfo.CurrentCulture.ToString() = "zh-CN")
                Return String.Compare(IndexOprt.RemoveAccentForIdx(x), IndexOprt.RemoveAccentForIdx(y), True)
            End Function
        End Class

    End Class
End Namespace
