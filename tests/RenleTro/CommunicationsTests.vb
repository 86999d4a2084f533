Imports System.Net
Imports System.Net.Sockets
Imports RenleTro.Communications

Namespace Library
    Public Class CommunicationsTests
        Private Shared Function NewSocket() As Socket
            Return New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        End Function

        <Fact>
        Public Sub SocketConnectReachesListenerByAddressAndByHostName()
            ' Port 0 gives a free loopback port, and the Finally block stops the listener whatever
            ' the assertions do.
            Dim Listener As New TcpListener(IPAddress.Loopback, 0)
            Listener.Start()
            Try
                Dim Port As Integer = CType(Listener.LocalEndpoint, IPEndPoint).Port
                Dim ByAddress As Socket = NewSocket()
                Assert.True(SocketConnect(ByAddress, IPAddress.Loopback, Port))
                Assert.True(ByAddress.Connected)
                ' The two intervals cannot be read back through GetSocketOption, so each call is
                ' checked only for leaving keep-alive switched on, and the second call shows it
                ' can be applied again to a socket that already has it.
                SetKeepAlive(ByAddress, 30000, 1000)
                Assert.NotEqual(0, CInt(ByAddress.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive)))
                SetKeepAlive(ByAddress, 60000, 5000)
                Assert.NotEqual(0, CInt(ByAddress.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive)))
                ByAddress.Close()
                Dim ByName As Socket = NewSocket()
                ' The same port is reached again with the address given as text.
                Assert.True(SocketConnect(ByName, "127.0.0.1", Port))
                ByName.Close()
            Finally
                Listener.Stop()
            End Try
        End Sub

        <Fact>
        Public Sub SocketConnectToAClosedPortClosesTheSocket()
            Dim Listener As New TcpListener(IPAddress.Loopback, 0)
            Listener.Start()
            Dim Port As Integer = CType(Listener.LocalEndpoint, IPEndPoint).Port
            ' Stopping the listener frees the port, so the connect that follows is refused.
            Listener.Stop()
            Dim Refused As Socket = NewSocket()
            Assert.False(SocketConnect(Refused, "localhost", Port, 500))
            ' Reading Available on a disposed socket throws, which shows that SocketConnect closed
            ' the socket when the connection failed.
            Assert.Throws(Of ObjectDisposedException)(Function() Refused.Available)
        End Sub

        <Fact>
        Public Sub StringSplitKeepsEmptyEntriesAndPortSorterOrdersByNumber()
            ' A trailing separator yields a trailing empty entry, and "a,,b," gives four entries.
            Assert.Equal(New String() {"a", "", "b", ""}, StringSplit("a,,b,", ","))
            ' "::" acts as one separator, so it produces no empty entry between x and y.
            Assert.Equal(New String() {"x", "y"}, StringSplit("x::y", "::"))
            ' Empty input gives Nothing, not an empty array.
            Assert.Null(StringSplit("", ","))
            Dim Ports() As String = {"COM10", "COM2", "COM1"}
            ' Ordinal text order would put COM10 before COM2, so the sorter compares by port
            ' number.
            Array.Sort(Ports, New PortSorter())
            Assert.Equal(New String() {"COM1", "COM2", "COM10"}, Ports)
            ' Names with different prefixes compare as equal.
            Assert.Equal(0, New PortSorter().Compare("LPT1", "COM2"))
        End Sub
    End Class
End Namespace
