#If _MyType <> "Empty" Then

Namespace My
    
    Partial Friend Class MyApplication
    End Class
End Namespace

#End If
