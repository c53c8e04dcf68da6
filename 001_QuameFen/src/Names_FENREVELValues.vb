''' <summary>
''' Defines two protobuf containers that pair a names array with a FENREVEL_Value array. The second
''' class adds a single Name as field 1, which moves the arrays to fields 2 and 3.
''' </summary>
<Serializable(), ProtoBuf.ProtoContract()>
Class Names_FENREVELValues
    <ProtoBuf.ProtoMember(1)>
    Friend Property Names As String()
    <ProtoBuf.ProtoMember(2)>
    Friend Property FENREVELValues As FENREVEL_Value()
End Class
<Serializable(), ProtoBuf.ProtoContract()>
Class Name_Names_FENREVELValues
    <ProtoBuf.ProtoMember(1)>
    Friend Property Name As String
    <ProtoBuf.ProtoMember(2)>
    Friend Property Names As String()
    <ProtoBuf.ProtoMember(3)>
    Friend Property FENREVELValues As FENREVEL_Value()
End Class
