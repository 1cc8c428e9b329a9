
''' <summary>
''' Declares the WCF contract that a client proxy uses to call a remote service, with each function
''' mapping to one request-reply SOAP operation. The contract is registered under the configuration
''' name Service1.IService1, so a client endpoint in configuration must name that contract for a
''' channel or ClientBase proxy to bind to it. The interface holds no state and imposes no order on
''' calls.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ServiceModel.ServiceContractAttribute(ConfigurationName:="Service1.IService1")>  _
Public Interface IService1
    
    ''' <summary>
    ''' Each Action is the namespace, contract name and operation name; ReplyAction appends
    ''' Response. Because the Action is fixed here, renaming the VB function leaves the wire name
    ''' unchanged, but editing either string breaks matching with the service.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/keys", ReplyAction:="http://tempuri.org/IService1/keysResponse")>  _
    Function keys(ByVal key As String, ByVal username As String, ByVal password As String) As String
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Login", ReplyAction:="http://tempuri.org/IService1/LoginResponse")>  _
    Function Login(ByVal username As String, ByVal password As String) As String
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/third", ReplyAction:="http://tempuri.org/IService1/thirdResponse")>  _
    Function third(ByVal key As String, ByVal username As String, ByVal password As String) As String
    
    ''' <summary>
    ''' The whole Byte() array comes back in a single message, so its size is limited by the
    ''' binding's maximum received message size and reader quotas.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/file", ReplyAction:="http://tempuri.org/IService1/fileResponse")>  _
    Function file(ByVal key As String, ByVal username As String, ByVal password As String) As Byte()
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Used", ReplyAction:="http://tempuri.org/IService1/UsedResponse")>  _
    Function Used(ByVal key As String) As String
    
    ''' <summary>
    ''' The pass operation takes no arguments, so its request body carries no parameter elements.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/pass", ReplyAction:="http://tempuri.org/IService1/passResponse")>  _
    Function pass() As Integer
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/pass1", ReplyAction:="http://tempuri.org/IService1/pass1Response")>  _
    Function pass1(ByVal Id As String) As Integer
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/pass2", ReplyAction:="http://tempuri.org/IService1/pass2Response")>  _
    Function pass2(ByVal Id As String) As Integer
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/pass3", ReplyAction:="http://tempuri.org/IService1/pass3Response")>  _
    Function pass3(ByVal Id As String) As Integer
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/pass4", ReplyAction:="http://tempuri.org/IService1/pass4Response")>  _
    Function pass4(ByVal Id As String) As Integer
    
    ''' <summary>
    ''' pass5 and pass6 return String while the other numbered pass operations return Integer;
    ''' return types must match what the service sends or deserialization fails.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/pass5", ReplyAction:="http://tempuri.org/IService1/pass5Response")>  _
    Function pass5(ByVal Id As String) As String
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/pass6", ReplyAction:="http://tempuri.org/IService1/pass6Response")>  _
    Function pass6(ByVal Id As String) As String
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/pass7", ReplyAction:="http://tempuri.org/IService1/pass7Response")>  _
    Function pass7(ByVal Id As String) As Integer
    
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/pass8", ReplyAction:="http://tempuri.org/IService1/pass8Response")>  _
    Function pass8(ByVal Id As String) As Integer
    
    ''' <summary>
    ''' Parameter names become element names in the SOAP body, so renaming key, username or password
    ''' changes the message format expected by the service.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/pass9", ReplyAction:="http://tempuri.org/IService1/pass9Response")>  _
    Function pass9(ByVal key As String, ByVal username As String, ByVal password As String) As String
    
End Interface
