' Stands for the Gen2 tags in the field of the handheld's RFID reader: each line of the tag file
' is a tag with its memory. A line is: antenna, peak RSSI in dBm, EPC in hex, then optionally
' kill=HHHHHHHH, access=HHHHHHHH, pc=HHHH (a PC word with more than the EPC length in it) and
' spare=HHHH... (words after the EPC that are not zero). Lines starting with # are comments.

''' <summary>
''' One tag. Reserved bank: words 0-1 kill password, 2-3 access password. EPC bank: word 0 CRC,
''' word 1 PC (its top five bits the EPC length in words), words 2.. the EPC, then zero-filled
''' spare words up to EPC_BANK_WORDS. The tag has no TID or user memory.
''' </summary>
Public Class Tag
    Public Const EPC_BANK_WORDS As Integer = 32

    Public Antenna As Integer
    Public Rssi As Integer
    Public Reserved As UShort() = New UShort(3) {}
    Public EpcBank As UShort() = New UShort(EPC_BANK_WORDS - 1) {}
    Public Line As Integer
    Public Changed As Boolean
    Public Killed As Boolean

    Public Function Bank(ByVal MB As Integer) As UShort()
        Select Case MB
            Case 0
                Return Reserved
            Case 1
                Return EpcBank
            Case Else
                Return New UShort() {}
        End Select
    End Function

    Public ReadOnly Property EpcLength() As Integer
        Get
            Return Math.Min(EpcBank(1) >> 11, EPC_BANK_WORDS - 2)
        End Get
    End Property

    Public ReadOnly Property EpcWords() As UShort()
        Get
            Dim Result(EpcLength - 1) As UShort
            Array.Copy(EpcBank, 2, Result, 0, Result.Length)
            Return Result
        End Get
    End Property

    ''' <summary>
    ''' The 32-bit password at reserved word 0 (kill) or 2 (access).
    ''' </summary>
    Public Function Password(ByVal Word As Integer) As UInteger
        Return (CUInt(Reserved(Word)) << 16) Or Reserved(Word + 1)
    End Function

    ''' <summary>
    ''' Sets the StoredCRC as a tag computes it at power-up: Gen2's CRC-16 (preset FFFF,
    ''' polynomial 1021, ones' complement) over the PC and the EPC.
    ''' </summary>
    Public Sub UpdateCrc()
        Dim Crc As Integer = &HFFFF
        For i As Integer = 1 To 1 + EpcLength
            For Bit As Integer = 15 To 0 Step -1
                Dim Feedback As Integer = ((EpcBank(i) >> Bit) And 1) Xor (Crc >> 15)
                Crc = (Crc << 1) And &HFFFF
                If Feedback = 1 Then
                    Crc = Crc Xor &H1021
                End If
            Next Bit
        Next i
        EpcBank(0) = CUShort(Crc Xor &HFFFF)
    End Sub

    ''' <summary>
    ''' True when the bits of the bank from Pointer on, where the mask has a 1, equal those of
    ''' Data. Data shorter than the mask counts as zero bits; a range past the bank never matches.
    ''' </summary>
    Public Function Matches(ByVal MB As Integer, ByVal Pointer As Integer, ByVal MaskBits As Integer, ByVal Mask As Byte(), ByVal DataBits As Integer, ByVal Data As Byte()) As Boolean
        Dim Words As UShort() = Bank(MB)

        If Pointer + MaskBits > Words.Length * 16 Then
            Return False
        End If
        For i As Integer = 0 To MaskBits - 1
            If BitOf(Mask, i) = 1 Then
                Dim At As Integer = Pointer + i
                Dim TagBit As Integer = (Words(At \ 16) >> (15 - At Mod 16)) And 1
                If TagBit <> If(i < DataBits, BitOf(Data, i), 0) Then
                    Return False
                End If
            End If
        Next i

        Return True
    End Function

    Private Shared Function BitOf(ByVal Data As Byte(), ByVal Index As Integer) As Integer
        Return (Data(Index \ 8) >> (7 - Index Mod 8)) And 1
    End Function

    ''' <summary>
    ''' Writes word by word, as Gen2 does; a word past the bank's end stops the write. Returns the
    ''' number of words written.
    ''' </summary>
    Public Function Write(ByVal MB As Integer, ByVal Pointer As Integer, ByVal Data As UShort()) As Integer
        Dim Words As UShort() = Bank(MB)
        Dim Count As Integer = 0

        Do While Count < Data.Length AndAlso Pointer + Count < Words.Length
            Words(Pointer + Count) = Data(Count)
            Count += 1
        Loop
        If Count > 0 Then
            Changed = True
        End If

        Return Count
    End Function

    Public Shared Function Parse(ByVal Text As String) As Tag
        Dim Fields As String() = Text.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        Dim Result As New Tag()
        Dim Epc As UShort() = WordsOf(Fields(2))

        Result.Antenna = Integer.Parse(Fields(0))
        Result.Rssi = Integer.Parse(Fields(1))
        If Epc.Length > EPC_BANK_WORDS - 2 Then
            Throw New FormatException("EPC longer than " & (EPC_BANK_WORDS - 2) & " words")
        End If
        Result.EpcBank(1) = CUShort(Epc.Length << 11)
        Epc.CopyTo(Result.EpcBank, 2)

        For i As Integer = 3 To Fields.Length - 1
            Dim Pair As String() = Fields(i).Split("="c)
            Dim Value As UShort() = WordsOf(Pair(1))
            Select Case Pair(0).ToLowerInvariant()
                Case "kill"
                    Sized(Value, 2).CopyTo(Result.Reserved, 0)
                Case "access"
                    Sized(Value, 2).CopyTo(Result.Reserved, 2)
                Case "pc"
                    Result.EpcBank(1) = Sized(Value, 1)(0)
                Case "spare"
                    Value.CopyTo(Result.EpcBank, 2 + Epc.Length)
                Case Else
                    Throw New FormatException("unknown field " & Pair(0))
            End Select
        Next i
        Result.UpdateCrc()

        Return Result
    End Function

    ''' <summary>
    ''' The tag's line, in the form Parse reads.
    ''' </summary>
    Public Function ToLine() As String
        Dim Length As Integer = EpcLength
        Dim Text As String = String.Format("{0} {1} {2}", Antenna, Rssi, HexOf(EpcBank, 2, Length))
        Dim Last As Integer = EPC_BANK_WORDS - 1

        If Password(0) <> 0 Then
            Text &= " kill=" & HexOf(Reserved, 0, 2)
        End If
        If Password(2) <> 0 Then
            Text &= " access=" & HexOf(Reserved, 2, 2)
        End If
        If (EpcBank(1) And &H7FF) <> 0 Then
            Text &= " pc=" & HexOf(EpcBank, 1, 1)
        End If
        Do While Last >= 2 + Length AndAlso EpcBank(Last) = 0
            Last -= 1
        Loop
        If Last >= 2 + Length Then
            Text &= " spare=" & HexOf(EpcBank, 2 + Length, Last - 1 - Length)
        End If

        Return Text
    End Function

    Private Shared Function WordsOf(ByVal Hex As String) As UShort()
        If Hex.Length Mod 4 <> 0 Then
            Throw New FormatException(Hex & " is not whole 16-bit words of hex")
        End If
        Dim Result(Hex.Length \ 4 - 1) As UShort
        For i As Integer = 0 To Result.Length - 1
            Result(i) = Convert.ToUInt16(Hex.Substring(i * 4, 4), 16)
        Next i
        Return Result
    End Function

    Private Shared Function Sized(ByVal Value As UShort(), ByVal Count As Integer) As UShort()
        If Value.Length <> Count Then
            Throw New FormatException("expected " & (Count * 4) & " hex digits")
        End If
        Return Value
    End Function

    Private Shared Function HexOf(ByVal Words As UShort(), ByVal Start As Integer, ByVal Count As Integer) As String
        Dim Text As New System.Text.StringBuilder()
        For i As Integer = Start To Start + Count - 1
            Text.Append(Words(i).ToString("X4"))
        Next i
        Return Text.ToString()
    End Function
End Class

''' <summary>
''' The tag file, read whole at each inventory round. Save writes back the lines of tags that
''' writes changed and drops the lines of killed tags; other lines stay as they are.
''' </summary>
Public Class TagFile
    Private mPath As String
    Private mLines As String() = New String() {}
    Public Tags As New List(Of Tag)

    Public Sub New(ByVal Path As String)
        mPath = Path
        If File.Exists(Path) Then
            mLines = File.ReadAllLines(Path)
        End If
        For i As Integer = 0 To mLines.Length - 1
            Dim Text As String = mLines(i).Trim()
            If Text.Length = 0 OrElse Text.StartsWith("#") Then
                Continue For
            End If
            Try
                Dim Item As Tag = Tag.Parse(Text)
                Item.Line = i
                Tags.Add(Item)
            Catch ex As Exception
                Console.Error.WriteLine("{0} line {1} skipped: {2}", Path, i + 1, ex.Message)
            End Try
        Next i
    End Sub

    Public Sub Save()
        If Not Tags.Exists(Function(t) t.Changed OrElse t.Killed) Then
            Return
        End If
        Dim Lines As New List(Of String)(mLines)
        For Each Item As Tag In Tags
            If Item.Killed Then
                Lines(Item.Line) = Nothing
            ElseIf Item.Changed Then
                Lines(Item.Line) = Item.ToLine()
            End If
        Next
        Lines.RemoveAll(Function(Text) Text Is Nothing)
        File.WriteAllLines(mPath, Lines.ToArray())
    End Sub
End Class
