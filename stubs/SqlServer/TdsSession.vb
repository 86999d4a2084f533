' Stand-in for Microsoft SQL Server: one client connection speaking TDS 7.4 (prelogin without
' encryption, login, SQL batches and sp_executesql requests), each batch run on SQLite.
Imports System.Globalization

Namespace SqlServer
    ''' <summary>
    ''' Reads the client's TDS messages and answers each with one token stream.
    ''' </summary>
    Public Class TdsSession
        Private Const PACKET_SIZE As Integer = 4096
        ''' <summary>
        ''' Latin1_General, case insensitive (sort id 52, code page 1252).
        ''' </summary>
        Private Shared ReadOnly COLLATION() As Byte = {&H9, &H4, &HD0, 0, &H34}

        Private mClient As TcpClient
        Private mStream As NetworkStream
        Private mDatabaseFile As String
        Private mDatabase As SqliteConnection
        Private mOut As BinaryWriter

        Public Sub New(ByVal Client As TcpClient, ByVal DatabaseFile As String)
            mClient = Client
            mStream = Client.GetStream()
            mDatabaseFile = DatabaseFile
        End Sub

        Public Sub Run()
            Try
                Dim MessageType As Byte
                Dim Message() As Byte = ReadMessage(MessageType)
                While Message IsNot Nothing
                    mOut = New BinaryWriter(New MemoryStream())
                    Try
                        ' Only prelogin, login, SQL batch and RPC messages are handled here. Any
                        ' other type, such as an attention or a transaction manager request,
                        ' leaves mOut empty and gets one empty tabular result packet. SQL Server
                        ' instead answers with tokens, such as a DONE that acknowledges the
                        ' attention or an ENVCHANGE for the transaction.
                        Select Case MessageType
                            Case &H12 : WritePrelogin()
                            Case &H10 : WriteLogin(Message)
                            Case &H1 : RunBatch(Message)
                            Case &H3 : RunRpc(Message)
                        End Select
                    Catch ex As Exception
                        WriteError(ex)
                        WriteDone(&HFD, &H2, 0, 0)
                    End Try
                    SendReply()
                    Message = ReadMessage(MessageType)
                End While
            Catch ex As IOException
            Finally
                If mDatabase IsNot Nothing Then mDatabase.Close()
                mClient.Close()
            End Try
        End Sub

#Region "Packets"
        ''' <summary>
        ''' Joins the packets of one message; Nothing once the client has gone.
        ''' </summary>
        Private Function ReadMessage(ByRef MessageType As Byte) As Byte()
            Dim Message As New MemoryStream()
            Dim Header(7) As Byte
            Do
                If Not ReadFully(Header) Then Return Nothing
                MessageType = Header(0)
                Dim Body(Header(2) * 256 + Header(3) - 9) As Byte
                If Not ReadFully(Body) Then Return Nothing
                Message.Write(Body, 0, Body.Length)
            Loop Until (Header(1) And 1) = 1
            Return Message.ToArray()
        End Function

        Private Function ReadFully(ByVal Buffer() As Byte) As Boolean
            Dim Done As Integer = 0
            While Done < Buffer.Length
                Dim Count As Integer = mStream.Read(Buffer, Done, Buffer.Length - Done)
                If Count = 0 Then Return False
                Done += Count
            End While
            Return True
        End Function

        ''' <summary>
        ''' Sends the tokens written to mOut as tabular result packets.
        ''' </summary>
        Private Sub SendReply()
            Dim Data() As Byte = CType(mOut.BaseStream, MemoryStream).ToArray()
            Dim Offset As Integer = 0
            Dim PacketId As Integer = 1
            Do
                Dim Count As Integer = Math.Min(PACKET_SIZE - 8, Data.Length - Offset)
                Dim Status As Byte = CByte(If(Offset + Count = Data.Length, 1, 0))
                Dim Header() As Byte = {4, Status, CByte((Count + 8) \ 256), CByte((Count + 8) Mod 256), 0, 0, CByte(PacketId Mod 256), 0}
                mStream.Write(Header, 0, 8)
                mStream.Write(Data, Offset, Count)
                Offset += Count
                PacketId += 1
            Loop Until Offset = Data.Length
        End Sub
#End Region

#Region "Requests"
        Private Sub WritePrelogin()
            ' VERSION, ENCRYPTION (2: not supported), INSTOPT and MARS, the terminator, their data.
            mOut.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                   16, 0, 0, 0, 0, 0, 2, 0, 0})
        End Sub

        ''' <summary>
        ''' Any user and password are accepted; the database named in LOGIN7 is reported back.
        ''' </summary>
        Private Sub WriteLogin(ByVal Login() As Byte)
            Dim Catalog As String = Encoding.Unicode.GetString(Login, BitConverter.ToUInt16(Login, 68), BitConverter.ToUInt16(Login, 70) * 2)
            ' Every login opens the same SQLite file, whatever catalog it names, whereas SQL
            ' Server switches to the named database and rejects one that does not exist.
            mDatabase = New SqliteConnection("Data Source=" & mDatabaseFile)
            mDatabase.Open()

            WriteEnvChange(1, If(Catalog = "", "master", Catalog), "")
            Dim Start As Long = StartToken(&HE3)
            mOut.Write(CByte(7))
            mOut.Write(CByte(COLLATION.Length))
            mOut.Write(COLLATION)
            mOut.Write(CByte(0))
            EndToken(Start)
            Start = StartToken(&HAD)
            mOut.Write(New Byte() {1, &H74, 0, 0, 4})
            WriteBVarChar("SqlServer stand-in")
            mOut.Write(New Byte() {16, 0, 0, 1})
            EndToken(Start)
            ' The packet size reported is always PACKET_SIZE, and the size the client asks for in
            ' LOGIN7 is never read, while SQL Server reports the size it agreed to for that login.
            WriteEnvChange(4, PACKET_SIZE.ToString(), PACKET_SIZE.ToString())
            WriteDone(&HFD, 0, 0, 0)
        End Sub

        Private Sub RunBatch(ByVal Message() As Byte)
            Dim Skip As Integer = BitConverter.ToInt32(Message, 0)
            ' The batch text goes to SQLite as it stands, so T-SQL that SQLite does not accept
            ' fails here though SQL Server would run it.
            RunSql(Encoding.Unicode.GetString(Message, Skip, Message.Length - Skip), New List(Of SqliteParameter), &HFD)
        End Sub

        ''' <summary>
        ''' sp_executesql: the statement, the parameter declarations, then the named values.
        ''' </summary>
        Private Sub RunRpc(ByVal Message() As Byte)
            Dim Reader As New BinaryReader(New MemoryStream(Message))
            Reader.ReadBytes(Reader.ReadInt32() - 4)
            Dim NameLength As Integer = Reader.ReadUInt16()
            ' The procedure id or name is read past and never checked, so every RPC request runs
            ' as sp_executesql, unlike SQL Server, which runs the procedure it names.
            If NameLength = &HFFFF Then Reader.ReadUInt16() Else Reader.ReadBytes(NameLength * 2)
            Reader.ReadUInt16()

            Dim Values As New List(Of SqliteParameter)
            While Reader.BaseStream.Position < Reader.BaseStream.Length
                Dim Name As String = Encoding.Unicode.GetString(Reader.ReadBytes(Reader.ReadByte() * 2))
                Reader.ReadByte()
                Values.Add(New SqliteParameter(Name, ReadValue(Reader)))
            End While
            Dim Sql As String = CStr(Values(0).Value)
            Values.RemoveRange(0, Math.Min(2, Values.Count))
            RunSql(Sql, Values, &HFF)
            WriteDone(&HFE, 0, 0, 0)
        End Sub

        ''' <summary>
        ''' One parameter value after its TYPE_INFO, for the types SqlClient sends.
        ''' </summary>
        Private Function ReadValue(ByVal Reader As BinaryReader) As Object
            Dim TypeId As Byte = Reader.ReadByte()
            Select Case TypeId
                Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                    Reader.ReadByte()
                    Dim Data() As Byte = Reader.ReadBytes(Reader.ReadByte())
                    If Data.Length = 0 Then Return DBNull.Value
                    If TypeId = &H68 Then Return Data(0) <> 0
                    If TypeId = &H6D Then Return If(Data.Length = 4, BitConverter.ToSingle(Data, 0), BitConverter.ToDouble(Data, 0))
                    If TypeId = &H6F Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(Data, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(Data, 4) / 0.3))
                    Select Case Data.Length
                        Case 1 : Return Data(0)
                        Case 2 : Return BitConverter.ToInt16(Data, 0)
                        Case 4 : Return BitConverter.ToInt32(Data, 0)
                        Case Else : Return BitConverter.ToInt64(Data, 0)
                    End Select
                Case &H29 ' TIMEN: the scale, then 10^-scale seconds since midnight
                    Dim Scale As Integer = Reader.ReadByte()
                    Dim Data() As Byte = Reader.ReadBytes(Reader.ReadByte())
                    If Data.Length = 0 Then Return DBNull.Value
                    Dim Units As Long = 0
                    For i As Integer = Data.Length - 1 To 0 Step -1
                        Units = Units * 256 + Data(i)
                    Next
                    Return New TimeSpan(Units * CLng(10 ^ (7 - Scale)))
                Case &HE7, &HEF, &HA7, &HAF ' NVARCHAR, NCHAR, VARCHAR, CHAR
                    Dim MaxLength As Integer = Reader.ReadUInt16()
                    Reader.ReadBytes(COLLATION.Length)
                    Dim Data As New MemoryStream()
                    If MaxLength = &HFFFF Then
                        ' (MAX) values come in chunks that end with a zero length.
                        If Reader.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return DBNull.Value
                        Dim Chunk As Integer = Reader.ReadInt32()
                        While Chunk > 0
                            Data.Write(Reader.ReadBytes(Chunk), 0, Chunk)
                            Chunk = Reader.ReadInt32()
                        End While
                    Else
                        Dim Length As Integer = Reader.ReadUInt16()
                        If Length = &HFFFF Then Return DBNull.Value
                        Data.Write(Reader.ReadBytes(Length), 0, Length)
                    End If
                    If TypeId = &HE7 OrElse TypeId = &HEF Then Return Encoding.Unicode.GetString(Data.ToArray())
                    Return Encoding.GetEncoding(1252).GetString(Data.ToArray())
                Case Else
                    ' Parameter types outside this list, such as decimal, binary or datetime2, are
                    ' refused here, while SQL Server accepts them.
                    Throw New NotSupportedException("Parameter type 0x" & TypeId.ToString("X2") & " is not supported.")
            End Select
        End Function
#End Region

#Region "Results"
        ''' <summary>
        ''' Runs the batch and writes its result sets, then the rows that it changed.
        ''' </summary>
        Private Sub RunSql(ByVal Sql As String, ByVal Values As List(Of SqliteParameter), ByVal DoneToken As Byte)
            Dim Before As Long = TotalChanges()
            Dim ResultSets As Integer = 0
            Using Cmd As New SqliteCommand(Sql, mDatabase)
                Cmd.Parameters.AddRange(Values.ToArray())
                Using Reader As SqliteDataReader = Cmd.ExecuteReader()
                    Dim More As Boolean = Reader.FieldCount > 0
                    While More
                        WriteResultSet(Reader, DoneToken)
                        ResultSets += 1
                        More = Reader.NextResult()
                    End While
                End Using
            End Using
            Dim Changed As Long = TotalChanges() - Before
            If ResultSets = 0 OrElse Changed > 0 Then
                WriteDone(DoneToken, &H10, 0, Changed)
            Else
                WriteDone(DoneToken, 0, 0, 0)
            End If
        End Sub

        Private Function TotalChanges() As Long
            Using Cmd As New SqliteCommand("SELECT total_changes()", mDatabase)
                Return CLng(Cmd.ExecuteScalar())
            End Using
        End Function

        ''' <summary>
        ''' COLMETADATA, one ROW per row, and a DONE with the row count for SELECT.
        ''' </summary>
        Private Sub WriteResultSet(ByVal Reader As SqliteDataReader, ByVal DoneToken As Byte)
            Dim Kinds(Reader.FieldCount - 1) As Type
            mOut.Write(CByte(&H81))
            mOut.Write(CUShort(Kinds.Length))
            For i As Integer = 0 To Kinds.Length - 1
                Kinds(i) = ColumnKind(Reader.GetFieldType(i), Reader.GetDataTypeName(i))
                mOut.Write(0)
                mOut.Write(CUShort(1))
                WriteTypeInfo(Kinds(i))
                WriteBVarChar(Reader.GetName(i))
            Next

            Dim Count As Long = 0
            Dim Row(Kinds.Length - 1) As Object
            While Reader.Read()
                For i As Integer = 0 To Kinds.Length - 1
                    Row(i) = AsKind(Kinds(i), Reader.GetValue(i))
                Next
                mOut.Write(CByte(&HD1))
                For i As Integer = 0 To Kinds.Length - 1
                    WriteValue(Kinds(i), Row(i))
                Next
                Count += 1
            End While
            WriteDone(DoneToken, &H11, &HC1, Count)
        End Sub

        ''' <summary>
        ''' The .NET type whose SQL Server type a column is sent as; SQLite's time columns read as
        ''' dates, so their declared type decides.
        ''' </summary>
        Private Function ColumnKind(ByVal FieldType As Type, ByVal DeclaredType As String) As Type
            If DeclaredType.Split("("c)(0).Trim().ToLower() = "time" Then Return GetType(TimeSpan)
            Select Case Type.GetTypeCode(FieldType)
                Case TypeCode.Boolean : Return GetType(Boolean)
                Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32 : Return GetType(Integer)
                Case TypeCode.Int64 : Return GetType(Long)
                Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : Return GetType(Double)
                Case TypeCode.DateTime : Return GetType(DateTime)
                Case Else : Return GetType(String)
            End Select
        End Function

        Private Function AsKind(ByVal Kind As Type, ByVal Value As Object) As Object
            If TypeOf Value Is DBNull Then Return Value
            If Kind Is GetType(TimeSpan) Then
                If TypeOf Value Is DateTime Then Return CDate(Value).TimeOfDay
                Return TimeSpan.Parse(CStr(Value), CultureInfo.InvariantCulture)
            End If
            Return Convert.ChangeType(Value, Kind, CultureInfo.InvariantCulture)
        End Function

        Private Sub WriteTypeInfo(ByVal Kind As Type)
            Select Case Type.GetTypeCode(Kind)
                Case TypeCode.Int32 : mOut.Write(New Byte() {&H26, 4})
                Case TypeCode.Int64 : mOut.Write(New Byte() {&H26, 8})
                Case TypeCode.Boolean : mOut.Write(New Byte() {&H68, 1})
                Case TypeCode.Double : mOut.Write(New Byte() {&H6D, 8})
                Case TypeCode.DateTime : mOut.Write(New Byte() {&H6F, 8})
                Case TypeCode.String
                    ' Every text column is sent as NVARCHAR with the one fixed collation, whatever
                    ' its declared type, where SQL Server reports each column's own type and
                    ' collation.
                    mOut.Write(New Byte() {&HE7, &H40, &H1F})
                    mOut.Write(COLLATION)
                Case Else : mOut.Write(New Byte() {&H29, 7})
            End Select
        End Sub

        Private Sub WriteValue(ByVal Kind As Type, ByVal Value As Object)
            If TypeOf Value Is DBNull Then
                If Kind Is GetType(String) Then mOut.Write(CUShort(&HFFFF)) Else mOut.Write(CByte(0))
                Return
            End If
            Select Case Type.GetTypeCode(Kind)
                Case TypeCode.Int32 : mOut.Write(CByte(4)) : mOut.Write(CInt(Value))
                Case TypeCode.Int64 : mOut.Write(CByte(8)) : mOut.Write(CLng(Value))
                Case TypeCode.Boolean : mOut.Write(CByte(1)) : mOut.Write(CBool(Value))
                Case TypeCode.Double : mOut.Write(CByte(8)) : mOut.Write(CDbl(Value))
                Case TypeCode.DateTime
                    ' Days since 1900-01-01, then 1/300 seconds since midnight.
                    Dim Moment As DateTime = CDate(Value)
                    mOut.Write(CByte(8))
                    mOut.Write(CInt((Moment.Date - New DateTime(1900, 1, 1)).TotalDays))
                    mOut.Write(CInt(Math.Round(Moment.TimeOfDay.TotalMilliseconds * 0.3)))
                Case TypeCode.String
                    Dim Data() As Byte = Encoding.Unicode.GetBytes(CStr(Value))
                    mOut.Write(CUShort(Data.Length))
                    mOut.Write(Data)
                Case Else
                    ' TIME(7): five bytes of 100 ns units.
                    mOut.Write(CByte(5))
                    mOut.Write(BitConverter.GetBytes(CType(Value, TimeSpan).Ticks), 0, 5)
            End Select
        End Sub
#End Region

#Region "Tokens"
        ''' <summary>
        ''' SQLite's error code and message as a severity 16 error.
        ''' </summary>
        Private Sub WriteError(ByVal Ex As Exception)
            Dim Number As Integer = 50000
            Dim Message As String = Ex.Message
            If TypeOf Ex Is SqliteException Then
                ' The error number is SQLite's error code and the text is SQLite's message, not
                ' the number and text that SQL Server gives for the same failure; severity and
                ' state are also fixed below.
                Number = CInt(CType(Ex, SqliteException).ErrorCode)
                Message = Message.Substring(Message.IndexOf(vbLf) + 1)
            End If
            Dim Start As Long = StartToken(&HAA)
            mOut.Write(Number)
            mOut.Write(New Byte() {1, 16})
            mOut.Write(CUShort(Message.Length))
            mOut.Write(Encoding.Unicode.GetBytes(Message))
            WriteBVarChar("SqlServer")
            WriteBVarChar("")
            mOut.Write(1)
            EndToken(Start)
        End Sub

        Private Sub WriteEnvChange(ByVal ChangeType As Byte, ByVal NewValue As String, ByVal OldValue As String)
            Dim Start As Long = StartToken(&HE3)
            mOut.Write(ChangeType)
            WriteBVarChar(NewValue)
            WriteBVarChar(OldValue)
            EndToken(Start)
        End Sub

        Private Sub WriteDone(ByVal TokenType As Byte, ByVal Status As Integer, ByVal CurCmd As Integer, ByVal Count As Long)
            mOut.Write(TokenType)
            mOut.Write(CUShort(Status))
            mOut.Write(CUShort(CurCmd))
            mOut.Write(Count)
        End Sub

        Private Sub WriteBVarChar(ByVal Text As String)
            mOut.Write(CByte(Text.Length))
            mOut.Write(Encoding.Unicode.GetBytes(Text))
        End Sub

        ''' <summary>
        ''' Writes the token type and room for its length, which EndToken fills in.
        ''' </summary>
        Private Function StartToken(ByVal TokenType As Byte) As Long
            mOut.Write(TokenType)
            mOut.Write(CUShort(0))
            Return mOut.BaseStream.Position
        End Function

        Private Sub EndToken(ByVal Start As Long)
            Dim Length As Long = mOut.BaseStream.Position - Start
            mOut.Seek(CInt(Start - 2), SeekOrigin.Begin)
            mOut.Write(CUShort(Length))
            mOut.Seek(0, SeekOrigin.End)
        End Sub
#End Region
    End Class
End Namespace
