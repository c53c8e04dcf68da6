''' <summary>
''' One group entry, holding full and short names, a Boolean quality and a count of bad tags.
''' </summary>
<Serializable()>
<ProtoBuf.ProtoContract()>
Public Class GroupNQ
    <ProtoBuf.ProtoMember(1)> Public Property FullName As String
    <ProtoBuf.ProtoMember(2)> Public Property ShortName As String
    <ProtoBuf.ProtoMember(3)> Public Property Quality As Boolean
    <ProtoBuf.ProtoMember(4)> Public Property NumberOfBadTags As Integer
End Class
