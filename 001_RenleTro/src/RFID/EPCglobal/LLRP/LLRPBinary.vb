Namespace RFID.EPCglobal.LLRP

    ''' <summary>
    ''' Writes LLRP binary fields, most significant byte first.
    ''' </summary>
    Friend Class LLRPWriter
        Private mStream As New IO.MemoryStream

        Public ReadOnly Property Position() As Integer
            Get
                Return CInt(mStream.Position)
            End Get
        End Property

        Public Sub WriteU8(ByVal Value As Byte)
            mStream.WriteByte(Value)
        End Sub

        Public Sub WriteU16(ByVal Value As UInt16)
            WriteU8(CByte(Value >> 8))
            WriteU8(CByte(Value And &HFFUS))
        End Sub

        Public Sub WriteU32(ByVal Value As UInt32)
            WriteU16(CUShort(Value >> 16))
            WriteU16(CUShort(Value And &HFFFFUI))
        End Sub

        Public Sub WriteBytes(ByVal Data As Byte())
            mStream.Write(Data, 0, Data.Length)
        End Sub

        ''' <summary>
        ''' u16v: a word count, then the words.
        ''' </summary>
        Public Sub WriteU16Array(ByVal Words As IList(Of UInt16))
            WriteU16(CUShort(Words.Count))
            For Each w As UInt16 In Words
                WriteU16(w)
            Next
        End Sub

        ''' <summary>
        ''' u1v: a bit count, then the bits in whole bytes. Data is cut or zero-padded to that many
        ''' bytes.
        ''' </summary>
        Public Sub WriteBitArray(ByVal BitCount As UInt16, ByVal Data As Byte())
            WriteU16(BitCount)
            WriteBytes(FitBits(BitCount, Data))
        End Sub

        ''' <summary>
        ''' Overwrites a length field written earlier.
        ''' </summary>
        Public Sub Patch(ByVal Offset As Integer, ByVal Value As UInt32, ByVal Size As Integer)
            Dim Buffer As Byte() = mStream.GetBuffer()
            For i As Integer = Size - 1 To 0 Step -1
                Buffer(Offset + i) = CByte(Value And &HFFUI)
                Value >>= 8
            Next
        End Sub

        Public Function ToArray() As Byte()
            Return mStream.ToArray()
        End Function

        ''' <summary>
        ''' The bytes that carry BitCount bits: Data cut or zero-padded to that length.
        ''' </summary>
        Public Shared Function FitBits(ByVal BitCount As UInt16, ByVal Data As Byte()) As Byte()
            Dim Result As Byte() = New Byte((BitCount + 7) \ 8 - 1) {}
            If Data IsNot Nothing Then
                Array.Copy(Data, Result, Math.Min(Data.Length, Result.Length))
            End If
            Return Result
        End Function
    End Class

    ''' <summary>
    ''' Reads LLRP binary fields from a slice of a byte array. Reading past the slice throws
    ''' InvalidDataException.
    ''' </summary>
    Friend Class LLRPReader
        Private mData As Byte()
        Private mPosition As Integer
        Private mEnd As Integer

        Public Sub New(ByVal Data As Byte(), ByVal Start As Integer, ByVal Length As Integer)
            If Start < 0 OrElse Length < 0 OrElse Start + Length > Data.Length Then
                Throw New IO.InvalidDataException("LLRP length runs past the data")
            End If
            mData = Data
            mPosition = Start
            mEnd = Start + Length
        End Sub

        Public ReadOnly Property Remaining() As Integer
            Get
                Return mEnd - mPosition
            End Get
        End Property

        Public Function PeekU8() As Byte
            Need(1)
            Return mData(mPosition)
        End Function

        Public Function ReadU8() As Byte
            Need(1)
            mPosition += 1
            Return mData(mPosition - 1)
        End Function

        Public Function ReadU16() As UInt16
            Return CUShort((CUInt(ReadU8()) << 8) Or ReadU8())
        End Function

        Public Function ReadU32() As UInt32
            Return (CUInt(ReadU16()) << 16) Or ReadU16()
        End Function

        Public Function ReadBytes(ByVal Count As Integer) As Byte()
            Need(Count)
            Dim Result As Byte() = New Byte(Count - 1) {}
            Array.Copy(mData, mPosition, Result, 0, Count)
            mPosition += Count
            Return Result
        End Function

        Public Function ReadU8Array() As List(Of Byte)
            Return New List(Of Byte)(ReadBytes(ReadU16()))
        End Function

        ''' <summary>
        ''' u1v: returns the bytes and sets BitCount.
        ''' </summary>
        Public Function ReadBitArray(ByRef BitCount As UInt16) As Byte()
            BitCount = ReadU16()
            Return ReadBytes((BitCount + 7) \ 8)
        End Function

        Public Function ReadUtf8() As String
            Return System.Text.Encoding.UTF8.GetString(ReadBytes(ReadU16()))
        End Function

        ''' <summary>
        ''' A reader over the next Count bytes, which this reader then skips.
        ''' </summary>
        Public Function Slice(ByVal Count As Integer) As LLRPReader
            Need(Count)
            Dim Result As New LLRPReader(mData, mPosition, Count)
            mPosition += Count
            Return Result
        End Function

        Private Sub Need(ByVal Count As Integer)
            If Count < 0 OrElse mPosition + Count > mEnd Then
                Throw New IO.InvalidDataException("LLRP field runs past its parameter")
            End If
        End Sub
    End Class

End Namespace
