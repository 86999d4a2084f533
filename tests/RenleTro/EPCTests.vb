Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.Utility

Namespace Library
    Public Class EPCTests
        <Fact>
        Public Sub ContainerEpcGivesItsTextBack()
            ' As frmInitContainer.CreateEncodingEPC builds it from the barcode "TYH12345".
            Dim Text As String = "3080" & "TYH12345".PadLeft(16, "0"c).Substring(4)
            Dim Words As UInt16() = New ByteReader(System.Text.Encoding.UTF8.GetBytes(Text)).ReadUInt16Array(8)
            Dim Written As EPCEncoding = EPCEncodingFactory.Create(8 * 2, CUShort(0), Words)
            ' The write request copies it and takes its word count through EPCMemory.
            Dim Copy As EPCEncoding = EPCEncodingFactory.Create(Written)
            Assert.Equal(10, CType(Copy, EPCMemory).NumWords + 2)
            Assert.Equal(Text, System.Text.Encoding.UTF8.GetString(Copy.GetEPCDataAsBytes(), 0, Copy.NumWords * 2))
            Assert.Equal(&H4000US, Copy.ProtocolControl)
            Assert.Equal("33303830", Copy.ToString().Substring(0, 8))
            ' Other lengths cut or zero-fill the words.
            Assert.Equal(New UInt16() {Words(0)}, EPCEncodingFactory.Create(2, CUShort(0), Words).GetEPCData())
            Assert.Equal(0US, EPCEncodingFactory.Create(20, CUShort(0), Words).GetEPCData()(9))
        End Sub

        <Fact>
        Public Sub ReadTagGivesTheWriteTargetAndData()
            ' A 96-bit tag as a report gives it, with no PC; a report without EPC gives Nothing.
            Dim Read As EPCEncoding = EPCEncodingFactory.Create(New EPCMemory(0US, New UInt16() {&H3005US, 1, 2, 3, 4, &HABCDUS}))
            Assert.Equal(0US, Read.ProtocolControl)
            Assert.Equal(96, Read.NumBits)
            ' The target matches NumBits + 16 bits from word 2: the EPC, then a zero spare word.
            Dim Target As Byte() = Read.GetFullDataAsBytes()
            Assert.Equal(New Byte() {&H30, &H5, 0, 1, 0, 2, 0, 3, 0, 4, &HAB, &HCD, 0, 0}, Target.Take((Read.NumBits + 16) \ 8).ToArray())
            ' The write puts NumWords + 2 words at word 2.
            Assert.Equal(New UInt16() {&H3005US, 1, 2, 3, 4, &HABCDUS, 0, 0}, Read.GetFullData())
            Assert.Equal(16, Target.Length)
            Assert.Null(EPCEncodingFactory.Create(CType(Nothing, EPCMemory)))
        End Sub
    End Class
End Namespace
