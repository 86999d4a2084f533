Namespace Utility

    ''' <summary>
    ''' Reads values from a byte array front to back. Words are read high byte first, the order of
    ''' tag memory, so text bytes turned into words come back unchanged from an EPC's bytes.
    ''' </summary>
    Public Class ByteReader
        Private mBytes As Byte()
        Private mPosition As Integer = 0

        Public Sub New(ByVal Bytes As Byte())
            mBytes = Bytes
        End Sub

        ''' <summary>
        ''' The next Count words; bytes past them are left for later reads. Throws
        ''' EndOfStreamException, reading nothing, when fewer than Count * 2 bytes remain.
        ''' </summary>
        Public Function ReadUInt16Array(ByVal Count As Integer) As UInt16()
            If mBytes.Length - mPosition < Count * 2 Then
                Throw New IO.EndOfStreamException(String.Format("{0} words wanted, {1} bytes left", Count, mBytes.Length - mPosition))
            End If
            Dim Words(Count - 1) As UInt16
            For I As Integer = 0 To Count - 1
                Words(I) = CUShort((CInt(mBytes(mPosition)) << 8) Or mBytes(mPosition + 1))
                mPosition += 2
            Next I
            Return Words
        End Function

    End Class

End Namespace
