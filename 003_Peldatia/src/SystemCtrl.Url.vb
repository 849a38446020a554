Partial Public Module SystemCtrl
    ''' <summary>A link's %XX escapes decoded as UTF-8 (a word in an oln:// link).</summary>
    Public Function DecodeUrl(ByVal s As String) As String
        Return Uri.UnescapeDataString(s)
    End Function
End Module
