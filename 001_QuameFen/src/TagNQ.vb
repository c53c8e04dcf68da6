''' <summary>
''' One tag entry with a full name, a short name and a Boolean quality.
''' </summary>
<Serializable()>
<ProtoBuf.ProtoContract()>
Public Class TagNQ
    <ProtoBuf.ProtoMember(1)> Public Property FullName As String
    <ProtoBuf.ProtoMember(2)> Public Property ShortName As String
    <ProtoBuf.ProtoMember(3)> Public Property Quality As Boolean
End Class
