' Connects sockets with a bounded wait, sets keep-alive timing, splits strings on a
' multi-character separator and orders serial port names by number. The host and address
' SocketConnect overloads reduce their input to an endpoint and end in the endpoint version. That
' version closes the socket whenever the attempt times out or does not connect, so a retry needs a
' new socket.
Namespace Communications
    Public Module Misc
        ''' <summary>
        ''' BeginConnect plus a timed WaitOne bound the wait to Timeout_ms. True needs both a
        ''' signalled handle and Connected, because a refused connect also signals the handle.
        ''' EndConnect runs only on success.
        ''' </summary>
        Public Function SocketConnect(ByRef NewSocket As Net.Sockets.Socket, ByVal RemoteEP As Net.EndPoint, Optional ByVal Timeout_ms As Int32 = 1000) As Boolean
            Dim Result As Boolean = False
            Dim AsyncResult As IAsyncResult
            Dim WaitResult As Boolean
            AsyncResult = NewSocket.BeginConnect(RemoteEP, Nothing, Nothing)
            If (AsyncResult Is Nothing) Then
                NewSocket.Close()
            Else
                WaitResult = AsyncResult.AsyncWaitHandle.WaitOne(Timeout_ms, False)
                If (WaitResult = True) And NewSocket.Connected Then
                    NewSocket.EndConnect(AsyncResult)
                    Result = True
                Else
                    NewSocket.Close()
                End If
            End If
            Return Result
        End Function

        Public Function SocketConnect(ByRef NewSocket As Net.Sockets.Socket, ByVal Address As Net.IPAddress, ByVal Port As Int32, Optional ByVal Timeout_ms As Int32 = 1000) As Boolean
            Dim RemoteEP As Net.IPEndPoint = New Net.IPEndPoint(Address, Port)
            Return SocketConnect(NewSocket, RemoteEP, Timeout_ms)
        End Function

        ''' <summary>
        ''' A literal IP parses directly. For a host name the parse exception is swallowed and DNS
        ''' is asked instead, using only its first address. DNS errors reach the caller, while
        ''' finding no address returns False with the socket left open.
        ''' </summary>
        Public Function SocketConnect(ByRef NewSocket As Net.Sockets.Socket, ByVal Host As String, ByVal Port As Int32, Optional ByVal Timeout_ms As Int32 = 1000) As Boolean
            Dim HostAddress As Net.IPAddress = Nothing
            Try
                HostAddress = Net.IPAddress.Parse(Host)
            Catch ex As Exception
                'do nothing
            End Try
            If HostAddress Is Nothing Then
                'Get the address from the host name if the parse failed
                Dim IpList() As Net.IPAddress = Net.Dns.GetHostEntry(Host).AddressList
                If (Not IpList Is Nothing) AndAlso (IpList.Length > 0) Then
                    HostAddress = IpList(0)
                End If
            End If
            If Not HostAddress Is Nothing Then
                Return SocketConnect(NewSocket, HostAddress, Port, Timeout_ms)
            End If
            Return False
        End Function

        ' Set/Change Socket KeepAlive
        Public Sub SetKeepAlive(ByVal [Sock] As Net.Sockets.Socket, ByVal [Timeout_ms] As UInteger, ByVal [Interval_ms] As UInteger)

            ' KeepAliveValues takes three 32-bit values in sequence: the on flag, the idle time
            ' before the first probe and the interval between probes, both times in milliseconds.
            Dim Params(11) As Byte '12 Bytes

            Dim KeepAliveValue As UInteger = 1 ' the on/off switch: keep-alive on, with these timings

            Array.Copy(BitConverter.GetBytes(KeepAliveValue), 0, Params, 0, 4)
            Array.Copy(BitConverter.GetBytes(Timeout_ms), 0, Params, 4, 4)
            Array.Copy(BitConverter.GetBytes(Interval_ms), 0, Params, 8, 4)

            Dim ReturnArray As Byte() = New Byte(3) {}

            Sock.IOControl(Net.Sockets.IOControlCode.KeepAliveValues, Params, ReturnArray)

        End Sub


        ''' <summary>
        ''' Keeps empty pieces between adjacent separators and at either end, so "a;;b;" split on
        ''' ";" gives {"a", "", "b", ""}. Empty input returns Nothing, not an empty array, and an
        ''' empty separator returns the input alone.
        ''' </summary>
        Public Function StringSplit(ByVal thisString As String, ByVal separator As String) As String()
            If String.IsNullOrEmpty(thisString) Then Return Nothing
            If String.IsNullOrEmpty(separator) Then Return New String() {thisString}
            Dim PartLength As Integer
            Dim DataList As New List(Of String)
            Dim SearchFromIndex As Integer


            SearchFromIndex = 0
            Dim SeparatorIndex As Integer = thisString.IndexOf(separator, SearchFromIndex)
            Do Until SeparatorIndex = -1
                PartLength = SeparatorIndex - SearchFromIndex
                DataList.Add(thisString.Substring(SearchFromIndex, PartLength))
                ' Searching on past the whole separator prevents overlapping matches, so "aaa"
                ' split on "aa" gives {"", "a"}.
                SearchFromIndex = SeparatorIndex + separator.Length
                SeparatorIndex = thisString.IndexOf(separator, SearchFromIndex)
            Loop
            PartLength = thisString.Length - SearchFromIndex
            DataList.Add(thisString.Substring(SearchFromIndex, PartLength))
            Dim Parts(DataList.Count - 1) As String
            Dim intloopcount As Integer
            For intloopcount = 0 To DataList.Count - 1
                Parts(intloopcount) = DataList.Item(intloopcount)
            Next
            Return Parts
        End Function

    End Module
End Namespace
Namespace Communications
    ''' <summary>
    ''' Orders names like COM9 and COM10 by their number, 9 before 10, where string order would put
    ''' COM10 first. A pair where either name is not COM plus one to three digits compares as equal.
    ''' </summary>
    Public Class PortSorter
        Implements IComparer

        Private Const REGEX_COM_PORT As String = "\ACOM[0-9]{1,3}\Z"

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim PortNumber1 As Integer
            Dim PortNumber2 As Integer
            Dim PortName1 As String = CType(x, String)
            Dim PortName2 As String = CType(y, String)
            If Not Text.RegularExpressions.Regex.IsMatch(PortName1, REGEX_COM_PORT) Then Return 0
            If Not Text.RegularExpressions.Regex.IsMatch(PortName2, REGEX_COM_PORT) Then Return 0
            PortNumber1 = CType(PortName1.Substring(3), Integer)
            PortNumber2 = CType(PortName2.Substring(3), Integer)
            Return PortNumber1.CompareTo(PortNumber2)
        End Function
    End Class
End Namespace
