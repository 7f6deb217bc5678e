''' <summary>
''' Thrown by <see cref="Application"/> when a statement fails; its message tells what failed and the statement.
''' </summary>
<Serializable>
Public Class SQLRuntimeException
    Inherits Exception

    Public Sub New(inner As Exception, query As String)
        MyBase.New("The statement failed: " & inner.Message & vbCrLf & "Statement: " & query, inner)
    End Sub

End Class
