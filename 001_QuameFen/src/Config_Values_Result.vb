''' <summary>
''' Returns a success flag, an error string and the packed response bytes as protobuf fields 1 to 3.
''' </summary>
<Serializable(), ProtoBuf.ProtoContract()>
Class Config_Values_Result
    <ProtoBuf.ProtoMember(1)>
    Friend Property Success As Boolean
    <ProtoBuf.ProtoMember(2)>
    Friend Property ErrorString As String
    <ProtoBuf.ProtoMember(3)>
    Friend Property PackedValueFromResponse As Byte()
End Class
