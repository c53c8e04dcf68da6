Imports ProtoBuf
<Serializable()>
<ProtoContract()>
Friend Class Server_Send
    <ProtoMember(1)> Friend Property Version As Short
    ''' <summary>
    ''' A second version number, separate from the message Version at tag 1; both are Shorts.
    ''' </summary>
    <ProtoMember(2)> Friend Property FENREVELVersion As Short
    <ProtoMember(3)> Friend Property Handshake As Integer
    <ProtoMember(4)> Friend Property Offset As Short
    <ProtoMember(5)> Friend Property Length As Integer

End Class
