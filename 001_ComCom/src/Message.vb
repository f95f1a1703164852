' Holds a message's read-only id, creation time and text data.
Public Class Message
    Public ReadOnly Property Id As Long
    Public ReadOnly Property Created As DateTime
    Public ReadOnly Property Data As String
End Class
