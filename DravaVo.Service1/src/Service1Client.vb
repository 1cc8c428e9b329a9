' Proxy that forwards each call of the IService1 contract to a channel built and managed by the
' WCF ClientBase class. The constructor chosen fixes the endpoint: the default one from
' configuration, a named configuration entry with an optional replacement address, or a binding
' and address given in code. Each method passes its arguments unchanged to the channel and returns
' its reply, so faults, timeouts and communication errors reach the caller as exceptions.
Option Strict On
Option Explicit On



''' <summary>
''' DebuggerStepThrough makes the debugger step over these one-line members instead of into them.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Class Service1Client
    Inherits System.ServiceModel.ClientBase(Of DravaVo.Service1.IService1)
    Implements DravaVo.Service1.IService1
    
    ''' <summary>
    ''' Reads the single endpoint configured for IService1; ClientBase throws if the configuration
    ''' holds none, or more than one, for the contract.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub
    
    ''' <summary>
    ''' The string replaces the configured address, while the binding still comes from the named
    ''' configuration entry.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    ''' <summary>
    ''' No configuration file is consulted; both binding and address must be supplied here.
    ''' </summary>
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub
    
    Public Function keys(ByVal key As String, ByVal username As String, ByVal password As String) As String Implements DravaVo.Service1.IService1.keys
        ' If Open was not called first, the first call through Channel opens the proxy.
        Return MyBase.Channel.keys(key, username, password)
    End Function
    
    Public Function Login(ByVal username As String, ByVal password As String) As String Implements DravaVo.Service1.IService1.Login
        Return MyBase.Channel.Login(username, password)
    End Function
    
    Public Function third(ByVal key As String, ByVal username As String, ByVal password As String) As String Implements DravaVo.Service1.IService1.third
        Return MyBase.Channel.third(key, username, password)
    End Function
    
    ''' <summary>
    ''' A large byte array can fail if the binding's received-message size or reader quotas are
    ''' smaller than the reply.
    ''' </summary>
    Public Function file(ByVal key As String, ByVal username As String, ByVal password As String) As Byte() Implements DravaVo.Service1.IService1.file
        Return MyBase.Channel.file(key, username, password)
    End Function
    
    Public Function Used(ByVal key As String) As String Implements DravaVo.Service1.IService1.Used
        Return MyBase.Channel.Used(key)
    End Function
    
    ''' <summary>
    ''' Sends a request with no arguments, so each call is a separate round trip.
    ''' </summary>
    Public Function pass() As Integer Implements DravaVo.Service1.IService1.pass
        Return MyBase.Channel.pass
    End Function
    
    Public Function pass1(ByVal Id As String) As Integer Implements DravaVo.Service1.IService1.pass1
        Return MyBase.Channel.pass1(Id)
    End Function
    
    Public Function pass2(ByVal Id As String) As Integer Implements DravaVo.Service1.IService1.pass2
        Return MyBase.Channel.pass2(Id)
    End Function
    
    Public Function pass3(ByVal Id As String) As Integer Implements DravaVo.Service1.IService1.pass3
        Return MyBase.Channel.pass3(Id)
    End Function
    
    Public Function pass4(ByVal Id As String) As Integer Implements DravaVo.Service1.IService1.pass4
        Return MyBase.Channel.pass4(Id)
    End Function
    
    Public Function pass5(ByVal Id As String) As String Implements DravaVo.Service1.IService1.pass5
        Return MyBase.Channel.pass5(Id)
    End Function
    
    Public Function pass6(ByVal Id As String) As String Implements DravaVo.Service1.IService1.pass6
        Return MyBase.Channel.pass6(Id)
    End Function
    
    Public Function pass7(ByVal Id As String) As Integer Implements DravaVo.Service1.IService1.pass7
        Return MyBase.Channel.pass7(Id)
    End Function
    
    Public Function pass8(ByVal Id As String) As Integer Implements DravaVo.Service1.IService1.pass8
        Return MyBase.Channel.pass8(Id)
    End Function
    
    ''' <summary>
    ''' Takes the same three strings, in the same order, as keys and third.
    ''' </summary>
    Public Function pass9(ByVal key As String, ByVal username As String, ByVal password As String) As String Implements DravaVo.Service1.IService1.pass9
        Return MyBase.Channel.pass9(key, username, password)
    End Function
End Class
