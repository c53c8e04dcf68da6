''' <summary>
''' Reply to a tag query with a success flag, error text and an array of TagNQ entries.
''' </summary>
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Get_TagNQsResult 'Get_TagNQsResult
    <ProtoBuf.ProtoMember(1)> Friend Property Success As Boolean
    <ProtoBuf.ProtoMember(2)> Friend Property ErrorString As String
    <ProtoBuf.ProtoMember(3)> Friend Property TagNQs As TagNQ()
End Class
