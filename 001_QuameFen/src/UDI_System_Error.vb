''' <summary>
''' Holds one system error with an active flag, a name, a category, a numeric message ID and message
''' text, as protobuf fields 1 to 5.
''' </summary>
<Serializable(), ProtoBuf.ProtoContract()>
Class UDI_System_Error
    <ProtoBuf.ProtoMember(1)>
    Friend Property Active As Boolean
    <ProtoBuf.ProtoMember(2)>
    Friend Property Name As String
    <ProtoBuf.ProtoMember(3)>
    Friend Property Category As String
    <ProtoBuf.ProtoMember(4)>
    Friend Property MessageID As Int32
    <ProtoBuf.ProtoMember(5)>
    Friend Property Message As String
End Class
