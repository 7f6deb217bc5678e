Imports Microsoft.Win32

''' <summary>
''' Turns the registration that regasm writes for a class into a local (out-of-process) server's.
''' </summary>
Friend Class COMHelper

    Private Shared Function ClassKey(t As Type) As String
        Return "CLSID\" & t.GUID.ToString("B")
    End Function

    ''' <summary>
    ''' Replaces the class's InprocServer32 by a LocalServer32 that starts this exe.
    ''' </summary>
    Public Shared Sub RegasmRegisterLocalServer(t As Type)
        Registry.ClassesRoot.DeleteSubKeyTree(ClassKey(t) & "\InprocServer32", False)
        Using localServer As RegistryKey = Registry.ClassesRoot.CreateSubKey(ClassKey(t) & "\LocalServer32")
            localServer.SetValue("", t.Assembly.Location)
        End Using
    End Sub

    Public Shared Sub RegasmUnregisterLocalServer(t As Type)
        Registry.ClassesRoot.DeleteSubKeyTree(ClassKey(t) & "\LocalServer32", False)
    End Sub

End Class
