Imports ProtoBuf
<Serializable()>
<ProtoContract()>
Friend Class Client_Send
    <ProtoMember(1)> Friend Property Version As Short
    ''' <summary>
    ''' ClientHandshake and Handshake sit at separate tags 2 and 3, so renumbering either breaks
    ''' data already serialized.
    ''' </summary>
    <ProtoMember(2)> Friend Property ClientHandshake As Integer
    <ProtoMember(3)> Friend Property Handshake As Integer
    <ProtoMember(4)> Friend Property Length As Integer

End Class
