' Declares the entry point Main, marked to run in a single-threaded apartment.
Module Program

    <STAThread>
    Sub Main()
    End Sub

End Module
