Imports ProtoBuf
<Serializable()>
<ProtoContract()>
Friend Class Classic_Wrapped
    <ProtoMember(1)> Friend Property Version As Short
    ''' <summary>
    ''' Opaque payload bytes stored under protobuf tag 2 and never interpreted here.
    ''' </summary>
    <ProtoMember(2)> Friend Property DataBytes() As Byte()
End Class
