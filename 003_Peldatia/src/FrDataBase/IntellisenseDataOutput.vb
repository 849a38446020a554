Imports System.IO

Namespace FrDataBase
    ''' <summary>
    ''' Reads the input-suggestion list dic\IntelliInput.bin. Format (see DataOutput for String):
    '''   Int32 loader version, Int32 DICT_TYPE (Intell)
    '''   702 x String: '@'-separated suggestions for the one- and two-letter prefix slots 0-701
    '''     (same slot numbers as DataOutput's prefix table; "" = none)
    '''   Int32 RecordCount, then per record: String Word, Int32 Rate (higher = more common),
    '''     sorted by Idx under the zh-CN CompareInfo.
    ''' </summary>
    Public Class IntellisenseDataOutput
        Public RecordCount As Integer
        Private slots(701) As String
        Private words As String()
        Private rates As Integer()

        Public Sub New()
            Using r As New BinaryReader(File.OpenRead(FrDBConstants.ApplicationPath & FrDBConstants.DICT_IntelliInput))
                If r.ReadInt32() <> FrDBConstants.DIC_LoaderVersion OrElse r.ReadInt32() <> DBEnums.DICTYPES.Intell Then Return
                For i As Integer = 0 To 701
                    slots(i) = r.ReadString()
                Next
                Dim count As Integer = r.ReadInt32()
                ReDim words(count - 1), rates(count - 1)
                For i As Integer = 0 To count - 1
                    words(i) = r.ReadString()
                    rates(i) = r.ReadInt32()
                Next
                RecordCount = count
            End Using
        End Sub

        ''' <summary>Nothing for an empty or out-of-range slot.</summary>
        Public Function ReadData(ByVal slot As Integer) As String
            If slot < 0 OrElse slot > 701 OrElse slots(slot) = "" Then Return Nothing
            Return slots(slot)
        End Function

        Public Function ReadIndex(ByVal recordId As Integer) As IntellisenseDicIndex
            If recordId < 1 OrElse recordId > RecordCount Then Return Nothing
            Return New IntellisenseDicIndex With {.RecordId = recordId, .Word = words(recordId - 1), .Idx = IndexOprt.RemoveAccentForIdx(words(recordId - 1)), .Rate = rates(recordId - 1)}
        End Function
    End Class

    Public Class IntellisenseDicIndex
        Public RecordId As Integer
        Public Word As String
        Public Idx As String
        Public Rate As Integer
    End Class
End Namespace
