' Turns a resource stream that starts with a four-byte header into plain bytes, decrypting it with
' DES when a header flag asks for it. DecryptLocked and Decrypt both reach DecryptStream under one
' shared lock, because the decrypted bytes are gathered in the shared _buffer stream. If the key
' bytes carried in the stream are all zero, the key comes from the executing assembly's public key
' token. GetPublicKeyToken parses that token out of the assembly's full name. The input must be
' seekable, since Length and Position are read throughout.
Imports System.IO
Imports System.Reflection
Imports System.Globalization

Namespace Resources
Friend NotInheritable Class DesStreamDecryptor
''' <summary>
''' Decrypt and DecryptLocked take this lock before DecryptStream writes into the shared _buffer.
''' </summary>
Private Shared ReadOnly _syncRoot As New Object
Private Shared ReadOnly _maxCapacity As Integer = Integer.MaxValue
Private Shared ReadOnly _minCapacity As Integer = Integer.MinValue
''' <summary>
''' Shared across calls: each decryption rewinds it to position 0, writes into it, and copies the
''' result out with ToArray.
''' </summary>
Private Shared ReadOnly _buffer As New MemoryStream(0)
Private Shared ReadOnly _spareBuffer As New MemoryStream(0)
Private Shared ReadOnly _reserved As Byte = Byte.MinValue
#Region "Assembly Utilities"

    Private Shared Function GetAssemblyName(ByVal targetAssembly As Assembly) As String
        Dim fullName As String = targetAssembly.FullName
        Dim commaIndex As Integer = fullName.IndexOf(","c)
        If commaIndex >= 0 Then fullName = fullName.Substring(0, commaIndex)
        Return fullName
    End Function

    ''' <summary>
    ''' Reads the 16 hex digits after "PublicKeyToken=" (both casings are tried) and returns them as
    ''' 8 bytes in text order. It returns Nothing when there is no token, when the token reads
    ''' "null", or when any step throws.
    ''' </summary>
    Private Shared Function GetPublicKeyToken(ByVal targetAssembly As Assembly) As Byte()
        Try
            Dim fullName As String = targetAssembly.FullName
            Dim tokenIndex As Integer = fullName.IndexOf("PublicKeyToken=")
            If tokenIndex < 0 Then tokenIndex = fullName.IndexOf("publickeytoken=")
            If tokenIndex < 0 Then Return Nothing

            ' 15 is the length of "PublicKeyToken=", so the index now points at the token's first
            ' character; an "n" there means the value is "null".
            tokenIndex += 15
            If fullName(tokenIndex) = "n"C OrElse fullName(tokenIndex) = "N"C Then Return Nothing

            ' get substring
            Dim tokenText As String = fullName.Substring(tokenIndex, 16)
            Dim tokenValue As Long = Long.Parse(tokenText, NumberStyles.HexNumber)
            ' BitConverter gives the bytes in machine order, least significant first on
            ' little-endian hardware, so reversing restores text order: "0102030405060708" becomes
            ' 01 02 … 08.
            Dim tokenBytes As Byte() = BitConverter.GetBytes(tokenValue)
            Array.Reverse(tokenBytes)
            Return tokenBytes
        Catch
        End Try
        Return Nothing
    End Function

#End Region
#Region "Encrypted Stream Support"

    Friend Shared Function DecryptLocked(ByVal input As Stream) As Byte()
        SyncLock _syncRoot
            Return DecryptStream(97, input)
        End SyncLock
    End Function

    Friend Shared Function Decrypt(ByVal tag As Long, ByVal input As Stream) As Byte()
        Return DecryptLocked(input)
    End Function

    ''' <summary>
    ''' Reads a flag byte and three more header bytes, then either decrypts the rest with DES or
    ''' returns it unchanged; in both cases the returned array holds only the bytes after the
    ''' header.
    ''' </summary>
    Friend Shared Function DecryptStream(ByVal tag As Long, ByVal input As Stream) As Byte()
        Dim source As Stream = input
        Dim result As MemoryStream = Nothing
        'Read the version
        Dim flags As UInt16 = input.ReadByte()
        flags = CType(Not flags, UInt16)
        flags = CType(Not flags, UInt16)
        Dim index As Integer
        ' Header bytes 2 to 4 are read and discarded so the stream sits just past the four-byte
        ' header.
        For index = 1 To 3
            Dim skipped As Integer = input.ReadByte()
        Next

        ' Flag bit 0x2 marks an encrypted payload, laid out as an 8-byte IV, then an 8-byte key,
        ' then the DES ciphertext.
        If (flags And &H2) <> 0 Then
            'Create an encryptor
            Dim des As New System.Security.Cryptography.DESCryptoServiceProvider

            'Get the IV
            Dim iv() As Byte = New Byte(7) {}
            Dim ivRead As Integer = input.Read(iv, 0, 8)
            des.IV = iv

            'Get the key
            Dim key As Byte() = New Byte(7) {}
            input.Read(key, 0, 8)

            Dim keyIsEmpty As Boolean = True
            For Each keyByte As Byte In key
                If keyByte <> 0 Then
                    keyIsEmpty = False
                    Exit For
                End If
            Next

            ' When every key byte read is zero, the key is taken from the executing assembly's
            ' public key token instead.
            If keyIsEmpty Then key = GetPublicKeyToken(Assembly.GetExecutingAssembly())

            des.Key = key

            'Get the decryptor
            'Decrypt the stream
            If _buffer Is Nothing Then
                If _maxCapacity = Int32.MaxValue Then
                    _buffer.Capacity = CType(input.Length, Integer)
                Else
                    _buffer.Capacity = _maxCapacity
                End If
            End If
            _buffer.Position = 0

            Dim decryptor As System.Security.Cryptography.ICryptoTransform = des.CreateDecryptor
            Dim inputBlockSize As Integer = decryptor.InputBlockSize
            Dim outputBlockSize As Integer = decryptor.OutputBlockSize
            Dim outputBlock() As Byte = New Byte((decryptor.OutputBlockSize) - 1) {}
            Dim inputBlock() As Byte = New Byte((decryptor.InputBlockSize) - 1) {}
            Dim position As Integer = CType(input.Position, Integer)
            Dim written As Integer
            ' The strict < leaves between one byte and one full block for TransformFinalBlock,
            ' which removes the padding. E.g. the IV and key end at position 20 and the stream is
            ' 44 long: blocks at 20 and 28 go through TransformBlock, the test fails at 36, and
            ' the last 8 bytes go to the final call.
            Do While position + inputBlockSize < input.Length

                Dim blockRead As Integer = input.Read(inputBlock, 0, inputBlockSize)
                written = decryptor.TransformBlock(inputBlock, 0, inputBlockSize, outputBlock, 0)
                _buffer.Write(outputBlock, 0, written)
                position += inputBlockSize
            Loop
            Dim lastRead As Integer = input.Read(inputBlock, 0, CType((input.Length - position), Integer))
            Dim finalBlock() As Byte = decryptor.TransformFinalBlock(inputBlock, 0, CType((input.Length - position), Integer))
            _buffer.Write(finalBlock, 0, finalBlock.Length)
            ' Setting result is what selects the ToArray branch below.
            source = _buffer
            source.Position = 0
            result = _buffer
        End If
        'Return the new stream, or the old one if it wasn't 
        'encrypted
        If Not result Is Nothing Then
            Return result.ToArray
        Else
            ' For an unencrypted stream, everything from the current position (just after the
            ' header) to the end is read in one call.
            Dim remaining() As Byte = New Byte(CType((input.Length - input.Position), Integer) - 1) {}
            input.Read(remaining, 0, remaining.Length)
            Return remaining
        End If
    End Function

#End Region
End Class
End Namespace
