Imports ProtoBuf
<Serializable()>
<ProtoContract()>
Friend Class File_Trend_YAxix
    ''' <summary>
    ''' On the wire, each value is identified by its tag number, not by property order, so tags 1 to
    ''' 26 must stay fixed for saved axis settings to read back.
    ''' </summary>
    <ProtoMember(1)> Friend Property Version As Short
    <ProtoMember(2)> Friend Property ScaleMode As Integer
    <ProtoMember(3)> Friend Property RangeLabelPenNumber As Integer 'PEN number for the y axis label, only holds a number
    <ProtoMember(4)> Friend Property HighRange As Double
    <ProtoMember(5)> Friend Property LowRange As Double
    <ProtoMember(6)> Friend Property Visible As Boolean
    ''' <summary>
    ''' The font is kept as a string and the colors as integers, so the contract holds only
    ''' primitive protobuf types.
    ''' </summary>
    <ProtoMember(7)> Friend Property LabelFontAsString As String
    <ProtoMember(8)> Friend Property LabelTextColorAsInt As Integer
    <ProtoMember(9)> Friend Property LabelSubTicks As Integer
    <ProtoMember(10)> Friend Property LabelMajorTicks As Integer
    ''' <summary>
    ''' Major and minor grid lines each have the same five settings: style, style factor, color,
    ''' width and visible. They sit at tags 11 to 15 and 16 to 20.
    ''' </summary>
    <ProtoMember(11)> Friend Property GridMajorStyle As Integer
    <ProtoMember(12)> Friend Property GridMajorStyleFactor As Integer
    <ProtoMember(13)> Friend Property GridMajorColorAsInt32 As Integer
    <ProtoMember(14)> Friend Property GridMajorWidth As Integer

    <ProtoMember(15)> Friend Property GridMajorVisible As Boolean
    <ProtoMember(16)> Friend Property GridMinorStyle As Integer
    <ProtoMember(17)> Friend Property GridMinorStyleFactor As Integer
    <ProtoMember(18)> Friend Property GridMinorColorAsInt32 As Integer
    <ProtoMember(19)> Friend Property GridMinorWidth As Integer
    <ProtoMember(20)> Friend Property GridMinorVisible As Boolean
    ''' <summary>
    ''' The band uses a visibility flag, high and low limits as Doubles, and a color integer at tags
    ''' 21 to 24.
    ''' </summary>
    <ProtoMember(21)> Friend Property BandVisible As Boolean
    <ProtoMember(22)> Friend Property BandHighLimit As Double
    <ProtoMember(23)> Friend Property BandLowLimit As Double
    <ProtoMember(24)> Friend Property BandColorAsInt32 As Integer
    <ProtoMember(25)> Friend Property ValueFormat As String
    <ProtoMember(26)> Friend Property ScaleRangeRound As Boolean

End Class
