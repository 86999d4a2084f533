Namespace General
    Public Module General
        ''' <summary>
        ''' The SQL keyword that stands for no value in literal SQL text.
        ''' </summary>
        Public Const NullKeyword As String = "NULL"
    End Module
End Namespace
