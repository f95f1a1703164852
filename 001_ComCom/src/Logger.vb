' Writes informational and error text alike to the console, one line each.
Module Logger
    Public Sub Info(text As String)
        Console.WriteLine(text)
    End Sub

    Public Sub LogError(text As String)
        Console.WriteLine(text)
    End Sub
End Module
