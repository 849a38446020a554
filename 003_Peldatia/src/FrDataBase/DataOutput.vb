Imports System.IO

Namespace FrDataBase
    ''' <summary>
    ''' Reads one dictionary file (combined.bin, phrase.bin, TreeData*.bin, *.eudb, *.quavefen) into
    ''' memory. Format, little-endian; a String is a BinaryWriter string (7-bit length, UTF-8):
    '''   Int32 loader version (FrDBConstants.DIC_LoaderVersion)
    '''   Int32 DICT_ID, Int32 DICT_TYPE, Int32 PRODUCT_ID, Int32 DIC_CARAS, UInt32 version number,
    '''   String DICT_VERSION, name, description, category, XML_META
    '''   Int32 RecordCount, then per record: String Word, Int32 offset of its data
    '''     (records sorted by IndexOprt.MyCompare on Word and on Idx = RemoveAccentForIdx(Word))
    '''   703 x Int32 prefix table: slot 0-25 = first record at or after the letter, slot
    '''     (c1-'a'+1)*26+(c2-'a') = first record at or after the two letters, slot 702 = RecordCount
    '''   Int32 RES_COUNT, then per resource (sorted by lower-case name): String name, Int32 offset,
    '''     Int32 length
    '''   the data area, where offsets start: a record is 9 Strings (Word, ExpPhonitic, Exp, ExpFC,
    '''     ExpFF, ExpFE, ExpSyn, ExpSpec, ExpLJ), a resource its raw bytes.
    ''' Only DIC_CARAS.NoENC_NOCompress_USER is read; any other kind or loader version leaves
    ''' DICT_ID at -999, which the loaders reject. tools/MakeDic writes these files.
    ''' </summary>
    Public Class DataOutput
        Implements IDisposable

        Public Header As New DicHeader
        Public RecordCount As Integer
        Private DicPath As String
        Private fileData As Byte()
        Private words As String()
        Private dataPos As Integer()
        Private secondIdx(702) As Integer
        Private resources As ResIndex()
        Private dataStart As Integer

        Public Sub New(ByVal path As String, ByVal motherExe As String)
            DicPath = path
            fileData = File.ReadAllBytes(path)
            Using r As New BinaryReader(New MemoryStream(fileData))
                If r.ReadInt32() <> FrDBConstants.DIC_LoaderVersion Then Return
                Dim id As Integer = r.ReadInt32()
                Header.DICT_TYPE = r.ReadInt32()
                Header.PRODUCT_ID = r.ReadInt32()
                Header.DIC_CARAS = r.ReadInt32()
                If Header.DIC_CARAS <> DBEnums.DIC_CARAS.NoENC_NOCompress_USER Then Return
                Header.DICT_VERSION_NUM = r.ReadUInt32()
                Header.DICT_VERSION = r.ReadString()
                Header.DICT_NAME = r.ReadString()
                Header.DICT_DESCRIPTION = r.ReadString()
                Header.DICT_CATEGORY = r.ReadString()
                Header.XML_META = r.ReadString()
                RecordCount = r.ReadInt32()
                ReDim words(RecordCount - 1), dataPos(RecordCount - 1)
                For i As Integer = 0 To RecordCount - 1
                    words(i) = r.ReadString()
                    dataPos(i) = r.ReadInt32()
                Next
                For i As Integer = 0 To 702
                    secondIdx(i) = r.ReadInt32()
                Next
                Header.RES_COUNT = r.ReadInt32()
                ReDim resources(Header.RES_COUNT - 1)
                For i As Integer = 0 To Header.RES_COUNT - 1
                    resources(i) = New ResIndex With {.ResName = r.ReadString(), .Offset = r.ReadInt32(), .Length = r.ReadInt32()}
                Next
                dataStart = CInt(r.BaseStream.Position)
                Header.RES_TEMP_ROOT = FrDBConstants.ApplicationPath & FrDBConstants.RES_ROOT
                Header.DICT_ID = id
            End Using
        End Sub

        ''' <summary>The same header, under the name frmAddDict reads it by.</summary>
        Public ReadOnly Property dicHeader As DicHeader
            Get
                Return Header
            End Get
        End Property

        Public Function GetSecondIdxRecordID(ByVal slot As Integer) As Integer
            Return secondIdx(slot)
        End Function

        ''' <summary>Nothing for an id outside 1..RecordCount.</summary>
        Public Function ReadIndex(ByVal recordId As Integer) As DBIndex
            If recordId < 1 OrElse recordId > RecordCount Then Return Nothing
            Dim idx As New DBIndex
            idx.RecordId = recordId
            idx.Word = words(recordId - 1)
            idx.Idx = IndexOprt.RemoveAccentForIdx(idx.Word)
            idx.LibID = Header.DICT_ID
            idx.RecordType = DBEnums.RecordItem_TYPE.DIC_Item
            Return idx
        End Function

        Public Function ReadData(ByVal idx As DBIndex) As DicData
            Dim d As New DicData
            If idx.RecordId < 1 OrElse idx.RecordId > RecordCount Then Return d
            Using r As New BinaryReader(New MemoryStream(fileData, dataStart + dataPos(idx.RecordId - 1), fileData.Length - dataStart - dataPos(idx.RecordId - 1)))
                d.Word = r.ReadString()
                d.ExpPhonitic = r.ReadString()
                d.Exp = r.ReadString()
                d.ExpFC = r.ReadString()
                d.ExpFF = r.ReadString()
                d.ExpFE = r.ReadString()
                d.ExpSyn = r.ReadString()
                d.ExpSpec = r.ReadString()
                d.ExpLJ = r.ReadString()
            End Using
            Return d
        End Function

        Public Function ReadResource(ByVal slot As Integer) As ResIndex
            Return resources(slot)
        End Function

        ''' <summary>Writes the resource under its name into Header.RES_TEMP_ROOT.</summary>
        Public Sub ExtractResource(ByVal res As ResIndex)
            Directory.CreateDirectory(Header.RES_TEMP_ROOT)
            Using fs As New FileStream(Header.RES_TEMP_ROOT & res.ResName, FileMode.Create)
                fs.Write(fileData, dataStart + res.Offset, res.Length)
            End Using
        End Sub

        ''' <summary>A new DicInfo on every call: callers rename and re-id it.</summary>
        Public ReadOnly Property GetDicInfo As DicInfo
            Get
                Dim ifo As New DicInfo
                ifo.LibID = Header.DICT_ID
                ifo.DicPath = DicPath
                ifo.IsVisible = True
                ifo.IsOnline = (Header.DICT_TYPE = DBEnums.DICTYPES.OnlineDic)
                ifo.Product_Id = Header.PRODUCT_ID
                ifo.DicName = Header.DICT_NAME
                ifo.DicVersion = Header.DICT_VERSION_NUM
                ifo.DicDescription = Header.DICT_DESCRIPTION
                ifo.DicCategory = Header.DICT_CATEGORY
                Return ifo
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            fileData = Nothing
        End Sub
    End Class

    Public Class DicHeader
        ''' <summary>-999 until the whole header has been read.</summary>
        Public DICT_ID As Integer = FrDBConstants.UNKNOWN_DICID
        Public DICT_TYPE As DBEnums.DICTYPES
        Public PRODUCT_ID As DBEnums.TalnoViaProducts
        Public DIC_CARAS As DBEnums.DIC_CARAS
        Public DICT_VERSION_NUM As UInt32
        Public DICT_VERSION As String
        Public DICT_NAME As String
        Public DICT_DESCRIPTION As String
        Public DICT_CATEGORY As String
        ''' <summary>The online dictionary's settings (OnlineDataOutput), or the head lib 1020 prepends.</summary>
        Public XML_META As String
        Public RES_COUNT As Integer
        ''' <summary>Where resources are extracted; ends with "\".</summary>
        Public RES_TEMP_ROOT As String
    End Class

    Public Class ResIndex
        Public ResName As String
        Public Offset As Integer
        Public Length As Integer
    End Class
End Namespace
