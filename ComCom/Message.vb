' Holds a message's read-only id, creation time and text data.
Public Class Message
    Public ReadOnly Property Id As Long
    Public ReadOnly Property Created As DateTime
    Public ReadOnly Property Data As String

    Public Sub New(id As Long, data As String)
        Me.Id = id
        Created = DateTime.Now
        Me.Data = data
    End Sub
End Class
