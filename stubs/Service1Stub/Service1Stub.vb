''' <summary>
''' Stand-in for the maker's sign-in and licence server, which can't be had here. It hosts the
''' project's own IService1 contract on a BasicHttpBinding at the address of the client endpoint
''' in App.config, and it always refuses: each String operation names what it was given, each
''' Integer one answers 0, and file answers no bytes.
''' </summary>
Public Class Service1Stub
    Implements IService1

    Public Shared Function Start() As ServiceHost
        Dim address = New Service1Client().Endpoint.Address.Uri
        Dim host As New ServiceHost(GetType(Service1Stub))
        host.AddServiceEndpoint(GetType(IService1), New BasicHttpBinding(), address)
        host.Open()
        Return host
    End Function

    Public Shared Sub Main()
        Dim host = Start()
        Console.WriteLine("Service1 stand-in on " & host.Description.Endpoints(0).Address.ToString() & "; Enter stops it.")
        If Console.ReadLine() Is Nothing Then Threading.Thread.Sleep(Threading.Timeout.Infinite)
        host.Close()
    End Sub

    Public Function keys(key As String, username As String, password As String) As String Implements IService1.keys
        Return "keys refused: key " & key & ", user " & username
    End Function

    Public Function Login(username As String, password As String) As String Implements IService1.Login
        Return "Login refused: user " & username
    End Function

    Public Function third(key As String, username As String, password As String) As String Implements IService1.third
        Return "third refused: key " & key & ", user " & username
    End Function

    Public Function file(key As String, username As String, password As String) As Byte() Implements IService1.file
        Return New Byte() {}
    End Function

    Public Function Used(key As String) As String Implements IService1.Used
        Return "Used refused: key " & key
    End Function

    Public Function pass() As Integer Implements IService1.pass
        Return 0
    End Function

    Public Function IntegerLookup(Id As String) As Integer Implements IService1.pass1, IService1.pass2, IService1.pass3, IService1.pass4, IService1.pass7, IService1.pass8
        Return 0
    End Function

    Public Function StringLookup(Id As String) As String Implements IService1.pass5, IService1.pass6
        Return "lookup refused: Id " & Id
    End Function

    Public Function pass9(key As String, username As String, password As String) As String Implements IService1.pass9
        Return "pass9 refused: key " & key & ", user " & username
    End Function
End Class
