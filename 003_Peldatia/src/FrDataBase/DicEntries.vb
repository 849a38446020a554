Imports System.Text.RegularExpressions

Namespace FrDataBase
    ''' <summary>
    ''' One entry position: its record in a dictionary file (RecordId from 1), the owning library
    ''' (LibID = the file's DICT_ID), the headword, its accent-free key and its kind.
    ''' </summary>
    Public Class DBIndex
        Public Word As String
        Public Idx As String
        Public RecordId As Integer
        Public LibID As Integer
        Public RecordType As DBEnums.RecordItem_TYPE = DBEnums.RecordItem_TYPE.DIC_Item
        ''' <summary>Only partly filled; CustomizeSQL.GetRealDbIdx resolves it.</summary>
        Public LazyLoad As Boolean
        ''' <summary>The div id of an explanation section.</summary>
        Public Tag As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal type As DBEnums.RecordItem_TYPE, ByVal word As String)
            RecordType = type
            Me.Word = word
            Idx = IndexOprt.RemoveAccentForIdx(word)
        End Sub

        ''' <summary>Conjugation categories are 0 and up; dictionary kinds are negative.</summary>
        Public ReadOnly Property IsCg As Boolean
            Get
                Return RecordType >= 0
            End Get
        End Property

        ''' <summary>The conjugation category (99 = all) of a conjugation item, kept as its RecordType.</summary>
        Public Property WhichCg As Integer
            Get
                Return RecordType
            End Get
            Set(ByVal value As Integer)
                RecordType = value
            End Set
        End Property

        Public Class DbIdxWordIComparable
            Implements IComparer(Of DBIndex)
            Public Function Compare(ByVal x As DBIndex, ByVal y As DBIndex) As Integer Implements IComparer(Of DBIndex).Compare
                Return IndexOprt.MyCompare(x.Word, y.Word)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' One entry's explanation. The main file fills Word, ExpPhonitic and the sections FC
    ''' (French-Chinese), FF, FE, Syn, Spec and LJ (examples); the other files fill Exp.
    ''' </summary>
    Public Class DicData
        Public Enum EXP_TYPE
            SHORT_CRE = 0
        End Enum

        Public Word As String = ""
        Public ExpPhonitic As String = ""
        Public Exp As String = ""
        Public ExpFC As String = ""
        Public ExpFF As String = ""
        Public ExpFE As String = ""
        Public ExpSyn As String = ""
        Public ExpSpec As String = ""
        Public ExpLJ As String = ""

        ''' <summary>A one-line plain-text gloss, cut to 50 characters when isCut.</summary>
        Default Public ReadOnly Property Item(ByVal isCut As Boolean, ByVal kind As EXP_TYPE) As String
            Get
                Dim s As String = FilteHTML(If(ExpFC <> "", ExpFC, Exp), True)
                If isCut AndAlso s.Length > 50 Then s = s.Substring(0, 50) & "..."
                Return s
            End Get
        End Property

        ''' <summary>HTML to plain text; line breaks become spaces when oneLine, new lines otherwise.</summary>
        Public Shared Function FilteHTML(ByVal html As String, ByVal oneLine As Boolean) As String
            If html Is Nothing Then Return ""
            Dim s As String = Regex.Replace(html, "\s*<(br|/p|/div|/li)\b[^>]*>\s*", If(oneLine, " ", vbCrLf), RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "<[^>]*>", "")
            Return System.Web.HttpUtility.HtmlDecode(s).Trim()
        End Function
    End Class

    ''' <summary>What the library manager shows and saves about one library.</summary>
    Public Class DicInfo
        Public LibID As Integer = FrDBConstants.UNKNOWN_DICID
        Public DicName As String
        ''' <summary>The file path (a download link for the online list's items).</summary>
        Public DicPath As String
        Public IsVisible As Boolean
        Public IsOnline As Boolean
        Public DicVersion As UInt32
        Public DicDescription As String
        Public DicCategory As String
        Public Product_Id As Integer

        Public Function GetInfoTxt() As String
            Return DicName & vbCrLf & "版本：" & DicVersion.ToString() & vbCrLf & "类别：" & DicCategory & vbCrLf & DicDescription
        End Function
    End Class
End Namespace
