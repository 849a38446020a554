Namespace FrDataBase
    ''' <summary>
    ''' One asynchronous online-dictionary or translation request and its result. Uuid is unique per
    ''' request and is also the id of the placeholder the result goes into.
    ''' </summary>
    Public Class OnlineDicData
        Public ReadOnly Uuid As String = "oln" & Guid.NewGuid().ToString("N")
        Public LibID As Integer
        Public SectionName As String
        Public Word As String
        Public ForceReDownload As Boolean
        Public Explain As String
        Public HasExplain As Boolean
        Public DivIDName As String
        Public Script As String

        Public Sub New(ByVal libId As Integer, ByVal sectionName As String, ByVal word As String, ByVal forceReDownload As Boolean)
            Me.LibID = libId
            Me.SectionName = sectionName
            Me.Word = word
            Me.ForceReDownload = forceReDownload
        End Sub
    End Class
End Namespace
