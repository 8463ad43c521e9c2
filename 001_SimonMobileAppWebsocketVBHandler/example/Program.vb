''' <summary>
''' Runs the example module against a host on this machine: ModuleExample.dll [web port] [API key].
''' </summary>
Module Program
    Sub Main(args As String())
        Dim exampleModule As New ExampleModule("127.0.0.1", CInt(args(0)))
        AddHandler exampleModule.CommandReceived, Sub(command) Console.WriteLine($"command: {command.Command}")
        Dim login = exampleModule.Login(args(1))
        Console.WriteLine(If(login.WasSuccessful, $"logged in as {login.ServiceID}", $"login refused: {login.UnsuccessfulDetailReason}"))
        If login.WasSuccessful Then Console.ReadLine()
        exampleModule.Socket.ManuallyClose()
    End Sub
End Module
