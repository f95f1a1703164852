' Accepts clients on port 8080 alongside a running Sender task, and watches each client until its
' stream ends, then reports the shutdown through SendToClientAsync. The inner loop wakes when a
' new connection, the sender task or the current receiver task finishes. It restarts a faulted
' sender and leaves the loop when the receiver faults.
Imports System.Net.Sockets
Public Class RelayServer
    Public Async Function StartAsync() As Task
        Dim listener = New TcpListener(Net.IPAddress.Any, 8080)
        listener.Start()
        Dim sender = New Sender()
        Dim senderV = sender.StartAsync()

        While True
            Dim connection = Await listener.AcceptTcpClientAsync()

            Dim handle =
                Async Function(client As TcpClient)
                    Try
                        While True
                            ' ReadAsync returns 0 once the client closes its side, so one-byte
                            ' reads loop until then; a read exception also ends the loop through
                            ' the empty Catch.
                            If Await client.GetStream().ReadAsync(New Byte(0) {}, 0, 1) = 0 Then Exit While
                        End While
                    Catch
                    End Try

                    Await SendToClientAsync($"Client shutdown ({listener.Server.SocketType})")
                End Function

            Dim receiverV As Task = handle(connection)
            While True
                Dim connectionTask = listener.AcceptTcpClientAsync()

                Await Task.WhenAny(connectionTask, senderV, receiverV)

                If receiverV.IsFaulted Then
                    Exit While
                End If

                Dim senderTaskV = senderV
                If senderTaskV.IsFaulted Then
                    senderV = sender.StartAsync()
                End If

                Dim connectionTaskV = connectionTask
                If connectionTaskV.IsCompleted Then
                    connection = Await connectionTaskV

                    ' A later connection is not served at once: its handler is chained to run
                    ' after the current receiver task completes.
                    receiverV = receiverV.ContinueWith(
                        Async Function()
                            Await senderV.ContinueWith(Sub(x) connection.Close())
                            Return handle(connection)
                        End Function)
                End If
            End While

        End While

    End Function

    Public Async Function SendToClientAsync(text As String) As Task
    End Function
End Class
