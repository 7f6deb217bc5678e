Imports System.Runtime.InteropServices

''' <summary>
''' Base of the classes that COM clients create: each living object keeps the server running.
''' </summary>
''' <remarks>
''' Made: one more lock on the server; finalized: one fewer.
''' </remarks>
<ComVisible(False)>
Public Class ReferenceCountedObject

    Public Sub New()
        Program.Lock()
    End Sub

    Protected Overrides Sub Finalize()
        Program.Unlock()
        MyBase.Finalize()
    End Sub

End Class
