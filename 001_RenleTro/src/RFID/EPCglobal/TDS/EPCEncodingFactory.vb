Namespace RFID.EPCglobal.TDS

    Public NotInheritable Class EPCEncodingFactory

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A copy of Source, or Nothing when Source is Nothing.
        ''' </summary>
        Public Shared Function Create(ByVal Source As EPCEncoding) As EPCEncoding
            If Source Is Nothing Then Return Nothing
            Return New EPCMemory(Source.ProtocolControl, Source.GetEPCData())
        End Function

        ''' <summary>
        ''' An EPC of NumBytes bytes (two a word, rounded up) from Words: words past that length are
        ''' dropped and missing ones are zero. NumBytes 0 takes Words as they are. Its PC word is the
        ''' one a Gen2 tag holding it carries: the length in words in the top five bits, and Filter
        ''' (the TDS filter value) in the low byte, the attribute bits.
        ''' </summary>
        Public Shared Function Create(ByVal NumBytes As Integer, ByVal Filter As UInt16, ByVal Words As UInt16()) As EPCEncoding
            Dim NumWords As Integer = If(NumBytes = 0, Words.Length, (NumBytes + 1) \ 2)
            Dim EPCWords(NumWords - 1) As UInt16
            Array.Copy(Words, EPCWords, Math.Min(NumWords, Words.Length))
            Return New EPCMemory(CUShort((NumWords << 11) Or (Filter And &HFF)), EPCWords)
        End Function

    End Class

End Namespace
