' Dictionary lookup over a DataOutput store, which must be assigned to Database before any member
' but Dispose is used. GetDicIdx normalizes the word and reads one- and two-letter words straight
' from the secondary index, whose slots give the first record ID of each letter bucket. Longer
' words get a binary search that GetFindRange narrows to their two-letter bucket. GetDicData reads
' an entry and rewrites its embedded resource links to local file URLs, extracting each resource
' through ReadResource. For online data, GetDicDataAsync queues a thread-pool lookup that answers
' from a cache or over HTTP and raises OnGotExplainAsync; the shared CurrentUuid_Data makes
' results of superseded requests be dropped.
Imports System.Net
Imports System.Web
Namespace FrDataBase
	Public MustInherit Class DictionaryFetchBase
		Implements IDisposable

#Region "数据定义"
        ''' <summary>
        ''' Every member except Dispose reads this field without a null check, and Dispose sets it
        ''' to Nothing.
        ''' </summary>
        Public Database As DataOutput

        ''' <summary>
        ''' Eight characters long, which is why GetDicData strips exactly 8 characters to get the
        ''' resource name.
        ''' </summary>
        Private Const RES_PREFIX As String = "eures://"
        ''' <summary>
        ''' Built on the first GetDicData call that meets resources, then reused for the life of the
        ''' instance.
        ''' </summary>
        Private RES_PREFIX_NEW As String = Nothing
        ''' <summary>
        ''' Created lazily by InitOlnData and then shared between the caller's thread and the pool
        ''' threads of GetDicDataAsync_Thd.
        ''' </summary>
        Friend olnData As OnlineDataOutput

#End Region

        Public ReadOnly Property TotalRecordCount() As Integer
            Get
                Return Database.RecordCount
            End Get
        End Property

        Public ReadOnly Property DatabaseVersion() As String
            Get
                Return Database.Header.DICT_VERSION
            End Get
        End Property

        Public ReadOnly Property IsOnlineDict() As Boolean
            Get
                Return Database.Header.DICT_TYPE = DBEnums.DICTYPES.OnlineDic
            End Get
        End Property

        ''' <summary>
        ''' Returns True only for an exact match, with thisRec set to it. On a miss, thisRec may
        ''' still hold a nearby record from the search. With FindByIdx the folded key is compared
        ''' with Idx; otherwise the trimmed lowercase word is compared with Word.
        ''' </summary>
        Public Function GetDicIdx(ByVal WordToFind As String, ByVal FindByIdx As Boolean, ByRef thisRec As DBIndex) As Boolean
            If (WordToFind Is Nothing) Then
                Return False
            End If


            If FindByIdx = True Then
                WordToFind = IndexOprt.RemoveAccentForIdx(WordToFind.Trim)
            Else
                WordToFind = WordToFind.Trim.ToLower
            End If

            Dim fchar As Char() = WordToFind.ToCharArray() '速度优化
            Dim fci As Integer
            Dim fcj As Integer

            ' One letter a–z uses slots 0 to 25 ("b" gives 1). Two letters use slot fci*26+fcj
            ' with fci from 1, so "ab" gives 1*26+1 = 27 and the pair range is 26 to 701. Other
            ' characters fall through to the binary search.
            If WordToFind.Length = 1 Then '速度优化
                fci = Asc(fchar(0)) - 97
                If (fci >= 0) AndAlso (fci <= 25) Then
                    thisRec = GetDicIdx(Database.GetSecondIdxRecordID(fci))
                    ' A slot holds the first record of its bucket, so a one-letter word matches
                    ' only if it is that first entry.
                    Return thisRec.Word IsNot Nothing AndAlso If(FindByIdx, thisRec.Idx = WordToFind, thisRec.Word.ToLower = WordToFind)
                End If

            ElseIf WordToFind.Length = 2 Then
                fci = Asc(fchar(0)) - 96
                fcj = Asc(fchar(1)) - 97

                If (fci >= 1) AndAlso (fci <= 26) AndAlso (fcj >= 0) AndAlso (fcj <= 25) Then
                    ' A valid two-letter word never reaches the binary search: a mismatch returns
                    ' False with thisRec on the bucket's first record.
                    thisRec = Me.GetDicIdx(Database.GetSecondIdxRecordID((fci * 26 + fcj)))
                    If thisRec.Word Is Nothing Then
                        Return False
                    End If
                    If FindByIdx Then
                        Return thisRec.Idx = WordToFind
                    Else
                        Return (thisRec.Word.ToLower = WordToFind)
                    End If
                End If
            End If

            If FindByIdx Then
                Return Me.FindRecordByIdx(WordToFind, thisRec)
            Else
                Return Me.FindRecordByWord(WordToFind, thisRec)
            End If
        End Function

        ''' <summary>
        ''' Turns an unreadable record into an empty DBIndex, so callers can test .Word for Nothing
        ''' instead of the record itself.
        ''' </summary>
        Public Function GetDicIdx(ByVal RecordId As Integer) As DBIndex
            Dim SearchResult As DBIndex = Database.ReadIndex(RecordId)
            If (SearchResult Is Nothing) Then
                Return New DBIndex
            Else
                Return SearchResult
            End If
        End Function

        ''' <summary>
        ''' Binary search on Idx. After a hit it walks back so that thisRec ends on the first of a
        ''' run of equal keys: with equal keys at records 5, 6 and 7 and a hit at 6, it reads 5
        ''' (equal, continue), then 4 (smaller, stop), and returns record 5.
        ''' </summary>
        Private Function FindRecordByIdx(ByVal WordToFind As String, ByRef thisRec As DBIndex) As Boolean

            Dim FindResult As Integer
            Dim LowVal As Integer
            Dim HighVal As Integer
            Dim CurVal As Integer

            GetFindRange(WordToFind, HighVal, LowVal)
            While (HighVal >= LowVal)
                CurVal = (HighVal + LowVal) >> 1
                thisRec = Database.ReadIndex(CurVal)
                FindResult = IndexOprt.MyCompare(thisRec.Idx, WordToFind)

                If FindResult = 0 Then
                    Dim oldRec As DBIndex = thisRec
                    Do
                        CurVal -= 1
                        ' The backward walk never reads below record 2, and an empty key skips it.
                        If CurVal < 2 Then Exit Do
                        If WordToFind.Trim = "" Then Exit Do
                        thisRec = oldRec
                        oldRec = Me.GetDicIdx(CurVal)
                    Loop While (IndexOprt.MyCompare(oldRec.Idx, WordToFind) >= 0)
                    Return True
                ElseIf FindResult < 0 Then
                    LowVal = CurVal + 1
                Else
                    HighVal = CurVal - 1
                End If
            End While

            ' After a miss, if the last probe sorted before the target, step one record forward so
            ' thisRec lands on a neighbour that sorts after it.
            If FindResult < 0 Then
                If CurVal < Me.Database.RecordCount - 1 Then
                    thisRec = Me.GetDicIdx(CurVal + 1)
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' Same search on Word, but it returns the first hit without walking back, so among
        ''' duplicate words any one of them may come back.
        ''' </summary>
        Private Function FindRecordByWord(ByVal WordToFind As String, ByRef thisRec As DBIndex) As Boolean
            Dim FindResult As Integer
            Dim LowVal As Integer
            Dim HighVal As Integer
            Dim CurVal As Integer

            GetFindRange(WordToFind, HighVal, LowVal)
            While HighVal >= LowVal
                CurVal = (HighVal + LowVal) >> 1
                thisRec = Me.Database.ReadIndex(CurVal)
                FindResult = IndexOprt.MyCompare(thisRec.Word, WordToFind) '速度优化

                If FindResult = 0 Then
                    Return True
                ElseIf FindResult < 0 Then
                    LowVal = CurVal + 1
                Else
                    HighVal = CurVal - 1
                End If
            End While

            If FindResult < 0 Then
                If CurVal < Me.Database.RecordCount - 1 Then
                    thisRec = Me.GetDicIdx(CurVal + 1)
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' By default the search covers records 1 to RecordCount. For words starting with two
        ''' letters a–z it runs from the bucket's first record to the next slot's first record, both
        ''' inclusive; "abc" uses slots 27 and 28.
        ''' </summary>
        Private Sub GetFindRange(ByVal WordToFind As String, ByRef High As Integer, ByRef Low As Integer)

            Low = 1
            High = Database.RecordCount

            If WordToFind.Length >= 2 Then
                Dim FirstChar As Char() = WordToFind.ToCharArray()

                Dim fci As Integer = Asc(FirstChar(0)) - 96
                Dim fcj As Integer = Asc(FirstChar(1)) - 97

                If (fci >= 1) AndAlso (fci <= 26) AndAlso (fcj >= 0) AndAlso (fcj <= 25) Then

                    Low = Database.GetSecondIdxRecordID((fci * 26 + fcj))
                    High = Database.GetSecondIdxRecordID((fci * 26 + fcj + 1))

                End If

            End If

        End Sub

        ''' <summary>
        ''' Finds the longest dictionary word starting at nPos by growing the test string one
        ''' character at a time. It goes on while the nearest record still starts with the test
        ''' string, and remembers each exact match. With entries "ab" and "abcx" and text "abcd", it
        ''' keeps "ab" and stops once no record starts with "abcd". The exact-match test is
        ''' case-sensitive.
        ''' </summary>
        Public Function FindChsCaputreWord(ByVal WordToFind As String, ByVal nPos As Integer, ByRef thisRec As DBIndex) As Boolean
            Dim bLoop As Boolean = True
            Dim nLen As Integer
            Dim sTestWord As String
            Dim SearchResult As DBIndex
            Dim thePrevRec As DBIndex

            While bLoop
                nLen += 1
                If nLen + nPos <= WordToFind.Length Then
                    sTestWord = WordToFind.Substring(nPos, nLen)
                    Me.GetDicIdx(sTestWord, False, SearchResult)
                    If Not (nLen <= SearchResult.Word.Length AndAlso sTestWord = SearchResult.Word.Substring(0, nLen)) Then
                        bLoop = False
                    ElseIf SearchResult.Word = sTestWord Then
                        thePrevRec = SearchResult
                    End If
                Else
                    bLoop = False
                End If

            End While

            If Not (thePrevRec Is Nothing) Then
                thisRec = thePrevRec
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Returns True if the resource is already in the temp folder or is found and extracted.
        ''' The cache check uses the name before it is lowercased and trimmed. The binary search
        ''' expects resource names stored lowercase and sorted by String.Compare.
        ''' </summary>
        Public Function ReadResource(ByVal resName As String) As Boolean
            If Database.Header.RES_COUNT <= 0 Then Return False

            Dim cachedRes As String = IO.Path.Combine(Database.Header.RES_TEMP_ROOT, resName)
            If IO.File.Exists(cachedRes) Then Return True

            resName = resName.ToLower.Trim
            Dim myResIndex As ResIndex
            Dim FindResult As Integer
            Dim LowVal As Integer
            Dim HighVal As Integer
            Dim CurVal As Integer

            HighVal = Database.Header.RES_COUNT - 1
            While HighVal >= LowVal
                CurVal = (HighVal + LowVal) >> 1
                myResIndex = Database.ReadResource(CurVal)
                FindResult = String.Compare(myResIndex.ResName, resName)
                If FindResult = 0 Then
                    Database.ExtractResource(myResIndex)
                    Return True
                ElseIf FindResult < 0 Then
                    LowVal = CurVal + 1
                Else
                    HighVal = CurVal - 1
                End If
            End While
            Return False
        End Function

#Region "获取内容"
        ''' <summary>
        ''' Goes through GetDicData, so resource links are already rewritten before the DicData
        ''' default property is read.
        ''' </summary>
        Public Function GetExplainSimplify(ByVal dicIdx As DBIndex, ByVal isCut As Boolean) As String

            Dim curData As DicData = GetDicData(dicIdx)
            Return curData(isCut, DicData.EXP_TYPE.SHORT_CRE)

        End Function

        Public Function GetDicData(ByVal dicIdx As DBIndex) As DicData

            ' An index entry from another library gives an empty DicData without reading the
            ' store.
            If dicIdx.LibID <> Database.Header.DICT_ID Then
                Return New DicData
            End If

            Dim curExp As DicData = Database.ReadData(dicIdx)

            If Database.Header.RES_COUNT > 0 Then

                If RES_PREFIX_NEW Is Nothing Then
                    ' Spaces become %20 and backslashes become slashes, so the temp root forms a
                    ' file URL.
                    RES_PREFIX_NEW = "file:///" & Me.Database.Header.RES_TEMP_ROOT.Replace(" ", "%20").Replace("\", "/")
                End If

                Dim pos As Integer = curExp.Exp.IndexOf(RES_PREFIX)
                Dim posStart As Integer
                Dim resName As String, resNewName As String

                While (pos >= 0)
                    ' A link is taken to run from the prefix to the next double quote, as inside a
                    ' quoted HTML attribute.
                    posStart = curExp.Exp.IndexOf("""", pos)
                    resName = curExp.Exp.Substring(pos, posStart - pos)

                    ReadResource(resName.Substring(8))
                    resNewName = resName.Replace(RES_PREFIX, RES_PREFIX_NEW)
                    ' Replace rewrites every copy of this link at once, so the next search finds
                    ' only links not yet handled.
                    curExp.Exp = curExp.Exp.Replace(resName, resNewName)

                    pos = curExp.Exp.IndexOf(RES_PREFIX, posStart)
                End While
            End If

            Return curExp
        End Function
#End Region

#Region "网络辞典补全行为"
        ''' <summary>
        ''' Raised on a thread-pool thread; handlers that touch UI controls must marshal back to the
        ''' UI thread.
        ''' </summary>
        Public Event OnGotExplainAsync(ByVal _onlinedata As OnlineDicData)
        Public Event OnGotDicListAsync(ByVal lists() As String)

        Private Sub InitOlnData()
            olnData = New OnlineDataOutput(Me.Database.Header.XML_META)
        End Sub

        ''' <summary>
        ''' Returns at once and does nothing if the online source is not available. Recording this
        ''' Uuid as current makes any earlier request still in flight drop its result.
        ''' </summary>
        Public Sub GetDicDataAsync(ByRef data As OnlineDicData)
            If olnData Is Nothing Then InitOlnData()
            If Not olnData.Avaliable Then Return
            olnData.CurrentUuid_Data = data.Uuid

            Dim cb As New Threading.WaitCallback(AddressOf GetDicDataAsync_Thd)
            Threading.ThreadPool.QueueUserWorkItem(cb, data)
        End Sub

        ''' <summary>
        ''' A cache hit with an empty value raises nothing and does not fall back to the network.
        ''' Failures of the web request, including the 5-second timeout, are caught and ignored, so
        ''' the caller simply gets no event.
        ''' </summary>
        Private Sub GetDicDataAsync_Thd(ByVal [state] As Object)
            Dim data As OnlineDicData = DirectCast(state, OnlineDicData)
            Dim s As String
            Dim rvalue As Boolean = olnData.data_Cache.Search(data.Word, s)
            If rvalue Then
                If olnData.CurrentUuid_Data = data.Uuid AndAlso s <> Nothing Then
                    data.Explain = s
                    data.HasExplain = True
                    RaiseEvent OnGotExplainAsync(data)
                    Debug.WriteLine("async cached")
                End If
            Else
                Try
                    ' "@word" in the URL template is replaced by the word, URL-encoded in the
                    ' dictionary's own encoding. The same encoding is used to read the reply.
                    ' Each lookup keeps its own request; the shared field only lets Dispose abort the
                    ' latest.
                    Dim webReq As WebRequest = WebRequest.Create(olnData.URL_GETExp.Replace("@word", HttpUtility.UrlEncode(data.Word, olnData.dataEncoding)))
                    olnData.webReq = webReq
                    DirectCast(webReq, System.Net.HttpWebRequest).UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 6.1; en-US) AppleWebKit/533.4 (KHTML, like Gecko) Chrome/5.0.375.38 Safari/533.4"
                    webReq.Timeout = 5000 '5秒钟超时

                    Using resp As System.Net.WebResponse = webReq.GetResponse()
                        Using rs As IO.Stream = resp.GetResponseStream()
                            Using tr As New IO.StreamReader(rs, olnData.dataEncoding)
                                data.Explain = tr.ReadToEnd()

                                ' Checked again after the download, because a newer request may
                                ' have become current meanwhile.
                                If olnData.CurrentUuid_Data = data.Uuid Then

                                    rvalue = olnData.ParseExplain(data)
                                    If rvalue Then
                                        RaiseEvent OnGotExplainAsync(data)
                                    End If
                                End If
                            End Using
                        End Using
                    End Using
                    olnData.webReq = Nothing
                Catch ex As Exception
                End Try
            End If
        End Sub

#End Region

        ''' <summary>
        ''' After this call Database is Nothing, so any further lookup on this instance throws.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If olnData IsNot Nothing Then olnData.Dispose()

            If Database IsNot Nothing Then Database.Dispose()
            Database = Nothing

            GC.SuppressFinalize(Me)
        End Sub


    End Class

    Public Class DicListClass '从v8.4开始，由于实现了点读的词汇辞典，词典的数量有所增加，因此ComboBox的列表写在Peldatia之内
        ''' <summary>
        ''' 初始化一个Class
        ''' </summary>
        ''' <param name="pWordShow">辞典的介绍（会在ComboBox中显示）</param>
        ''' <param name="pRecordID">辞典所代表的ID</param>
        Public Sub New(ByVal pWordShow As String, ByVal pRecordID As Integer)
            Me.WordShow = pWordShow
            Me.RecordID = pRecordID
        End Sub

        ''' <summary>
        ''' 显示在ComboBox中的内容
        ''' </summary>
        Public WordShow As String

        ''' <summary>
        ''' 辞典的Table ID
        ''' </summary>
        Public RecordID As Integer

        ''' <summary>
        ''' List controls call ToString to draw items, so WordShow is what the user sees.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return WordShow
        End Function

    End Class

End Namespace
