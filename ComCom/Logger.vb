' Writes informational and error text alike to the console, one line each.
Module Logger
    Public Sub Info(text As String)
        Console.WriteLine(text)
    End Sub

    Public Sub LogError(text As String)
        Console.WriteLine(text)
    End Sub

    ' With storeLogs, the line is also appended to ComCom.log in the working folder.
    Public Sub Info(text As String, storeLogs As Boolean)
        Info(text)
        If Not storeLogs Then Return
        ' The Sender and its receiver log from two tasks at once.
        SyncLock GetType(Logger)
            IO.File.AppendAllText("ComCom.log", text & Environment.NewLine)
        End SyncLock
    End Sub

    Public Sub LogError(text As String, storeLogs As Boolean)
        Info(text, storeLogs)
    End Sub
End Module
