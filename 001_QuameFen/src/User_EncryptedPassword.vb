Imports ProtoBuf
<Serializable()>
<ProtoContract()>
Friend Class User_EncryptedPassword
    <ProtoMember(1)> Friend Property Username As String
    <ProtoMember(2)> Friend Property EncyprtedPassword As String
End Class
