Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' The start of the out-of-process COM server.
''' </summary>
Module Program

    Private lockCount As Integer
    Private ReadOnly lastObjectGone As New ManualResetEvent(False)

    Friend Sub Lock()
        Interlocked.Increment(lockCount)
    End Sub

    Friend Sub Unlock()
        If Interlocked.Decrement(lockCount) = 0 Then lastObjectGone.Set()
    End Sub

    ''' <summary>
    ''' Serves <see cref="Application"/> to COM clients until the last object that they made is gone.
    ''' </summary>
    Sub Main()
        Dim services As New RegistrationServices
        Dim cookie As Integer = services.RegisterTypeForComClients(GetType(Application),
                                                                   RegistrationClassContext.LocalServer,
                                                                   RegistrationConnectionType.MultipleUse)
        WaitForLastObject()
        services.UnregisterTypeForComClients(cookie)
    End Sub

    Friend Sub WaitForLastObject()
        ' collect garbage now and then, so that the objects that clients released are finalized
        Do Until lastObjectGone.WaitOne(1000)
            GC.Collect()
        Loop
    End Sub

End Module
