Imports Microsoft.Win32
Imports Xunit

Public Class ServerTests

    <Fact>
    Public Sub RegisterMakesALocalServerAndUnregisterRemovesIt()
        ' The key has the same form as COMHelper's, the class id in braces under CLSID.
        Dim classKey As String = "CLSID\{" & Application.ClassId & "}"
        ' what regasm writes before it calls the class's register function
        Registry.ClassesRoot.CreateSubKey(classKey & "\InprocServer32").Dispose()

        ' Register replaces the InprocServer32 subkey made above by a LocalServer32 whose default
        ' value is this assembly's path.
        Application.Register(GetType(Application))
        Using key As RegistryKey = Registry.ClassesRoot.OpenSubKey(classKey)
            Assert.Null(key.OpenSubKey("InprocServer32"))
            Assert.Equal(GetType(Application).Assembly.Location, key.OpenSubKey("LocalServer32").GetValue(""))
        End Using

        Application.Unregister(GetType(Application))
        Assert.Null(Registry.ClassesRoot.OpenSubKey(classKey & "\LocalServer32"))
    End Sub

    <Fact>
    Public Sub ServerRunsUntilTheLastObjectThatClientsMadeIsGone()
        MakeAndQuit()
        ' WaitForLastObject returns once the lock count falls to zero; running it as a task with a
        ' 30-second limit turns an object that is never finalized into a failure instead of a
        ' hang.
        Assert.True(Task.Run(AddressOf Program.WaitForLastObject).Wait(TimeSpan.FromSeconds(30)))
    End Sub

    ''' <summary>
    ''' The object is made and released in its own method, so no variable of the test still refers
    ''' to it when WaitForLastObject collects garbage.
    ''' </summary>
    Private Shared Sub MakeAndQuit()
        CreateObject("Access32ComServer.Application").Quit()
    End Sub

End Class
