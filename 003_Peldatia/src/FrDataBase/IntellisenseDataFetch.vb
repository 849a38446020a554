' Builds word-completion candidates from an IntellisenseDataOutput store. A prefix of one or two
' characters reads a ready list, separated by '@', from the record at its letter slot. A longer
' prefix finds the first record at or after the prefix and the first at or after the prefix with
' its last character raised by one. It collects the records between them, sorts them by Rate,
' highest first, and returns at most nine words. currentID is set by GetDicIdx(String) and read
' right after by GetListLong, so the two lookups there must run back to back on one instance.
Imports System.Collections.Generic
Imports System.Globalization


Namespace FrDataBase
    Public Class IntellisenseDataFetch

        Private Database As IntellisenseDataOutput
        Public currentID As Integer

        Public Sub New()
            Database = New Peldatia.FrDataBase.IntellisenseDataOutput()
        End Sub


        Public Function GetList(ByVal headStr As String) As Array
            If headStr = Nothing Then Return Nothing

            If headStr.Length > 2 Then
                Return GetListLong(headStr)
            Else
                Return GetListShort(headStr)
            End If
        End Function

        ''' <summary>
        ''' Same slot formula as the dictionary's secondary index: "a" gives 0, "ab" gives (1*26)+1
        ''' = 27.
        ''' </summary>
        Private Function GetListShort(ByVal headstr As String) As Array
            Dim RecID As Integer
            If headstr.Length = 1 Then
                RecID = Asc(headstr) - 97
            Else
                RecID = (Asc(headstr.Substring(0, 1)) - 96) * 26 + (Asc(headstr.Substring(1, 1)) - 97)
            End If


            Dim RawData As String = Database.ReadData(RecID)
            If RawData Is Nothing Then Return Nothing

            Return Database.ReadData(RecID).Split("@"c)
        End Function
        Private Function GetListLong(ByVal headstr As String) As Array
            Dim rlist As New ArrayList
            Dim High, Mid As Integer


            rlist.Add(GetDicIdx(headstr))
            Mid = currentID + 1
            ' The upper bound is the prefix with its last character raised by one: "ete" gives
            ' "etf".
            GetDicIdx(headstr.Substring(0, headstr.Length - 1) & ChrW(Asc(headstr.Substring(headstr.Length - 1, 1)) + 1))
            High = currentID - 1

            While (Mid <= High)
                rlist.Add(GetDicIdx(Mid)) '改为增加到rlist而不是修改从表
                Mid += 1
            End While

            rlist.Sort(New ArrayByRateIComparable())

            If rlist Is Nothing Then
                Return Nothing
            End If


            ' VB declares the upper bound, so the array holds Math.Min(8, n-1)+1 words, at most
            ' nine.
            Dim rval(Math.Min(8, rlist.Count - 1)) As String

            For Mid = 0 To rval.Length - 1
                rval(Mid) = DirectCast(rlist(Mid), IntellisenseDicIndex).Word
            Next

            Return rval
        End Function


        Private Class ArrayByRateIComparable
            Implements IComparer

            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                ' Compares y with x, so higher Rate sorts first.
                Return New Comparer(New CultureInfo(2052)).Compare(DirectCast(y, IntellisenseDicIndex).Rate, DirectCast(x, IntellisenseDicIndex).Rate)
            End Function

        End Class

        Public Function GetDicIdx(ByVal WordToFind As String) As IntellisenseDicIndex
            Dim t1 As IntellisenseDicIndex = FindRecordByIdxForIntellOnly(WordToFind)
            currentID = t1.RecordId
            Return t1
        End Function

        Public Function GetDicIdx(ByVal RecordId As Integer) As IntellisenseDicIndex
            Return Database.ReadIndex(RecordId)
        End Function

        ''' <summary>
        ''' Binary search on the folded key, using a plain equality test for a hit and CompareInfo
        ''' for ordering. A hit walks back to the first equal record, reading down to record 1. On a
        ''' miss it steps one record forward if the last probe sorted before the target.
        ''' </summary>
        Private Function FindRecordByIdxForIntellOnly(ByVal WordToFind As String) As IntellisenseDicIndex

            Dim CurVal As Integer
            Dim LowVal As Integer = 1
            Dim HighVal As Integer = Database.RecordCount
            Dim thisRec As IntellisenseDicIndex

            Dim OrdCpr As System.Globalization.CompareInfo = System.Globalization.CompareInfo.GetCompareInfo(2052)
            WordToFind = IndexOprt.RemoveAccentForIdx(WordToFind.Trim)

            While (HighVal >= LowVal)
                CurVal = (HighVal + LowVal) >> 1
                thisRec = Database.ReadIndex(CurVal)

                If thisRec.Idx = WordToFind Then
                    Dim oldRec As IntellisenseDicIndex = thisRec
                    Do
                        CurVal -= 1
                        thisRec = oldRec
                        If CurVal < 1 Then Exit Do
                        oldRec = Database.ReadIndex(CurVal)
                    Loop While (OrdCpr.Compare(oldRec.Idx, WordToFind) >= 0)
                    Return thisRec
                ElseIf OrdCpr.Compare(thisRec.Idx, WordToFind) < 0 Then
                    LowVal = CurVal + 1
                Else
                    HighVal = CurVal - 1
                End If
            End While

            If OrdCpr.Compare(thisRec.Idx, WordToFind) < 0 Then
                If CurVal < Me.Database.RecordCount Then
                    thisRec = Me.Database.ReadIndex(CurVal + 1)
                End If
            End If

            Return thisRec
        End Function


    End Class

End Namespace
