''' <summary>
''' Returns a success flag, an error string and an array of System_Error_Data entries, where each
''' entry holds an error flag, a time and a message.
''' </summary>
<Serializable(), ProtoBuf.ProtoContract()>
Class System_Errors_Result
    <ProtoBuf.ProtoMember(1)>
    Friend Property Success As Boolean
    <ProtoBuf.ProtoMember(2)>
    Friend Property ErrorString As String
    <ProtoBuf.ProtoMember(3)>
    Friend Property SystemErrors As System_Error_Data()
End Class

<Serializable(), ProtoBuf.ProtoContract()>
Class System_Error_Data
    <ProtoBuf.ProtoMember(1)>
    Friend Property IsError As Boolean
    <ProtoBuf.ProtoMember(2)>
    Friend Property ErrorTime As DateTime
    <ProtoBuf.ProtoMember(3)>
    Friend Property Message As String
End Class
