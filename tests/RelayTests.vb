' One program for the whole class, since its relay listens on the fixed port 8080.
Public Class RelayTests
    ''' <summary>
    ''' Port 0 lets the system pick a free loopback port, which is passed to Program.Main as its
    ''' second argument.
    ''' </summary>
    Private Shared ReadOnly Gateway As New TcpListener(IPAddress.Loopback, 0)
    Private Shared ReadOnly GatewayClient As Task(Of TcpClient)

    Shared Sub New()
        Gateway.Start()
        ' Input is swapped before Main starts, so Main reads exactly one line, "typed", and then
        ' sees the input end.
        Console.SetIn(New StringReader("typed" & vbLf))
        Dim port = CType(Gateway.LocalEndpoint, IPEndPoint).Port.ToString()
        ' Main never returns: it waits on the relay once its input ends.
        Dim main As New Thread(Sub() Program.Main({"127.0.0.1", port})) With {.IsBackground = True}
        main.Start()
        ' The Sender connects only after the relay listens on 8080.
        GatewayClient = Gateway.AcceptTcpClientAsync()
        GatewayClient.Wait(10000)
        ' Every later read on this shared gateway connection gives up after 10 seconds instead of
        ' hanging the test run.
        GatewayClient.Result.ReceiveTimeout = 10000
    End Sub

    <Fact>
    Public Sub TypedLineReachesTheGateway()
        ' The gateway receives the console line the program forwarded.
        Assert.Equal("typed", New StreamReader(GatewayClient.Result.GetStream()).ReadLine())
    End Sub

    Private Shared Function Connect() As StreamReader
        Dim client As New TcpClient("127.0.0.1", 8080)
        client.ReceiveTimeout = 10000
        ' The pause gives the relay time to take the new connection before the test answers
        ' through the gateway.
        Thread.Sleep(300)
        Return New StreamReader(client.GetStream(), Encoding.ASCII)
    End Function

    Private Shared Sub Answer(text As String)
        ' The CRLF ending lets the client's ReadLine finish the line.
        Dim data = Encoding.ASCII.GetBytes(text & vbCrLf)
        GatewayClient.Result.GetStream().Write(data, 0, data.Length)
    End Sub

    Private Shared Function Leave(reader As StreamReader) As String
        ' Half-closing the send side still leaves the reply readable, so ReadToEnd collects
        ' whatever the relay sends until it closes the connection.
        CType(reader.BaseStream, NetworkStream).Socket.Shutdown(SocketShutdown.Send)
        Return reader.ReadToEnd()
    End Function

    <Fact>
    Public Sub GatewayAnswerAndShutdownReachTheClient()
        Dim a = Connect()
        Answer("answer")
        Assert.Equal("answer", a.ReadLine())
        Assert.Equal("Client shutdown (Stream)", Leave(a))
    End Sub

    <Fact>
    Public Sub LaterClientIsServedAfterTheFirstLeaves()
        Dim a = Connect()
        ' b connects while a is still served, so only a gets the first answer.
        Dim b = Connect()
        Answer("to a")
        Assert.Equal("to a", a.ReadLine())
        Assert.Equal("Client shutdown (Stream)", Leave(a))
        ' The pause gives the relay time to move on to b after a has left.
        Thread.Sleep(300)
        Answer("to b")
        Assert.Equal("to b", b.ReadLine())
        Assert.Equal("Client shutdown (Stream)", Leave(b))
    End Sub
End Class
