' Accepts clients on port 8080 alongside a running Sender task, and watches each client until its
' stream ends, then reports the shutdown through SendToClientAsync. The inner loop wakes when a
' new connection, the sender task or the current receiver task finishes. It restarts a faulted
' sender and leaves the loop when the receiver completes. SendToClientAsync writes to the client
' whose handler ran last.
Imports System.Net.Sockets
Public Class RelayServer
    Private currentClient As TcpClient

    Public Async Function StartAsync() As Task
        Dim listener = New TcpListener(Net.IPAddress.Any, 8080)
        listener.Start()
        Dim sender = New Sender(Program.FBHost, Program.FBPort, Program.Queue, Me, CancellationToken.None)
        Dim senderTask = sender.StartAsync()

        ' Only one accept is pending at a time, kept from the inner loop to the next pass.
        Dim connectionTask = listener.AcceptTcpClientAsync()
        While True
            Dim connection = Await connectionTask
            connectionTask = listener.AcceptTcpClientAsync()

            Dim handle =
                Async Function(client As TcpClient)
                    currentClient = client
                    Try
                        While True
                            ' ReadAsync returns 0 once the client closes its side, so one-byte
                            ' reads loop until then; a read exception also ends the loop through
                            ' the empty Catch.
                            If Await client.GetStream().ReadAsync(New Byte(0) {}, 0, 1) = 0 Then Exit While
                        End While
                    Catch
                    End Try

                    Try
                        Await SendToClientAsync($"Client shutdown ({listener.Server.SocketType})")
                    Finally
                        currentClient = Nothing
                        client.Close()
                    End Try
                End Function

            Dim receiverTask As Task = handle(connection)
            While True

                Await Task.WhenAny(connectionTask, senderTask, receiverTask)

                If receiverTask.IsCompleted Then
                    Exit While
                End If

                If senderTask.IsFaulted Then
                    senderTask = sender.StartAsync()
                End If

                If connectionTask.IsCompleted Then
                    Dim later = Await connectionTask
                    connectionTask = listener.AcceptTcpClientAsync()

                    ' A later connection is not served at once: its handler is chained to run
                    ' after the current receiver task completes.
                    receiverTask = receiverTask.ContinueWith(Function(x) handle(later)).Unwrap()
                End If
            End While

        End While

    End Function

    Public Async Function SendToClientAsync(text As String) As Task
        If currentClient Is Nothing Then Return
        Dim data = Encoding.ASCII.GetBytes(text)
        Await currentClient.GetStream().WriteAsync(data, 0, data.Length)
    End Function
End Class
