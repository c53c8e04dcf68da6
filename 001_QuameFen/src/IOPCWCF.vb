Imports System.ServiceModel

''' <summary>
''' Transport to the service: OASTCP.OASTCPClient implements it over TCP, and a ChannelFactory(Of IOPCWCF) makes the
''' WCF channel of the older fallback. The binary call and the legacy object-array call both go through it.
''' </summary>
<ServiceContract()>
Public Interface IOPCWCF
    <OperationContract()>
    Function SecureWelreZo(Value As Byte()) As Byte()
    ''' <summary>IsLDC tells the transport the packet is bound for a relayed service.</summary>
    <OperationContract()>
    Function SecureFENREVELProtobuf(Value As Byte(), A As String, B As String, IsLDC As Boolean) As Byte()
    ''' <summary>
    ''' As SecureFENREVELProtobuf, reporting (bytes sent, total bytes) after each chunk. Only the TCP transport has it,
    ''' so it is no operation of the WCF contract.
    ''' </summary>
    Function SecureFENREVELProtobufWithProgress(Value As Byte(), A As String, B As String, IsLDC As Boolean, progressCallback As Action(Of Integer, Integer)) As Byte()
    <OperationContract()>
    Function UseProtobuf() As Boolean
    <OperationContract()>
    Function FENREVELVersion() As Short
    <OperationContract()>
    Function BaseInstanceID() As String
End Interface
