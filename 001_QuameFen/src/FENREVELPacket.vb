Imports ProtoBuf
<Serializable()>
<ProtoContract()>
Friend Class FENREVELPacket
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property LDCMode As Short
    <ProtoMember(3)> Friend Property CommandNumber As Short
    <ProtoMember(4)> Friend Property LDCHost As String
    <ProtoMember(5)> Friend Property SendingGUID As String
    ''' <summary>
    ''' The payload travels as raw bytes at tag 6, next to the host and GUID strings at tags 4 and
    ''' 5, and nothing here validates any of them.
    ''' </summary>
    <ProtoMember(6)> Friend Property DataAsBytes() As Byte()
End Class
