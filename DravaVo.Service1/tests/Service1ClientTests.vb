''' <summary>Starts the stand-in service at the config's address for the tests of a class.</summary>
Public Class StubService
    Implements IDisposable

    ''' <summary>
    ''' The host starts in the field initializer, so it is listening before any test runs. xUnit
    ''' builds one fixture per test class and disposes it after the class's last test.
    ''' </summary>
    Public ReadOnly Host As ServiceHost = Service1Stub.Start()

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the host frees the listening address so that a later host can open it again.
        Host.Close()
    End Sub
End Class

Public Class Service1ClientTests
    Implements IClassFixture(Of StubService)

    ''' <summary>
    ''' This must equal the address the fixture host reads from the configured client endpoint, or
    ''' the constructor test cannot connect.
    ''' </summary>
    Const Address = "http://localhost:8733/Service1"
    Const EndpointName = "BasicHttpBinding_IService1"

    <Fact>
    Public Sub Login_is_answered_by_the_service()
        Assert.Contains("alice", New Service1Client().Login("alice", "secret"))
    End Sub

    <Fact>
    Public Sub Key_operations_are_answered_by_the_service()
        Dim client As New Service1Client()
        Assert.Contains("K-1", client.keys("K-1", "alice", "secret"))
        Assert.Contains("K-2", client.third("K-2", "alice", "secret"))
        Assert.Contains("K-3", client.pass9("K-3", "alice", "secret"))
    End Sub

    <Fact>
    Public Sub File_arrives_as_a_byte_array()
        ' The host's file operation returns an empty array, so equality with an empty array shows
        ' the byte array came back intact.
        Assert.Equal(New Byte() {}, New Service1Client().file("K-1", "alice", "secret"))
    End Sub

    <Fact>
    Public Sub Used_is_answered_by_the_service()
        Assert.Contains("K-4", New Service1Client().Used("K-4"))
    End Sub

    <Fact>
    Public Sub Pass_lookups_are_answered_by_the_service()
        Dim client As New Service1Client()
        ' pass and all six Integer lookups return 0, so one loop covers pass1 to pass4, pass7 and
        ' pass8.
        Assert.Equal(0, client.pass())
        For Each lookup In New Func(Of String, Integer)() {AddressOf client.pass1, AddressOf client.pass2, AddressOf client.pass3, AddressOf client.pass4, AddressOf client.pass7, AddressOf client.pass8}
            Assert.Equal(0, lookup("7"))
        Next
        ' pass5 and pass6 echo the Id, so finding "Id 5" shows the argument reached the host.
        Assert.Contains("Id 5", client.pass5("5"))
        Assert.Contains("Id 6", client.pass6("6"))
    End Sub

    <Fact>
    Public Sub Each_constructor_reaches_its_endpoint()
        ' The four constructor forms are name only, name with a string address, name with an
        ' EndpointAddress, and an explicit binding; each must reach the same host.
        For Each client In {New Service1Client(EndpointName), New Service1Client(EndpointName, Address),
                            New Service1Client(EndpointName, New EndpointAddress(Address)),
                            New Service1Client(New BasicHttpBinding(), New EndpointAddress(Address))}
            Assert.Contains("bob", client.Login("bob", "secret"))
        Next
    End Sub

    <Fact>
    Public Sub A_call_with_no_service_listening_throws()
        ' Port 8734 differs from the fixture's 8733, so nothing listens there and the first call
        ' raises EndpointNotFoundException.
        Dim client As New Service1Client(EndpointName, "http://localhost:8734/Service1")
        Assert.Throws(Of EndpointNotFoundException)(Function() client.Login("alice", "secret"))
    End Sub
End Class
