' The shipped program keeps its strings and numbers in a hidden table (DesStreamDecryptor is its
' decryptor). By the owner's rule that table is not decoded and nothing stands in its place, so
' these two types declare only the lookups the code calls, and every lookup gives no value:
' GetString gives Nothing and ReadInt32 gives 0.

Namespace Resources

Friend NotInheritable Class StringResources

    ''' <summary>
    ''' Always Nothing: the table is hidden.
    ''' </summary>
    Friend Shared Function GetString(ByVal index As Integer) As String
        Return Nothing
    End Function

End Class

Friend NotInheritable Class ResourceBlobs

    ''' <summary>
    ''' Always 0: the table is hidden.
    ''' </summary>
    Friend Shared Function ReadInt32(ByVal offset As Integer) As Integer
        Return 0
    End Function

End Class

End Namespace
