''' <summary>
''' Reply message with a success flag, error text and an array of TagNVQT entries.
''' </summary>
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Get_TagNVQTsResult 'Get_TagNVQTsResult
    <ProtoBuf.ProtoMember(1)> Friend Property Success As Boolean
    <ProtoBuf.ProtoMember(2)> Friend Property ErrorString As String
    <ProtoBuf.ProtoMember(3)> Friend Property TagNVQTs As TagNVQT()

End Class
