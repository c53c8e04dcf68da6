' Holds chart margin sizes, a color, and legend and header padding with auto-adjust flags as
' protobuf fields 1 to 11, led by a version number.
Imports ProtoBuf
<Serializable()>
<ProtoContract>
Friend Class File_Trend_ChartMargins

    ''' <summary>
    ''' On the wire each value is identified by its field number, so renumbering a member breaks
    ''' reading data saved earlier.
    ''' </summary>
    <ProtoMember(1)>
    Friend Property Version As Int16

    <ProtoMember(2)>
    Friend Property Left As Integer

    <ProtoMember(3)>
    Friend Property Right As Integer

    <ProtoMember(4)>
    Friend Property Top As Integer

    <ProtoMember(5)>
    Friend Property Bottom As Integer

    ''' <summary>
    ''' The color is stored as a plain Integer value.
    ''' </summary>
    <ProtoMember(6)>
    Friend Property ColorAsInt As Integer

    <ProtoMember(7)>
    Friend Property LegendPadding As Integer

    <ProtoMember(8)>
    Friend Property LegendAutoAdjust As Boolean

    <ProtoMember(9)>
    Friend Property HeaderPadding As Integer

    <ProtoMember(10)>
    Friend Property HeaderAutoAdjust As Boolean

    <ProtoMember(11)>
    Friend Property HeaderPositionForAutoAdjust As Integer

End Class
