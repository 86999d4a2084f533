Imports RenleTro.Utility

Namespace RFID.EPCglobal.TDS

    ''' <summary>
    ''' An EPC as a Gen2 tag holds it in its EPC bank: word 1 the PC (protocol control) word, words
    ''' 2 on the EPC words. Bytes are in tag memory order, each word high byte first, so an EPC
    ''' made from text words gives that text back from GetEPCDataAsBytes. Every instance is an
    ''' EPCMemory.
    ''' </summary>
    Public MustInherit Class EPCEncoding
        Private mPcBits As UInt16
        Private mWords As UInt16()

        Protected Sub New(ByVal PcBits As UInt16, ByVal EPCWords As UInt16())
            mPcBits = PcBits
            mWords = CType(EPCWords.Clone(), UInt16())
        End Sub

        ''' <summary>
        ''' The PC word: its top five bits the EPC length in words, its low byte the attribute bits.
        ''' 0 for a tag whose report carried no PC.
        ''' </summary>
        Public ReadOnly Property ProtocolControl() As UInt16
            Get
                Return mPcBits
            End Get
        End Property

        Public ReadOnly Property NumWords() As Integer
            Get
                Return mWords.Length
            End Get
        End Property

        Public ReadOnly Property NumBits() As Integer
            Get
                Return mWords.Length * 16
            End Get
        End Property

        ''' <summary>
        ''' A copy of the EPC words.
        ''' </summary>
        Public Function GetEPCData() As UInt16()
            Return CType(mWords.Clone(), UInt16())
        End Function

        Public Function GetEPCDataAsBytes() As Byte()
            Return ToBytes(mWords)
        End Function

        ''' <summary>
        ''' The EPC bank from word 2 on as a tag holding this EPC has it: the EPC words, then the two
        ''' spare words after them, which are zero. Matching NumBits + 16 bits of it from bit 32
        ''' finds the tag, and writing it at word 2 writes NumWords + 2 words.
        ''' </summary>
        Public Function GetFullData() As UInt16()
            Dim Full(mWords.Length + 1) As UInt16
            mWords.CopyTo(Full, 0)
            Return Full
        End Function

        Public Function GetFullDataAsBytes() As Byte()
            Return ToBytes(GetFullData())
        End Function

        ''' <summary>
        ''' The EPC words in hex, four digits each, for example "30800000".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ArrayEx.AsString(Of UInt16)(mWords, "", "")
        End Function

        Private Shared Function ToBytes(ByVal Words As UInt16()) As Byte()
            Dim Bytes(Words.Length * 2 - 1) As Byte
            For I As Integer = 0 To Words.Length - 1
                Bytes(2 * I) = CByte(Words(I) >> 8)
                Bytes(2 * I + 1) = CByte(Words(I) And &HFFUS)
            Next I
            Return Bytes
        End Function

    End Class

End Namespace
