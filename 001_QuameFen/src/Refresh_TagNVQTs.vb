''' <summary>
''' Request carrying only a version, a client ID and the value and timestamp flags; unlike the other
''' requests it has no UEP credentials.
''' </summary>
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Refresh_TagNVQTs ' Refresh_TagNVQTs
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property ClientID As String
    ' These next 2 added in Spec version 2
    <ProtoBuf.ProtoMember(3)> Friend Property ShowValues As Boolean
    <ProtoBuf.ProtoMember(4)> Friend Property ShowTimestamps As Boolean
End Class
