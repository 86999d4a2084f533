Namespace RFID.EPCglobal.TDS

    ''' <summary>
    ''' The encoding a reader reports for a tag: its PC bits and EPC words, both kept as given (the
    ''' words are copied).
    ''' </summary>
    Public Class EPCMemory
        Inherits EPCEncoding

        Public Sub New(ByVal PcBits As UInt16, ByVal EPCWords As UInt16())
            MyBase.New(PcBits, EPCWords)
        End Sub

    End Class

End Namespace
