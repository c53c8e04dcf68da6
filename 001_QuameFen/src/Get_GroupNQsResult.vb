''' <summary>
''' Reply message carrying a success flag, an error text and an array of GroupNQ entries.
''' </summary>
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Get_GroupNQsResult 'Get_GroupNQsResult
     <ProtoBuf.ProtoMember(1)> Friend Property Success As Boolean
     <ProtoBuf.ProtoMember(2)> Friend Property ErrorString As String
     <ProtoBuf.ProtoMember(3)> Friend Property GroupNQs As GroupNQ()
End Class
