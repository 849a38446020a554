' Manages the Windows dictionary libraries: the main combined database, the phrase and tree-data
' files, and any extra .eudb libraries, which are held in Libs keyed by the id read from each file
' header. It keeps two display orders, ExpOrderList for normal frames and MouseExpOrderList for
' the other frame styles, and stores them with the library list in libcfg.xml under the user data
' path. LoadLibs must run before the orders are used; BuildExpOrderList calls it itself when _Libs
' is still Nothing. An explanation request looks the word up in the main database, walks the
' chosen order and lets each library add a section to the shared HTMLLayout. Online libraries and
' full-text translation put a placeholder div in the page and fill it later through the
' OnLibGotExplainAsync event.
Imports Microsoft.Win32
Imports System.Threading
Imports System.Collections.Generic
Imports System.Xml
Imports Newtonsoft.Json
Imports System.Text
Imports system.web
Imports System.management
Imports System.io
Imports Peldatia.FrDataBase.DBEnums
Namespace FrDataBase
Partial Public Class DicLibsWindows : Inherits DicLibsBase
    ''' <summary>
    ''' Executable path handed to every DictionaryFetchPC this class constructs.
    ''' </summary>
    Public MotherExePath As String
    ''' <summary>
    ''' IsReg is passed straight to the layout builder; the fetchers are created later and lazily.
    ''' </summary>
    Public Sub New(ByVal MotherExe As String, ByVal IsReg As Boolean)
        MotherExePath = MotherExe
        HTMLLayout = New DicHTMLLayout(IsReg)
    End Sub

    ''' <summary>
    ''' Every explanation builder in this class writes into this one instance and starts with NewExp
    ''' before adding sections, and LibGotExplainAsync adds sections to it when asynchronous results
    ''' arrive.
    ''' </summary>
    Public HTMLLayout As DicHTMLLayout
#Region "Get Explain"
    ''' <summary>
    ''' Builds a mouse-capture frame that holds one section from the phrase file, filled with the
    ''' record that dbidx points at directly and not through a word lookup.
    ''' </summary>
    Public Function GetPhraseExplain(ByVal dbidx As DBIndex) As String
        HTMLLayout.NewExp(dbidx.Word, Nothing, DicHTMLLayout.ExpFrameStyle.MouseCap)
        Dim Mydat As DicData
        Mydat = PhraseFetch.GetDicData(dbidx)
        HTMLLayout.AddExpSection("FC", GetText("Lib.MainDB_OC"), Mydat.Exp)
        Return HTMLLayout.GetMergedExp()
    End Function

    Private _phraseFetch As DictionaryFetchPC
    ''' <summary>
    ''' Opens phrase.bin from the application dic folder on first access and reuses that fetcher
    ''' afterwards.
    ''' </summary>
    Public ReadOnly Property PhraseFetch() As DictionaryFetchPC
        Get
            If _phraseFetch Is Nothing Then
                _phraseFetch = New DictionaryFetchPC(ApplicationPath & "\dic\phrase.bin", MotherExePath)
            End If
            Return _phraseFetch
        End Get
    End Property

    Private _treeDataFetch As TreeDataFetchPC
    ''' <summary>
    ''' Opens TreeData.bin on first access and gives it its two HTML templates, which are built only
    ''' once, when the fetcher is created.
    ''' </summary>
    Public ReadOnly Property TreeDataFetch() As TreeDataFetchPC
        Get
            If _treeDataFetch Is Nothing Then
                _treeDataFetch = New TreeDataFetchPC(ApplicationPath & "\dic\TreeData.bin", MotherExePath)

                Dim jstr As String
                Dim MainTemple As String = GetText("HtmlTemple.RSS")
                Dim MainStyle As String
                MainStyle = System.IO.File.ReadAllText(GetMainStyleFile)
                jstr = System.IO.File.ReadAllText(ApplicationPath & "\dat\res\main.js")
                ' The main stylesheet and main.js are pasted into the template at its two
                ' placeholder markers, so the page needs no external CSS or script files.
                MainTemple = MainTemple.Replace("<!--cssstyle-->", MainStyle).Replace("//_extra_javascript", jstr)

                _treeDataFetch.DicHTMLTemple = MainTemple
                _treeDataFetch.DicHTMLTemple2 = GetText("HtmlTemple.RSSPrefix")
            End If
            Return _treeDataFetch
        End Get
    End Property
#End Region

#Region "LoadLibs"
    ''' <summary>
    ''' Replaces both dictionaries outright, so a second call drops every fetcher held before
    ''' without disposing it here.
    ''' </summary>
    Public Overrides Sub LoadLibs(Optional ByVal Reload As Boolean = False)
        _Libs = New Dictionary(Of Integer, DictionaryFetchBase)
        _LibInfos = New Dictionary(Of Integer, DicInfo)
        
        ' The main file must carry DICT_MainDICFileID in its header, because LoadLib rejects a
        ' header id that differs from the requested one; without it nothing can be shown, so an
        ' exception is thrown.
        If Not LoadLib(ApplicationPath & "\dic\combined.bin", DICT_MainDICFileID) Then
            Throw New Exception("主词库读取错误")
        End If

        ' A missing or unreadable libcfg.xml makes ReGenDicLibCfg rebuild the orders from the
        ' files found on disk and save a fresh config.
        If Not LoadLibConfig() Then
            ReGenDicLibCfg()
        End If
    End Sub

    ''' <summary>
    ''' dicId works both ways: pass UNKNOWN_DICID to accept any header id, or a specific id that the
    ''' header must match. On success it is overwritten with the header id.
    ''' </summary>
    Public Overrides Function LoadLib(ByVal DicPath As String, ByRef dicId As Integer) As Boolean
        ' A missing file skips the whole load and goes straight to the clean-up of the order lists
        ' below.
        Dim result As Boolean = File.Exists(DicPath)
        Try
            If result Then
                result = False
                Dim frfetchbase As DictionaryFetchBase
                frfetchbase = New DictionaryFetchPC(DicPath, MotherExePath)
                If frfetchbase Is Nothing Then
                    Return False
                End If
                Dim num As Integer = frfetchbase.Database.Header.DICT_ID
                ' A header without an id cannot be keyed in Libs, so the fetcher is released and
                ' the load fails.
                If num = UNKNOWN_DICID Then
                    frfetchbase.Dispose()
                    Return False
                End If
                ' Only two product id values are accepted; any other file is closed and refused.
                If Not (frfetchbase.Database.Header.PRODUCT_ID = TalnoViaProducts.Peldatia OrElse frfetchbase.Database.Header.PRODUCT_ID = TalnoViaProducts.AllProducts) Then
                    frfetchbase.Dispose()
                    Return False
                End If

                ' The header id is checked against the requested id, and an id already present in
                ' _Libs is refused, so a second file with the same id is disposed instead of
                ' replacing the first.
                If (num = dicId OrElse dicId = UNKNOWN_DICID) AndAlso (Not _Libs.ContainsKey(num)) Then
                    Libs.Add(num, frfetchbase)
                    ' Only online libraries get the async handler, because only they answer
                    ' through GetDicDataAsync in GetLibHtml.
                    If frfetchbase.IsOnlineDict Then
                        AddHandler frfetchbase.OnGotExplainAsync, AddressOf LibGotExplainAsync
                    End If
                    dicId = num
                    result = True
                Else
                    frfetchbase.Dispose()
                End If
            End If
            ' When a specific id fails to load it is dropped from both display orders, so
            ' GetLibHtml is never asked for a library that is not in Libs. A failed call made with
            ' UNKNOWN_DICID changes no order.
            If (Not result) AndAlso (Not dicId = UNKNOWN_DICID) Then
                ExpOrderList.Remove(dicId)
                MouseExpOrderList.Remove(dicId)
            End If
            Return result
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes a user library from the orders, the info table and Libs, then deletes its file.
    ''' </summary>
    Public Function DeleteLib(ByVal DicId As Integer) As Boolean
        Dim ifo As DicInfo = GetDicInfo(DicId)
        ' Ids below 1, the main file and unknown ids are never deleted. For example
        ' GetDicInfo(MainDB.IMAGE) yields a negative id and is refused here.
        If ifo.LibID < 1 OrElse ifo.LibID = DICT_MainDICFileID OrElse ifo.LibID = UNKNOWN_DICID Then
            Return False
        End If
        ' Files under the application folder are bundled and are refused. Both overloads check
        ' this, because the path overload can also be called on its own.
        If ifo.DicPath.Contains(ApplicationPath) Then
            Return False
        End If
        ExpOrderList.Remove(ifo.LibID)
        MouseExpOrderList.Remove(ifo.LibID)
        _LibInfos.Remove(ifo.LibID)
        ' The fetcher is disposed before the file is deleted, so the file handle is released
        ' first.
        If Libs.ContainsKey(ifo.LibID) Then
            Libs(ifo.LibID).Dispose()
            Libs.Remove(ifo.LibID)
        End If
        Return DeleteLib(ifo.DicPath)
    End Function
    ''' <summary>
    ''' Loops until the delete succeeds; each failure asks the user, and only a Cancel answer ends
    ''' the loop with False, while any other answer retries.
    ''' </summary>
    Public Function DeleteLib(ByVal DicPath As String) As Boolean
        If DicPath.Contains(ApplicationPath) Then
            Return False
        End If
        While True
            Try
                System.IO.File.Delete(DicPath)
                Return True
            Catch ex As Exception
                If MsgBox(GetText("Config.DicLib.DelMsg2"), vbOKCancel + vbYesNo + vbQuestion + vbCritical, "法语助手 ") = vbCancel Then
                    Return False
                End If
            End Try
        End While
    End Function
    ''' <summary>
    ''' Copies a library file into the user data folder as "&lt;LibID&gt;.eudb", opens the copy and
    ''' registers it in both tables and, if asked, in the two orders. The user is told the result by
    ''' a message box.
    ''' </summary>
    Public Function AddLib(ByVal orgIfo As DicInfo, ByVal AddExp As Boolean, ByVal AddMouse As Boolean) As Boolean
        Try
            Dim bOverWrite As Boolean = False
            ' Example: a library with LibID 1234 is copied to <user data>\1234.eudb, so installing
            ' the same id again hits the same path.
            Dim libPath As String = System.IO.Path.Combine(myUserAppDataPath, orgIfo.LibID.ToString + ".eudb")
            If System.IO.File.Exists(libPath) Then
                ' An existing copy is first removed through DeleteLib(id), which disposes its
                ' fetcher and drops it from the orders, and the new copy then overwrites the file.
                DeleteLib(orgIfo.LibID)
                bOverWrite = True
            End If
            System.IO.File.Copy(orgIfo.DicPath, libPath, True)
            Dim FrFetch As New DictionaryFetchPC(libPath, MotherExePath)
            ' The registered id comes from the copied file's header, not from orgIfo, so the table
            ' key follows the file contents.
            Dim ifo As DicInfo = FrFetch.Database.GetDicInfo
            ' Dictionary.Add throws on a key that is already present; the catch below turns that
            ' into the failure message and a False result.
            Libs.Add(ifo.LibID, FrFetch)
            _LibInfos.Add(ifo.LibID, ifo)
            If AddExp Then
                ExpOrderList.Add(ifo.LibID)
            End If
            If AddMouse Then
                MouseExpOrderList.Add(ifo.LibID)
            End If
            If bOverWrite Then
                MsgBox(ifo.DicName & GetText("FrmAddDict.Msg3") & ifo.DicVersion.ToString(), MsgBoxStyle.Information, "法语助手 ")
            Else
                MsgBox(GetText("FrmAddDict.Msg1"), MsgBoxStyle.Information, "法语助手 ")
            End If
            Return True
        Catch ex As Exception
            MsgBox(GetText("FrmAddDict.Msg2"), MsgBoxStyle.Exclamation, "法语助手 ")
            Return False
        End Try

    End Function
#End Region

#Region "Save/Load lib config info"
    ''' <summary>
    ''' Restores the orders and the library list from libcfg.xml. It returns False when the file is
    ''' missing and, after deleting the file, on any parse error, so LoadLibs will regenerate it.
    ''' </summary>
    Private Function LoadLibConfig() As Boolean
        If Not System.IO.File.Exists(myUserAppDataPath & "\libcfg.xml") Then Return False
        Dim xmldoc As New XmlDocument
        ' With no resolver, the document cannot pull in external entities or DTDs while it loads.
        xmldoc.XmlResolver = Nothing
        Dim xmlitem As XmlNodeList
        Try
            xmldoc.Load(myUserAppDataPath & "\libcfg.xml")
            ' The expected layout is an Eudic_LibConfig root holding expOrder, mouseOrder and
            ' libList, each a list of item elements that carry a libID attribute.
            xmlitem = xmldoc.SelectNodes("/Eudic_LibConfig/expOrder/item")
            If xmlitem Is Nothing Then Return False
            Dim libID As Integer
            ExpOrderList = New List(Of Integer)
            For i As Integer = 0 To xmlitem.Count - 1
                ' An item without a libID attribute throws NullReferenceException, which reaches
                ' the catch and deletes the file. A value that is not a number is skipped quietly.
                If Integer.TryParse(xmlitem.Item(i).Attributes("libID").Value, libID) Then
                    ' Duplicate and unknown ids are dropped, so each id appears at most once in an
                    ' order.
                    If libID <> UNKNOWN_DICID AndAlso (Not ExpOrderList.Contains(libID)) Then
                        ExpOrderList.Add(libID)
                    End If
                End If
            Next

            xmlitem = xmldoc.SelectNodes("/Eudic_LibConfig/mouseOrder/item")
            If xmlitem Is Nothing Then Return False
            MouseExpOrderList = New List(Of Integer)
            For i As Integer = 0 To xmlitem.Count - 1
                If Integer.TryParse(xmlitem.Item(i).Attributes("libID").Value, libID) Then
                    If libID <> UNKNOWN_DICID AndAlso (Not MouseExpOrderList.Contains(libID)) Then
                        MouseExpOrderList.Add(libID)
                    End If
                End If
            Next

            ' libList items also carry path and visible; only those three fields are stored, and
            ' the rest of each DicInfo is read back from the library.
            xmlitem = xmldoc.SelectNodes("/Eudic_LibConfig/libList/item")
            If xmlitem Is Nothing Then Return False
            _LibInfos = New Dictionary(Of Integer, DicInfo)
            Dim orgIfo As DicInfo
            Dim orgLibId As Integer
            For i As Integer = 0 To xmlitem.Count - 1
                If Integer.TryParse(xmlitem.Item(i).Attributes("libID").Value, orgLibId) Then
                    orgIfo = New DicInfo
                    orgIfo.LibID = orgLibId
                    orgIfo.DicPath = xmlitem.Item(i).Attributes("path").Value
                    ' Boolean.Parse accepts the "True" and "False" text that SaveLibConfig writes
                    ' with Boolean.ToString; any other text throws and discards the whole config.
                    orgIfo.IsVisible = Boolean.Parse(xmlitem.Item(i).Attributes("visible").Value)

                    ' Only visible libraries are opened. LoadLib's ByRef argument replaces
                    ' orgIfo.LibID with the header id. The image section (-6) lives in the main
                    ' file, which is already open.
                    If orgIfo.IsVisible Then
                        '必须重新读取完整ifo, 因为在libcfg中只保存此三项, 主要是为了减小libcfg.xml的大小方便阅读
                        If orgIfo.LibID = MainDB.IMAGE OrElse LoadLib(orgIfo.DicPath, orgIfo.LibID) Then
                            ' The key is the id returned by LoadLib, so a file whose header id
                            ' differs from the stored libID is refused rather than registered
                            ' under the stale id.
                            _LibInfos.Add(orgIfo.LibID, GetDicInfo(orgIfo.LibID))
                        End If
                    Else
                        ' The stored three-field entry is added first. If GetDicInfo then returns
                        ' a known id, that fuller info replaces it, still marked hidden, and the
                        ' library is not opened.
                        _LibInfos.Add(orgIfo.LibID, orgIfo)
                        orgIfo = GetDicInfo(orgIfo.LibID)
                        orgIfo.IsVisible = False
                        If orgIfo.LibID <> UNKNOWN_DICID Then
                            _LibInfos(orgIfo.LibID) = orgIfo
                        End If
                    End If
                End If
            Next

            ' Id -6 is appended to the explanation order whenever the lib list lacks it and the
            ' order does not have it yet. This is why DisableImageDict keeps a hidden -6 entry
            ' instead of removing it.
            If Not _LibInfos.ContainsKey(MainDB.IMAGE) Then
                ' GetDicInfo supplies the entry under the fixed MainDB.IMAGE key.
                _LibInfos.Add(MainDB.IMAGE, GetDicInfo(MainDB.IMAGE))
                If Not ExpOrderList.Contains(MainDB.IMAGE) Then ExpOrderList.Add(MainDB.IMAGE)
            End If
            xmldoc = Nothing
            Return True
        Catch ex As Exception
            ' Deleting the broken file makes the next start take the regeneration path instead of
            ' failing again.
            IO.File.Delete(myUserAppDataPath & "\libcfg.xml")
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Hides the image section from the normal order and saves at once. Keeping a hidden entry in
    ''' the library list stops LoadLibConfig from adding it back to the order on the next start.
    ''' </summary>
    Public Sub DisableImageDict()
        ExpOrderList.Remove(MainDB.IMAGE)
        If Not _LibInfos.ContainsKey(MainDB.IMAGE) Then
            _LibInfos.Add(MainDB.IMAGE, GetDicInfo(MainDB.IMAGE))
        End If
        _LibInfos(MainDB.IMAGE).IsVisible = False
        SaveLibConfig()
    End Sub
    ''' <summary>
    ''' Writes the three lists in the layout that LoadLibConfig reads back, overwriting the whole
    ''' file. Any exception gives False.
    ''' </summary>
    Public Function SaveLibConfig() As Boolean
        Try
            Dim xmlW As XmlTextWriter = New XmlTextWriter(myUserAppDataPath & "\libcfg.xml", System.Text.Encoding.UTF8)
            xmlW.WriteStartDocument()
            xmlW.WriteStartElement("Eudic_LibConfig")
            ' The version and language attributes are written for the file only; LoadLibConfig
            ' does not read them.
            xmlW.WriteAttributeString("FileVersion", "1.0")
            xmlW.WriteAttributeString("Language", "fr")

            'build expOrder
            xmlW.WriteStartElement("expOrder")

            For i As Integer = 0 To ExpOrderList.Count - 1
                xmlW.WriteStartElement("item")
                xmlW.WriteAttributeString("libID", ExpOrderList.Item(i).ToString())
                xmlW.WriteEndElement()
            Next
            xmlW.WriteEndElement()

            'build mouseOrder
            xmlW.WriteStartElement("mouseOrder")
            For i As Integer = 0 To MouseExpOrderList.Count - 1
                xmlW.WriteStartElement("item")
                xmlW.WriteAttributeString("libID", MouseExpOrderList.Item(i).ToString())
                xmlW.WriteEndElement()
            Next
            xmlW.WriteEndElement()


            'build libList
            xmlW.WriteStartElement("libList")
            ' Every known library is written, hidden ones included, so hidden libraries keep their
            ' path and id across restarts.
            For Each ifo As DicInfo In _LibInfos.Values
                xmlW.WriteStartElement("item")
                xmlW.WriteAttributeString("libID", ifo.LibID.ToString())
                xmlW.WriteAttributeString("path", ifo.DicPath)
                ' Boolean.ToString writes "True" or "False", the forms Boolean.Parse accepts on
                ' load.
                xmlW.WriteAttributeString("visible", ifo.IsVisible.ToString())
                xmlW.WriteEndElement()
            Next
            xmlW.WriteEndElement()

            xmlW.WriteEndElement()
            xmlW.WriteEndDocument()
            xmlW.Close()

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds a default configuration from the files on disk. The scans fill Libs and _LibInfos,
    ''' and both orders are then rebuilt from fixed main-database sections followed by the loaded
    ''' libraries.
    ''' </summary>
    Private Sub ReGenDicLibCfg()
        ExpOrderList = New List(Of Integer)
        MouseExpOrderList = New List(Of Integer)

        ' Bundled libraries are scanned before user libraries. Scanning also appends to
        ' ExpOrderList, which is why that list is cleared afterwards.
        SearchNewLibs(ApplicationPath & "\dic")
        SearchNewLibs(myUserAppDataPath)

        ExpOrderList.Clear()
        ExpOrderList.Add(MainDB.FC)
        ExpOrderList.Add(MainDB.SPEC)
        ExpOrderList.Add(MainDB.SYN)
        ExpOrderList.Add(MainDB.FF)
        ExpOrderList.Add(MainDB.FE)
        ' The image section is put only in the normal order; the mouse order below leaves it out.
        ExpOrderList.Add(MainDB.IMAGE)

        MouseExpOrderList.Add(MainDB.FC)
        MouseExpOrderList.Add(MainDB.SPEC)
        MouseExpOrderList.Add(MainDB.SYN)
        MouseExpOrderList.Add(MainDB.FF)
        MouseExpOrderList.Add(MainDB.FE)

        For Each libID As Integer In Libs.Keys
            ' The main file is not a section of its own: its content appears through the MainDB
            ' section ids above.
            If libID = DICT_MainDICFileID Then
                Continue For
            End If

            ExpOrderList.Add(libID)
            MouseExpOrderList.Add(libID)
        Next
        SaveLibConfig()
    End Sub
    ''' <summary>
    ''' Applies the orders chosen in the settings UI. Entries marked hidden are left out, a library
    ''' counts as visible when it appears in either order, and the result is saved.
    ''' </summary>
    Public Sub ReGenDicLibCfg(ByVal expOrder As List(Of DicInfo), ByVal mouseOrder As List(Of DicInfo))
        ExpOrderList.Clear()
        For idx As Integer = 0 To expOrder.Count - 1
            If expOrder(idx).IsVisible Then
                ExpOrderList.Add(expOrder(idx).LibID)
            End If
        Next

        MouseExpOrderList.Clear()
        For idx As Integer = 0 To mouseOrder.Count - 1
            If mouseOrder(idx).IsVisible Then
                MouseExpOrderList.Add(mouseOrder(idx).LibID)
            End If
        Next

        ' Hidden libraries keep their info entry, so they are still saved in libList, but their
        ' fetchers are disposed and taken out of Libs to free the open files.
        For Each ifo As DicInfo In _LibInfos.Values
            Dim bIsVisible As Boolean = False
            If ExpOrderList.Contains(ifo.LibID) OrElse MouseExpOrderList.Contains(ifo.LibID) Then
                bIsVisible = True
            End If

            ifo.IsVisible = bIsVisible

            If Not bIsVisible Then
                If Libs.ContainsKey(ifo.LibID) Then
                    Libs(ifo.LibID).Dispose()
                    Libs.Remove(ifo.LibID)
                End If
            End If
        Next

        SaveLibConfig()
    End Sub
    ''' <summary>
    ''' Loads every .eudb file in DirPath whose path is not already in _LibInfos. The match is an
    ''' exact string comparison, so the same file reached through a differently written path would
    ''' be loaded again.
    ''' </summary>
    Private Sub SearchNewLibs(ByVal DirPath As String)
        Dim pattern As String = "*.eudb"
        Try
            Dim dbPaths() As String = Directory.GetFiles(DirPath, pattern)
            Dim dbLoaded As Boolean
            Dim curInfo As DicInfo
            For i As Integer = 0 To dbPaths.Length - 1
                dbLoaded = False
                For Each curInfo In _LibInfos.Values
                    If curInfo.DicPath = dbPaths(i) Then
                        dbLoaded = True
                        Exit For
                    End If
                Next
                If Not dbLoaded Then
                    Dim LibId As Integer = UNKNOWN_DICID
                    ' UNKNOWN_DICID lets the header decide the id. A new library is appended to
                    ' the normal order only, not to the mouse order.
                    If LoadLib(dbPaths(i), LibId) Then
                        If Not ExpOrderList.Contains(LibId) Then
                            ExpOrderList.Add(LibId)
                        End If
                        _LibInfos.Add(LibId, GetDicInfo(LibId))
                    End If
                End If
            Next
        Catch ex As Exception
            Debug.WriteLine(ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Fills the two caller lists for the settings UI: visible libraries in their current order
    ''' first, then every other known library appended with IsVisible set to False. Libraries must
    ''' already be loaded, and new files on disk are picked up first.
    ''' </summary>
    Public Sub BuildExpOrderList(ByVal expOrder As List(Of DicInfo), ByVal mouseOrder As List(Of DicInfo))
        '由于托盘翻译/单线程翻译使用翻译, 而翻译需要从数据库中获取lib信息
        '故, 可能出现使用翻译窗口前 PhraseFetch/TreeDataFetch 都已初始化确没有初始化 _libs, 这种状况时使用LoadLibs(false)
        expOrder.Clear()
        mouseOrder.Clear()

        If _Libs Is Nothing Then
            LoadLibs()
        End If
        SearchNewLibs(ApplicationPath & "\dic")
        SearchNewLibs(myUserAppDataPath)

        Dim ifo As DicInfo
        ' Ids that GetDicInfo cannot resolve come back as UNKNOWN_DICID and are skipped, so stale
        ' ids in the order do not reach the UI.
        For idx As Integer = 0 To ExpOrderList.Count - 1
            ifo = GetDicInfo(ExpOrderList(idx))
            If ifo.LibID <> UNKNOWN_DICID Then
                expOrder.Add(ifo)
            End If
        Next
        Dim mouseExp As DicInfo
        For idx As Integer = 0 To MouseExpOrderList.Count - 1
            mouseExp = GetDicInfo(MouseExpOrderList(idx))
            If mouseExp.LibID <> UNKNOWN_DICID Then
                mouseOrder.Add(mouseExp)
            End If
        Next

        ' The main-database sections are offered as hidden items in both lists, so the user can
        ' enable them even after removing them from an order.
        InsertInvisibleDicItem(MainDB.FC, expOrder)
        InsertInvisibleDicItem(MainDB.FC, mouseOrder)

        InsertInvisibleDicItem(MainDB.FF, expOrder)
        InsertInvisibleDicItem(MainDB.FF, mouseOrder)

        InsertInvisibleDicItem(MainDB.FE, expOrder)
        InsertInvisibleDicItem(MainDB.FE, mouseOrder)

        InsertInvisibleDicItem(MainDB.SYN, expOrder)
        InsertInvisibleDicItem(MainDB.SYN, mouseOrder)

        InsertInvisibleDicItem(MainDB.SPEC, expOrder)
        InsertInvisibleDicItem(MainDB.SPEC, mouseOrder)

        ' The image section is offered only in the normal list, matching ReGenDicLibCfg, which
        ' never puts it in the mouse order.
        InsertInvisibleDicItem(MainDB.IMAGE, expOrder)

        For Each ifo In _LibInfos.Values
            InsertInvisibleDicItem(ifo.LibID, expOrder)
            InsertInvisibleDicItem(ifo.LibID, mouseOrder)
        Next
    End Sub
    ''' <summary>
    ''' Appends DicID as a hidden item unless it is the main file, is already in the list, or cannot
    ''' be resolved by GetDicInfo. The presence check keeps each id in the list only once.
    ''' </summary>
    Private Sub InsertInvisibleDicItem(ByVal DicID As Integer, ByRef ifoList As List(Of DicInfo))
        If DicID = DICT_MainDICFileID OrElse ifoList Is Nothing Then
            Return
        End If

        Dim found As Boolean = False
        For Each d As DicInfo In ifoList
            If d.LibID = DicID Then
                found = True
                Exit For
            End If
        Next

        If Not found Then
            Dim ifo As DicInfo = GetDicInfo(DicID)
            If ifo.LibID <> UNKNOWN_DICID Then
                ifo.IsVisible = False
                ifoList.Add(ifo)
            End If
        End If
    End Sub
    ''' <summary>
    ''' 获取用户自己添加的词条
    ''' </summary>
    Public Function GetCustomDicExplain(ByVal word As String, ByVal exp As String) As String
        ' Shows user-written text as a single section in a normal frame, without touching any
        ' library.
        HTMLLayout.NewExp(word, Nothing, DicHTMLLayout.ExpFrameStyle.Normal)
        HTMLLayout.AddExpSection("DicCus", "我添加的解释", exp)
        Return HTMLLayout.GetMergedExp()
    End Function

    ''' <summary>
    ''' Returns the plain explanation text, not HTML. Conjugation and custom entries give Nothing,
    ''' while a missing phrase or an unloaded library gives an empty string.
    ''' </summary>
    Public Function GetExplainSimplify(ByVal dbidx As DBIndex) As String
        Dim fetchb As DictionaryFetchBase = Nothing
        Select Case dbidx.RecordType
            Case DBEnums.RecordItem_TYPE.Phrase_Item
                Dim idx As DBIndex = Nothing
                ' The phrase file is searched by the word, not by dbidx itself; when the word is
                ' not found, control falls through to the empty result.
                If PhraseFetch.GetDicIdx(dbidx.Word, False, idx) Then
                    Dim expData As DicData = PhraseFetch.GetDicData(idx)
                    Return expData.Exp
                End If
            Case DBEnums.RecordItem_TYPE.CONJUGAISON_Item
                Return Nothing
            Case DBEnums.RecordItem_TYPE.CUSTOMDIC_Item
                Return Nothing
            Case Else
                If Libs.TryGetValue(dbidx.LibID, fetchb) Then
                    Return fetchb.GetExplainSimplify(dbidx, False)
                End If
        End Select
        Return ""
    End Function

    Public Function GetHTMLExplain(ByVal dbidx As DBIndex, ByVal canPostAsyncData As ManualResetEvent) As String

        Return GetHTMLExplain(dbidx, DicHTMLLayout.ExpFrameStyle.Normal, False, canPostAsyncData)
    End Function
    Public Function GetHTMLExplain(ByVal dbidx As DBIndex, ByVal expFrameStyle As DicHTMLLayout.ExpFrameStyle, ByVal Mouse_ShowFirstExplain As Boolean, ByVal canPostAsyncData As ManualResetEvent) As String
        Return GetHTMLExplain(dbidx, expFrameStyle, Mouse_ShowFirstExplain, False, canPostAsyncData)
    End Function
    ''' <summary>
    ''' The event is reset unless this is an export, so waiters are held back until it is set again.
    ''' Export calls leave it as it was.
    ''' </summary>
    Public Function GetHTMLExplain(ByVal dbidx As DBIndex, ByVal expFrameStyle As DicHTMLLayout.ExpFrameStyle, ByVal Mouse_ShowFirstExplain As Boolean, ByVal GetExportExp As Boolean, ByVal canPostAsyncData As ManualResetEvent) As String
        If Not GetExportExp Then
            canPostAsyncData.Reset()
        End If

        Dim expOrderToUse As List(Of Integer)
        Dim Mydat As DicData = Nothing
        Dim result As Boolean = True

        ' An index from another library is mapped to the main database by its word. When the word
        ' is missing there, Mydat stays Nothing and GetLibHtml skips every main-database section
        ' and the DICT_LjDICFileID section.
        If dbidx.LibID <> DICT_MainDICFileID Then
            Dim dbidx2 As DBIndex = Nothing
            If MainDataBase.GetDicIdx(dbidx.Word, False, dbidx2) Then
                dbidx = dbidx2
            Else
                result = False
            End If
        End If

        If result Then
            Mydat = MainDataBase.GetDicData(dbidx)
            HTMLLayout.NewExp(Mydat.Word, Mydat.ExpPhonitic, expFrameStyle)
        Else
            HTMLLayout.NewExp(dbidx.Word, Nothing, expFrameStyle)
        End If
        ' Normal frames use the normal order, and every other frame style uses the mouse order.
        If expFrameStyle = DicHTMLLayout.ExpFrameStyle.Normal Then
            expOrderToUse = ExpOrderList
        Else
            expOrderToUse = MouseExpOrderList
        End If

        Dim libidx As Integer
        For i As Integer = 0 To expOrderToUse.Count - 1
            libidx = expOrderToUse.Item(i)
            GetLibHtml(libidx, dbidx, Mydat, expFrameStyle)
            ' In mouse-capture mode with show-first set, the walk stops after the first library
            ' that produced any section, so only one explanation is shown.
            If expFrameStyle = DicHTMLLayout.ExpFrameStyle.MouseCap AndAlso Mouse_ShowFirstExplain AndAlso HTMLLayout.DicSections <> "" Then
                Exit For
            End If
        Next

        If GetExportExp Then
            Return HTMLLayout.GetExportExp()
        End If
        Return HTMLLayout.GetMergedExp()
    End Function

    ''' <summary>
    ''' Shows one library's explanation for a popup, starting at position idx in the mouse order and
    ''' moving forward or backward until some library produces a section. idx is passed by reference
    ''' and returns the position where the walk stopped.
    ''' </summary>
    Public Function GetHtmlExplainByLibIndex(ByRef idx As Integer, ByVal dbidx As DBIndex, ByVal Forward As Boolean) As String
        Dim Mydat As DicData = Nothing
        Dim result As Boolean = True

        If dbidx.LibID <> DICT_MainDICFileID Then
            Dim dbidx2 As DBIndex = Nothing
            If MainDataBase.GetDicIdx(dbidx.Word, False, dbidx2) Then
                dbidx = dbidx2
            Else
                result = False
            End If
        End If

        If result Then Mydat = MainDataBase.GetDicData(dbidx)
        HTMLLayout.NewExp(dbidx.Word, Nothing, DicHTMLLayout.ExpFrameStyle.MouseDicDiv)

        ' idx is clamped to a valid position. Example: with 5 libraries and idx 7 it becomes 4; a
        ' forward walk with no hits then leaves idx at 5, and a backward walk with no hits leaves
        ' it at -1.
        idx = Math.Max(0, idx)
        idx = Math.Min(idx, MouseExpOrderList.Count - 1)

        ' An empty mouse order leaves idx at -1, where neither loop reads the list.
        If Forward AndAlso idx >= 0 Then
            ' The loop uses idx itself as its counter, so the caller sees the position of the
            ' library that answered.
            For idx = idx To MouseExpOrderList.Count - 1
                GetLibHtml(MouseExpOrderList(idx), dbidx, Mydat, DicHTMLLayout.ExpFrameStyle.MouseDicDiv)
                If HTMLLayout.DicSections.Length > 0 Then Exit For
            Next
        Else
            For idx = idx To 0 Step -1
                GetLibHtml(MouseExpOrderList(idx), dbidx, Mydat, DicHTMLLayout.ExpFrameStyle.MouseDicDiv)
                If HTMLLayout.DicSections.Length > 0 Then Exit For
            Next
        End If


        Return HTMLLayout.GetMergedExp()
    End Function

    ''' <summary>
    ''' Adds the section for one library id. Non-positive ids and the main file id read from the
    ''' main record, the DICT_LjDICFileID library also reads from the main record, online libraries
    ''' get an async placeholder, and other libraries are looked up by word. A library that is not
    ''' in Libs adds nothing.
    ''' </summary>
    Private Sub GetLibHtml(ByVal _LibID As Integer, ByRef dbidx As DBIndex, ByRef _mainData As DicData, ByVal expFrameStyle As DicHTMLLayout.ExpFrameStyle)
        If _LibID <= 0 OrElse _LibID = DICT_MainDICFileID Then
            If _mainData Is Nothing Then
                Return
            End If

            ' Non-positive ids not listed here, MainDB.IMAGE among them, add nothing in this
            ' method.
            Select Case _LibID
                Case MainDB.FC
                    HTMLLayout.AddExpSection("FC", GetText("Lib.MainDB_OC"), _mainData.ExpFC)
                Case MainDB.FE
                    HTMLLayout.AddExpSection("FE", GetText("Lib.MainDB_OE"), _mainData.ExpFE)
                Case MainDB.FF
                    HTMLLayout.AddExpSection("FF", GetText("Lib.MainDB_OO"), _mainData.ExpFF)
                Case MainDB.SYN
                    HTMLLayout.AddExpSection("SYN", GetText("Lib.MainDB_SYN"), _mainData.ExpSyn)
                Case MainDB.SPEC
                    HTMLLayout.AddExpSection("SPEC", GetText("Lib.MainDB_SPEC"), _mainData.ExpSpec)
            End Select
        Else
            If _LibID = DICT_LjDICFileID Then
                If _mainData Is Nothing Then
                    Return
                End If

                Dim _fetch As DictionaryFetchBase
                If Libs.TryGetValue(_LibID, _fetch) Then
                    ' The DICT_LjDICFileID section text comes from the main record's ExpLJ; the
                    ' library itself supplies only the section title, and it must still be loaded.
                    Dim ljList As String = _mainData.ExpLJ
                    If ljList <> "" Then
                        HTMLLayout.AddExpSection("ID" + _LibID.ToString, _fetch.Database.GetDicInfo.DicName, ljList)
                    End If
                End If

            Else
                Dim _fetch As DictionaryFetchBase
                If Libs.TryGetValue(_LibID, _fetch) Then
                    If _fetch.IsOnlineDict Then
                        Dim bForceReDown As Boolean = False
                        ' Every frame style other than Normal forces a fresh download.
                        If expFrameStyle <> DicHTMLLayout.ExpFrameStyle.Normal Then
                            bForceReDown = True
                        End If

                        Dim olnDat As New OnlineDicData(_LibID, _fetch.Database.GetDicInfo.DicName, dbidx.Word, bForceReDown)
                        ' The placeholder is keyed by the request's Uuid, and LibGotExplainAsync
                        ' later adds the real section under that same key when the result arrives.
                        HTMLLayout.AddAsyncSection(olnDat.Uuid)
                        _fetch.GetDicDataAsync(olnDat)
                    Else
                        ' When the index already belongs to this library it is read directly;
                        ' otherwise the word is looked up again, because an index is only valid in
                        ' its own library.
                        If dbidx.LibID = _LibID Then
                            Dim exp As DicData = _fetch.GetDicData(dbidx)
                            If exp.Exp <> "" Then
                                HTMLLayout.AddExpSection("ID" + _LibID.ToString, _fetch.Database.GetDicInfo.DicName, exp.Exp)
                            End If
                        Else
                            Dim exp As DicData
                            Dim _idx As DBIndex = Nothing
                            If _fetch.GetDicIdx(dbidx.Word, False, _idx) Then
                                exp = _fetch.GetDicData(_idx)
                                If exp.Exp <> "" Then
                                    ' Only library id 1020 gets the header text and the saved
                                    ' option string inserted before its section is added.
                                    If _LibID = 1020 Then
                                        SetOfflineTresorHead(exp.Exp, _fetch)
                                    End If
                                    HTMLLayout.AddExpSection("ID" + _LibID.ToString, _fetch.Database.GetDicInfo.DicName, exp.Exp)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub SetOfflineTresorHead(ByRef exp As String, ByRef thisFetch As DictionaryFetchBase)
        Dim strs As String = SystemCtrl.RegReadData_User("Software\Francophonie\Peldatia\Miscellaneous", "tresor_idx", "0,0,0,0,0,0").ToString()
        exp = thisFetch.Database.Header.XML_META & exp
        exp = exp.Replace("@tlfoptidx", strs)
    End Sub
    Public Sub SetTresorSetting(ByVal setting As String)
        SystemCtrl.RegWriteData_User("Software\Francophonie\Peldatia\Miscellaneous", "tresor_idx", setting)
    End Sub
#End Region

#Region "Start Translate"
    Private _myTrans As Translation
    ''' <summary>
    ''' Starts a background translation of line and at once returns a waiting div whose id is the
    ''' request's Uuid. The text comes later through OnLibGotExplainAsync with the same request
    ''' object.
    ''' </summary>
    Public Function StartGetTranslate(ByVal line As String, ByVal isMouse As Boolean) As String
        ' The Translation object is created and subscribed only once, so repeated calls do not
        ' attach the handler more than once.
        If _myTrans Is Nothing Then
            _myTrans = New Translation()
            AddHandler _myTrans.OnGotExplainAsync, AddressOf OnGetTransExp
        End If

        ' The request uses UNKNOWN_DICID because it comes from no library, and isMouse fills the
        ' same constructor argument that GetLibHtml uses for forced re-download.
        Dim olnDat As New OnlineDicData(UNKNOWN_DICID, "文章翻译", line, isMouse)
        _myTrans.StartTranslate(olnDat, Translation.TranslateLanguages.Auto)
        Return "<div id=""" & olnDat.Uuid & """>正在翻译, 请稍候...</div><br />"
    End Function

    ''' <summary>
    ''' Turns line breaks into HTML breaks and appends a disabled-style note that the text was not
    ''' checked by a person. A request without an explanation is passed on unchanged.
    ''' </summary>
    Private Sub OnGetTransExp(ByVal olnDat As OnlineDicData)
        If olnDat.HasExplain Then
            olnDat.Explain = olnDat.Explain.Replace(vbNewLine, "<br/>") & "<br /><span class=""txtDisabled"">提示：该解释未经过人工核对，仅供参考</span><br />"
        End If

        RaiseEvent OnLibGotExplainAsync(olnDat)
    End Sub
#End Region

#Region "Events"
    Delegate Sub OnLibGotExplainAsyncEventHandler(ByVal _onlinedata As OnlineDicData)
    Public Event OnLibGotExplainAsync As OnLibGotExplainAsyncEventHandler

    Delegate Sub OnLibGotDicListAsyncEventHandler(ByVal lists() As String)
    Public Event OnLibGotDicListAsync As OnLibGotDicListAsyncEventHandler

    ''' <summary>
    ''' Handler attached in LoadLib to each online library. It adds the arrived explanation as a
    ''' section keyed by the Uuid and stores the returned div id on the data before raising the
    ''' event, so subscribers know which element to fill.
    ''' </summary>
    Friend Sub LibGotExplainAsync(ByVal _onlinedata As OnlineDicData)
        _onlinedata.DivIDName = HTMLLayout.AddExpSection(_onlinedata.Uuid, _onlinedata.SectionName, _onlinedata.Explain, True)
        RaiseEvent OnLibGotExplainAsync(_onlinedata)
    End Sub
#End Region

End Class
End Namespace
