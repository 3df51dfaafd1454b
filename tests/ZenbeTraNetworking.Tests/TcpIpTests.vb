''' <summary>
''' Exercises the TCP connection layer over loopback. XPlmTcpIpServer listens on a port found free
''' just before, the ConnectionAccepted handler captures the server-side connection, and both ends
''' are polled with GetAndRemoveData until a message arrives. One test sends a request and a reply
''' through FenraTraTcpIpClient in Request_Response style. The other speaks STRING_MESSAGES framing
''' from a raw socket, a 4-byte length followed by the text, to check that frames are split and
''' joined across writes and that a negative length closes the connection. Each test shuts the
''' server down in Finally.
''' </summary>
Public Class TcpIpTests
    ''' <summary>
    ''' Binding to port 0 lets the system pick an unused port. The listener is stopped again so that
    ''' the server can bind that same port.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Polls every 20 ms for about 10 seconds. On timeout it returns Nothing, which the caller
    ''' meets as a failed assertion or a NullReferenceException.
    ''' </summary>
    Private Shared Function WaitFor(Of T As Class)(ByVal poll As Func(Of T)) As T
        Dim timer As Stopwatch = Stopwatch.StartNew()
        Dim value As T = poll()
        While value Is Nothing AndAlso timer.Elapsed.TotalSeconds < 10
            Threading.Thread.Sleep(20)
            value = poll()
        End While
        Return value
    End Function

    <Fact>
    Public Sub RequestAndReply_ArriveAsSent()
        Dim server As New XPlmTcpIpServer()
        Dim accepted As IXPlmConnection = Nothing
        ' The handler runs when the server accepts a connection and stores it in accepted, which
        ' WaitFor then polls.
        AddHandler server.ConnectionAccepted, Sub(con) accepted = con
        Dim port As Integer = FreePort()
        server.Run("127.0.0.1", port, XPlmConnectionStyles.Request_Response)
        Try
            Using client As IXPlmConnection = FenraTraTcpIpClient.Connect("127.0.0.1", port, XPlmConnectionStyles.Request_Response)
                ' The non-ASCII characters check that the text arrives unchanged, not only ASCII.
                Dim request As String = "<Parameter><Field Name=""Größe"">M8 × 20</Field></Parameter>"
                Assert.True(client.Send(request))

                Dim serverSide As IXPlmConnection = WaitFor(Function() accepted)
                Assert.NotNull(serverSide)
                Dim received As FenraTraDataContainer = WaitFor(Function() serverSide.GetAndRemoveData())
                Assert.True(received.IsMessage)
                Assert.Equal(request, received.Message)
                Assert.Equal(1, server.ConnectionCount)

                Dim reply As String = "<Parameter><Field Name=""Result"">OK</Field></Parameter>"
                Assert.True(serverSide.Send(New FenraTraDataContainer(reply)))
                Dim answer As FenraTraDataContainer = WaitFor(Function() client.GetAndRemoveData())
                Assert.True(answer.IsMessage)
                Assert.Equal(reply, answer.Message)
                Assert.Null(client.GetAndRemoveData())
            End Using
        Finally
            server.Shutdown()
        End Try
    End Sub

    <Fact>
    Public Sub Frames_AreSplitAndJoined_AndANegativeLengthClosesTheConnection()
        Dim server As New XPlmTcpIpServer()
        Dim accepted As IXPlmConnection = Nothing
        AddHandler server.ConnectionAccepted, Sub(con) accepted = con
        Dim port As Integer = FreePort()
        server.Run("127.0.0.1", port, XPlmConnectionStyles.STRING_MESSAGES)
        Try
            Using raw As New Net.Sockets.TcpClient()
                raw.Connect("127.0.0.1", port)
                ' BitConverter writes the Integer in machine byte order, little-endian on x86 and
                ' x64, so first becomes 05 00 00 00 followed by 5 ASCII bytes. Length equals the
                ' byte count because every character is ASCII.
                Dim frame = Function(msg As String) BitConverter.GetBytes(msg.Length).Concat(Text.Encoding.ASCII.GetBytes(msg)).ToArray()
                ' Two frames in one write, then one frame in two writes, the cut inside its length.
                Dim joined As Byte() = frame("first").Concat(frame("second")).ToArray()
                raw.Client.Send(joined)
                Dim third As Byte() = frame("third")
                ' Only two of the four length bytes go first. The 200 ms pause lets them arrive on
                ' their own before the rest of the frame.
                raw.Client.Send(third.Take(2).ToArray())
                Threading.Thread.Sleep(200)
                raw.Client.Send(third.Skip(2).ToArray())

                Dim serverSide As IXPlmConnection = WaitFor(Function() accepted)
                For Each expected As String In {"first", "second", "third"}
                    Assert.Equal(expected, WaitFor(Function() serverSide.GetAndRemoveData()).Message)
                Next

                ' A length of -1 is expected to close the connection and leave the invalid-length
                ' exception for GetAndRemoveException.
                raw.Client.Send(BitConverter.GetBytes(-1))
                Dim timer As Stopwatch = Stopwatch.StartNew()
                While Not serverSide.IsClosed AndAlso timer.Elapsed.TotalSeconds < 10
                    Threading.Thread.Sleep(20)
                End While
                Assert.True(serverSide.IsClosed)
                Assert.Equal("Invalid message length: -1.", serverSide.GetAndRemoveException().Message)
            End Using
        Finally
            server.Shutdown()
        End Try
    End Sub
End Class
