' Waits for one inbound connection on port 6000, then repeatedly sends messages over its stream.
Imports System.Net
Imports System.Net.Sockets

Public Class Sender
    Public Async Function StartAsync() As Task
        Dim client As TcpClient = Nothing
        Dim stream As NetworkStream = Nothing
        While True
            ' If keeps the existing client and stream, so AcceptConnection, which opens a new
            ' listener on each call, runs only on the first pass.
            client = If(client, Await AcceptConnection())
            stream = If(stream, client.GetStream())
            Await SendMessagesAsync(stream)
        End While
    End Function

    Private Async Function AcceptConnection() As Task(Of TcpClient)
        Dim listener As New TcpListener(IPAddress.Any, 6000)
        listener.Start()
        Dim client = Await listener.AcceptTcpClientAsync()
        listener.Stop()
        Logger.Info($"Accepted connection: {client.Client.RemoteEndPoint}")
        Return client
    End Function

    Private Async Function SendMessagesAsync(stream As NetworkStream) As Task
        ' Each call gets a new, empty queue.
        Dim queue As New MessageQueue

    End Function
End Class
