''' <summary>
''' Does a COM client's part: Client.exe connectionString method [arguments...]
''' creates the server's object, sets its ConnectionString, calls the method late bound,
''' prints what it returns and quits.
''' </summary>
Module Client

    Sub Main(args As String())
        Dim server As Object = CreateObject("Access32ComServer.Application")
        server.ConnectionString = args(0)
        Console.WriteLine(CallByName(server, args(1), CallType.Method, args.Skip(2).ToArray()))
        server.Quit()
    End Sub

End Module
