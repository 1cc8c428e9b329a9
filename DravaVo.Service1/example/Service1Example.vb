''' <summary>
''' Calls Login and keys on the service of the config's endpoint with the arguments given:
''' KEY USERNAME PASSWORD.
''' </summary>
Module Service1Example
    Sub Main(args As String())
        Dim client As New Service1Client()
        Console.WriteLine("Login: " & client.Login(args(1), args(2)))
        Console.WriteLine("keys: " & client.keys(args(0), args(1), args(2)))
        client.Close()
    End Sub
End Module
