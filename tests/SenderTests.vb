''' <summary>
''' Runs Sender against a loopback TcpListener that plays the gateway, and also checks Logger and
''' MessageQueue directly. Each sender test fills a MessageQueue, starts Sender on a pool thread
''' through StartSender, reads lines from the connection the listener accepts, and finally cancels
''' the returned token source. Between them the tests cover ordered delivery with removal from the
''' queue, reaching a port that only starts listening later, and resending over a new connection
''' after the first one was closed.
''' </summary>
Public Class SenderTests
    Private Shared Function StartSender(port As Integer, queue As MessageQueue) As CancellationTokenSource
        Dim cts As New CancellationTokenSource()
        ' The task StartAsync returns is never observed; the test stops the sender only by
        ' cancelling the token.
        Task.Run(Function() New Sender("127.0.0.1", port, queue, New RelayServer(), cts.Token).StartAsync())
        Return cts
    End Function

    ' The first line that the gateway's next connection sends.
    Private Shared Function NextLine(gateway As TcpListener) As String
        Dim accepted = gateway.AcceptTcpClientAsync()
        Assert.True(accepted.Wait(10000))
        accepted.Result.ReceiveTimeout = 10000
        ' ReadLine drops the CRLF the messages carry, so "late" compares equal to "late" & vbCrLf.
        Return New StreamReader(accepted.Result.GetStream()).ReadLine()
    End Function

    <Fact>
    Public Sub QueuedMessagesArriveInOrderAndLeaveTheQueue()
        Dim gateway As New TcpListener(IPAddress.Loopback, 0)
        gateway.Start()
        Dim queue As New MessageQueue()
        queue.Enqueue(New Message(1, "first" & vbCrLf))
        queue.Enqueue(New Message(2, "second" & vbCrLf))
        Using cts = StartSender(CType(gateway.LocalEndpoint, IPEndPoint).Port, queue)
            Dim client = gateway.AcceptTcpClient()
            client.ReceiveTimeout = 10000
            Dim reader As New StreamReader(client.GetStream(), Encoding.ASCII)
            Assert.Equal("first", reader.ReadLine())
            Assert.Equal("second", reader.ReadLine())
            ' Removal can lag the write, so the queue is polled for up to 5 seconds.
            Assert.True(SpinWait.SpinUntil(Function() queue.Count = 0, 5000))
            cts.Cancel()
        End Using
    End Sub

    <Fact>
    Public Sub ReachesAGatewayThatListensLater()
        Dim gateway As New TcpListener(IPAddress.Loopback, 0)
        gateway.Start()
        Dim port = CType(gateway.LocalEndpoint, IPEndPoint).Port
        ' Stopping frees the port, so connection attempts fail until a listener on the same port
        ' starts below.
        gateway.Stop()
        Dim queue As New MessageQueue()
        queue.Enqueue(New Message(1, "late" & vbCrLf))
        Using cts = StartSender(port, queue)
            ' The one-second pause makes the sender try while nothing listens.
            Thread.Sleep(1000)
            gateway = New TcpListener(IPAddress.Loopback, port)
            gateway.Start()
            Assert.Equal("late", NextLine(gateway))
            cts.Cancel()
        End Using
    End Sub

    <Fact>
    Public Sub LineTypedAfterTheGatewayClosedIsSentOnceReconnected()
        Dim gateway As New TcpListener(IPAddress.Loopback, 0)
        gateway.Start()
        Dim queue As New MessageQueue()
        Using cts = StartSender(CType(gateway.LocalEndpoint, IPEndPoint).Port, queue)
            ' Closing the first connection at once means "again" can only arrive over a new
            ' connection.
            gateway.AcceptTcpClient().Close()
            Thread.Sleep(500)
            queue.Enqueue(New Message(1, "again" & vbCrLf))
            Assert.Equal("again", NextLine(gateway))
            cts.Cancel()
        End Using
    End Sub

    <Fact>
    Public Sub StoredLogLineIsInTheLogFile()
        ' The GUID makes the line unique, so an older entry in the log cannot satisfy the check.
        Dim text = "stored " & Guid.NewGuid().ToString()
        Logger.Info(text, True)
        Assert.Contains(text, File.ReadAllLines("ComCom.log"))
    End Sub

    <Fact>
    Public Sub PeekOnAnEmptyQueueThrows()
        Assert.Throws(Of InvalidOperationException)(Function() New MessageQueue().Peek())
    End Sub
End Class
