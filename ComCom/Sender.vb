' Keeps a TCP link to a gateway at host and port, sending queued messages over it and passing
' whatever it receives to the relay. Each pass of the outer loop in StartAsync is one connection
' session. ConnectAsync retries until it connects, ReceiveFromServerAsync reads the same stream
' alongside, and the send loop drains the queue. A send or connect error closes the client, and a
' new session starts two seconds later unless the token is cancelled.
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class Sender
    Private ReadOnly host As String
    Private ReadOnly port As Integer
    Private ReadOnly queue As MessageQueue
    Private ReadOnly relay As RelayServer
    ''' <summary>
    ''' This single token is shared by the reconnect, connect, send and receive loops, so cancelling
    ''' it ends all of them.
    ''' </summary>
    Private ReadOnly token As CancellationToken

    Public Sub New(host As String, port As Integer,
                   queue As MessageQueue,
                   relay As RelayServer,
                   token As CancellationToken)

        Me.host = host
        Me.port = port
        Me.queue = queue
        Me.relay = relay
        Me.token = token
    End Sub

    '---------------------------------------------------------
    ' Boucle principale : reconnexion automatique
    '---------------------------------------------------------
    Public Async Function StartAsync() As Task

        Logger.Info("Sender démarré", Program.StoreLogs)

        Do While Not token.IsCancellationRequested

            Dim client As TcpClient = Nothing

            Try

                ' Connexion TX
                client = Await ConnectAsync()

                ' The send loop shares this stream with the receive task started just below, which
                ' is not awaited and runs alongside it for the life of the connection.
                Dim stream As NetworkStream = client.GetStream()

                Logger.Info($"Connecté au serveur {host}:{port}", Program.StoreLogs)

                ' Thread parallèle : réception socket gateway → relay
                ReceiveFromServerAsync(stream)

                '---------------------------------------------------------
                ' Boucle émission
                '---------------------------------------------------------
                Do While Not token.IsCancellationRequested

                    Await queue.WaitAsync(token)

                    Dim msg As Message = Nothing

                    ' Peeking leaves the message queued, and it is committed only after the write
                    ' and flush succeed, so a message whose send fails is tried again on the next
                    ' connection.
                    If queue.TryPeek(msg) Then

                        Try

                            ' ASCII encoding turns any non-ASCII character into '?'.
                            Dim data = Encoding.ASCII.GetBytes(msg.Data)

                            Await stream.WriteAsync(data, 0, data.Length, token)
                            Await stream.FlushAsync(token)

                            Logger.Info($"TX #{msg.Id} : {msg.Data.Trim()}", Program.StoreLogs)

                            queue.Commit()

                        Catch ex As Exception

                            Logger.LogError("Erreur émission : " & ex.Message, Program.StoreLogs)

                            ' Leaving the send loop falls through to Finally, which closes the
                            ' client, and then a reconnect follows.
                            Exit Do

                        End Try

                    End If

                Loop

            Catch ex As Exception

                ' ConnectAsync also ends up here when it throws OperationCanceledException on
                ' cancellation, and the check after Finally then ends the outer loop.
                Logger.LogError("Erreur connexion RX " & Program.FBPort & " : " & ex.Message, Program.StoreLogs)

            Finally

                If client IsNot Nothing Then

                    Try
                        client.Close()
                    Catch
                    End Try

                End If

            End Try

            If token.IsCancellationRequested Then
                Exit Do
            End If

            Logger.Info("Reconnexion dans 2 secondes", Program.StoreLogs)

            ' This delay ignores the token, so a cancellation during it is seen only after the two
            ' seconds have passed.
            Await Task.Delay(2000)

        Loop

        Logger.Info("Sender arrêté", Program.StoreLogs)

    End Function

    '---------------------------------------------------------
    ' Connexion TCP
    '---------------------------------------------------------
    Private Async Function ConnectAsync() As Task(Of TcpClient)
        Do While Not token.IsCancellationRequested
            Try

                Dim client As New TcpClient()

                Await client.ConnectAsync(host, port)

                Return client

            Catch ex As Exception
                Logger.LogError("Connexion impossible : " & ex.Message, Program.StoreLogs)
            End Try

            Await Task.Delay(2000)
        Loop

        ' This line is reached only when cancellation stops the retry loop, so callers never
        ' receive Nothing.
        Throw New OperationCanceledException()
    End Function

    '---------------------------------------------------------
    ' Réception socket → relay
    '---------------------------------------------------------
    Private Async Function ReceiveFromServerAsync(stream As NetworkStream) As Task
        ' VB array bounds are inclusive, so this buffer holds 4096 bytes.
        Dim bufferRx(4096 - 1) As Byte

        Try
            Do While Not token.IsCancellationRequested

                Dim bytesRead = Await stream.ReadAsync(bufferRx, 0, bufferRx.Length, token)

                ' Zero bytes means the gateway closed the connection. The stream is then closed
                ' below, so the next send fails and the Sender reconnects with that message.
                If bytesRead = 0 Then
                    Exit Do
                End If

                ' Each read is relayed as it arrives, so one frame may hold part of a gateway
                ' message or several messages.
                Dim frame = Encoding.ASCII.GetString(bufferRx, 0, bytesRead)

                Logger.Info("RX " & Program.FBPort & " : " & frame.Trim(), Program.StoreLogs)

                Await relay.SendToClientAsync(frame)

            Loop

        Catch ex As Exception

            Logger.LogError("Erreur réception " & Program.FBPort & " : " & ex.Message, Program.StoreLogs)

        End Try

        ' This runs after a normal exit and after a caught error alike.
        stream.Close()

    End Function

End Class
