Namespace Utility

    Public NotInheritable Class ArrayEx

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each element as upper-case hex of its full width (two digits a byte, so a UInt16 gives
        ''' four), joined by Separator: {&amp;H0, &amp;H1A} as bytes with ":" gives "00:1A".
        ''' An empty or missing array gives EmptyText instead.
        ''' </summary>
        Public Shared Function AsString(Of T)(ByVal Values As T(), ByVal Separator As String, ByVal EmptyText As String) As String
            If Values Is Nothing OrElse Values.Length = 0 Then Return EmptyText
            Dim Fmt As String = "{0:X" & (Runtime.InteropServices.Marshal.SizeOf(GetType(T)) * 2).ToString() & "}"
            Dim Parts(Values.Length - 1) As String
            For I As Integer = 0 To Values.Length - 1
                Parts(I) = String.Format(Globalization.CultureInfo.InvariantCulture, Fmt, Values(I))
            Next I
            Return String.Join(Separator, Parts)
        End Function

        ''' <summary>
        ''' Up to Count elements from index Start; fewer when the array ends first.
        ''' </summary>
        Public Shared Function GetSubset(Of T)(ByVal Values As T(), ByVal Start As Integer, ByVal Count As Integer) As T()
            Dim Length As Integer = Math.Max(0, Math.Min(Count, Values.Length - Start))
            Dim Subset(Length - 1) As T
            Array.Copy(Values, Start, Subset, 0, Length)
            Return Subset
        End Function

    End Class

End Namespace
