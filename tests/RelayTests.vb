' One RelayServer for the whole class, since it listens on the fixed port 8080.
Public Class RelayTests
    Private Shared ReadOnly Gateway As New TcpListener(IPAddress.Loopback, 0)
    Private Shared ReadOnly GatewayClient As Task(Of TcpClient)

    Shared Sub New()
        Gateway.Start()
        Program.FBHost = "127.0.0.1"
        Program.FBPort = CType(Gateway.LocalEndpoint, IPEndPoint).Port
        ' A pool thread keeps the relay off the test runner's synchronization context; waiting for
        ' StartAsync to return means the listener on 8080 has started.
        Task.Factory.StartNew(Function() New RelayServer().StartAsync()).Wait()
        GatewayClient = Gateway.AcceptTcpClientAsync()
    End Sub

    Private Shared Function Connect() As StreamReader
        Dim client As New TcpClient("127.0.0.1", 8080)
        client.ReceiveTimeout = 10000
        Thread.Sleep(300)
        Return New StreamReader(client.GetStream(), Encoding.ASCII)
    End Function

    Private Shared Sub Answer(text As String)
        Dim data = Encoding.ASCII.GetBytes(text & vbCrLf)
        GatewayClient.Result.GetStream().Write(data, 0, data.Length)
    End Sub

    Private Shared Function Leave(reader As StreamReader) As String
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
        Dim b = Connect()
        Answer("to a")
        Assert.Equal("to a", a.ReadLine())
        Assert.Equal("Client shutdown (Stream)", Leave(a))
        Thread.Sleep(300)
        Answer("to b")
        Assert.Equal("to b", b.ReadLine())
        Assert.Equal("Client shutdown (Stream)", Leave(b))
    End Sub
End Class
