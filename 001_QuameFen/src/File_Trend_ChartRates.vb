' Holds chart timing values as protobuf Double fields 2 to 4, with a version number in field 1.
Imports ProtoBuf

<Serializable()>
<ProtoContract>
Friend Class File_Trend_ChartRates

    <ProtoMember(1)>
    Friend Property Version As Int16

    <ProtoMember(2)>
    Friend Property SampleRate As Double

    <ProtoMember(3)>
    Friend Property TimeFrame As Double

    <ProtoMember(4)>
    Friend Property UpdateRate As Double

End Class
