''' <summary>
''' Defines protobuf contracts for property metadata. FENREVEL_Property and UDI_Property each
''' describe one property with the same eight fields and numbers. UDI_Properties holds similar data
''' as separate arrays, and adds IsEnum and RawFENREVELValues. Array_of_UDI_Property wraps a
''' property list so that UDI_WriteValues can carry a list of such lists next to tag names and
''' values.
''' </summary>
<Serializable(), ProtoBuf.ProtoContract()>
Class FENREVEL_Property
    <ProtoBuf.ProtoMember(1)>
    Friend Property Name As String
    <ProtoBuf.ProtoMember(2)>
    Friend Property Description As String
    <ProtoBuf.ProtoMember(3)>
    Friend Property Help As String
    <ProtoBuf.ProtoMember(4)>
    Friend Property PropertyType As String
    <ProtoBuf.ProtoMember(5)>
    Friend Property FENREVELValue As FENREVEL_Value
    <ProtoBuf.ProtoMember(6)>
    Friend Property InputType As Int32
    <ProtoBuf.ProtoMember(7)>
    Friend Property Binding As String
    <ProtoBuf.ProtoMember(8)>
    Friend Property Units As String
End Class
''' <summary>
''' Nothing here keeps the array lengths equal. The field numbers also differ from UDI_Property: for
''' example, Descriptions is field 3 here while Description is field 2 there, so the two layouts are
''' not interchangeable on the wire.
''' </summary>
<Serializable(), ProtoBuf.ProtoContract()>
Class UDI_Properties
    <ProtoBuf.ProtoMember(1)>
    Friend Property Names As String()
    <ProtoBuf.ProtoMember(2)>
    Friend Property IsEnum As Boolean()
    <ProtoBuf.ProtoMember(3)>
    Friend Property Descriptions As String()
    <ProtoBuf.ProtoMember(4)>
    Friend Property Help As String()
    <ProtoBuf.ProtoMember(5)>
    Friend Property FENREVELValues As FENREVEL_Value()
    <ProtoBuf.ProtoMember(6)>
    Friend Property PropertyTypes As String()
    <ProtoBuf.ProtoMember(7)>
    Friend Property Units As String()
    <ProtoBuf.ProtoMember(8)>
    Friend Property InputTypes As Int32()
    <ProtoBuf.ProtoMember(9)>
    Friend Property Bindings As String()
    <ProtoBuf.ProtoMember(10)>
    Friend Property RawFENREVELValues As FENREVEL_Value()
End Class
<Serializable(), ProtoBuf.ProtoContract()>
Class UDI_Property
    <ProtoBuf.ProtoMember(1)>
    Friend Property Name As String
    <ProtoBuf.ProtoMember(2)>
    Friend Property Description As String
    <ProtoBuf.ProtoMember(3)>
    Friend Property Help As String
    <ProtoBuf.ProtoMember(4)>
    Friend Property PropertyType As String
    <ProtoBuf.ProtoMember(5)>
    Friend Property FENREVELValue As FENREVEL_Value
    <ProtoBuf.ProtoMember(6)>
    Friend Property InputType As Int32
    <ProtoBuf.ProtoMember(7)>
    Friend Property Binding As String
    <ProtoBuf.ProtoMember(8)>
    Friend Property Units As String
End Class
''' <summary>
''' Wrapping the array in a class lets UDI_WriteValues field 3 hold an array of property arrays.
''' </summary>
<Serializable(), ProtoBuf.ProtoContract()>
Class Array_of_UDI_Property
    <ProtoBuf.ProtoMember(1)>
    Friend Property Properties As UDI_Property()
End Class

''' <summary>
''' No code here matches entries across the three arrays, so a caller must keep their positions
''' consistent.
''' </summary>
<Serializable(), ProtoBuf.ProtoContract()>
Class UDI_WriteValues
    <ProtoBuf.ProtoMember(1)>
    Friend Property TagNames As String()
    <ProtoBuf.ProtoMember(2)>
    Friend Property FENREVELValues As FENREVEL_Value()
    <ProtoBuf.ProtoMember(3)>
    Friend Property ArrayOfUDIProperties As Array_of_UDI_Property()
End Class
