' Declares the entry point Main, marked to run in a single-threaded apartment.
Module Program
    Public FBHost As String = "localhost"
    Public FBPort As Integer = 6000
    Public StoreLogs As Boolean
    Public Queue As New MessageQueue

    <STAThread>
    Sub Main(args As String())
        ' Drops the store-logs flag wherever it sits, so "--store-logs myhost 7000" gives host
        ' myhost, port 7000.
        Dim positional = args.Where(Function(a) a <> "--store-logs").ToArray()
        If positional.Length > 0 Then FBHost = positional(0)
        If positional.Length > 1 Then FBPort = Integer.Parse(positional(1))
        StoreLogs = args.Contains("--store-logs")

        Dim relayTask = New RelayServer().StartAsync()
        Dim nextId As Long = 1
        Dim line = Console.ReadLine()
        ' ReadLine returns Nothing at end of input; until then each line is queued with CRLF
        ' appended, ids counting from 1.
        While line IsNot Nothing
            Queue.Enqueue(New Message(nextId, line & vbCrLf))
            nextId += 1
            line = Console.ReadLine()
        End While
        relayTask.Wait()
    End Sub

End Module
