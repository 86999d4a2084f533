Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.Utility

Namespace Library
    Public Class UtilityTests
        <Fact>
        Public Sub LocationNameBytesBecomeTheWordsOfTheLocationEpc()
            ' As frmInitLocation builds a level 1 location "A1".
            Dim Bytes As Byte() = System.Text.Encoding.UTF8.GetBytes("05" & New String(ControlChars.NullChar, 8) & "A1")
            Dim Reader As New ByteReader(Bytes)
            Dim Words As UInt16() = Reader.ReadUInt16Array(6)
            ' Each word takes its first byte as the high byte, so "05" gives &H3035 and "A1" gives
            ' &H4131.
            Assert.Equal(New UInt16() {&H3035US, 0US, 0US, 0US, 0US, &H4131US}, Words)
            Dim Epc As EPCEncoding = EPCEncodingFactory.Create(0, CUShort(0), Words)
            Assert.Equal(6, Epc.NumWords)
            ' Turning the words back into bytes gives the same 12 bytes in the same order.
            Assert.Equal(Bytes, Epc.GetEPCDataAsBytes())
            ' Nothing is left to read.
            Assert.Throws(Of IO.EndOfStreamException)(Function() Reader.ReadUInt16Array(1))
        End Sub

        <Fact>
        Public Sub ArraysShowAsFixedWidthHexAndSubsetsStopAtTheEnd()
            Assert.Equal("00:1A:FF", ArrayEx.AsString(Of Byte)(New Byte() {0, &H1A, &HFF}, ":", ""))
            Assert.Equal("E2000034", ArrayEx.AsString(Of UInt16)(New UInt16() {&HE200US, &H34US}, "", ""))
            ' An empty array yields the third argument, "0", instead of a joined string.
            Assert.Equal("0", ArrayEx.AsString(Of Byte)(New Byte() {}, ":", "0"))
            ' As BuildTagReWriteAccessSpec asks 15 words from word 2 of an 8-word EPC.
            Dim Words As UInt16() = {0, 1, 2, 3, 4, 5, 6, 7}
            ' Asking past the end returns only the 6 words from index 2 through 7 rather than
            ' throwing.
            Assert.Equal(New UInt16() {2, 3, 4, 5, 6, 7}, ArrayEx.GetSubset(Of UInt16)(Words, 2, 15))
        End Sub
    End Class
End Namespace
