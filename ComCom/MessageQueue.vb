' Queues messages for a consumer that reads the head before removing it. Enqueue adds a message
' and releases a semaphore, WaitAsync awaits that semaphore and gives its count back, Peek or
' TryPeek reads the head, and Commit removes it and takes the count.
Imports System.Collections.Concurrent
Imports System.Threading

Public Class MessageQueue

    ''' <summary>
    ''' Starts at zero, so WaitAsync waits until the first Enqueue.
    ''' </summary>
    Private ReadOnly _messageAvailable As SemaphoreSlim = New SemaphoreSlim(0)
    Private ReadOnly _queue As New ConcurrentQueue(Of Message)

    Public ReadOnly Property Count As Integer
        Get
            Return _queue.Count
        End Get
    End Property

    Public Sub Enqueue(message As Message)
        _queue.Enqueue(message)

        _messageAvailable.Release()
    End Sub

    Public Async Function WaitAsync(token As CancellationToken) As Task
        Await _messageAvailable.WaitAsync(token)
        _messageAvailable.Release()
    End Function

    Public Function Peek() As Message
        Dim message As Message = Nothing
        ' Unlike TryPeek, an empty queue raises InvalidOperationException instead of returning
        ' False.
        If Not _queue.TryPeek(message) Then Throw New InvalidOperationException("No message available")
        Return message
    End Function

    Public Function TryPeek(ByRef message As Message) As Boolean
        Return _queue.TryPeek(message)
    End Function

    Public Sub Commit()
        Dim message As Message = Nothing
        If _queue.TryDequeue(message) Then _messageAvailable.Wait()
    End Sub

End Class
