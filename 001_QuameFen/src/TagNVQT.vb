''' <summary>
''' Tag entry with names and a Boolean quality, with the value and the timestamp both held as
''' strings.
''' </summary>
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class TagNVQT ' TagNVQT 
    Public Sub New()

    End Sub

    <ProtoBuf.ProtoMember(1)> Friend Property FullName As String
    <ProtoBuf.ProtoMember(2)> Friend Property ShortName As String
    <ProtoBuf.ProtoMember(3)> Friend Property Quality As Boolean
    ''' <summary>
    ''' Value and Timestamp start as "" rather than Nothing when they are never assigned.
    ''' </summary>
    <ProtoBuf.ProtoMember(4)> Friend Property Value As String = ""
    <ProtoBuf.ProtoMember(5)> Friend Property Timestamp As String = ""

End Class
