' Stores the top-level trend chart settings as protobuf fields. Most sub-settings are nested as
' opaque byte arrays rather than typed members. Each of those must be serialized on its own before
' it is assigned here, and deserialized again after reading. Pens are the exception: they are held
' as an array of ByteArray wrappers, one per pen.
Imports ProtoBuf

<Serializable()>
<ProtoContract>
Friend Class File_Trend_ChartParameters

    <ProtoMember(1)>
    Friend Property Version As Int16

    <ProtoMember(2)>
    Friend Property ChartRatesAsBytes As Byte()

    ''' <summary>
    ''' Kept separately from PensAsByteArrays, and nothing here keeps the two counts in agreement.
    ''' </summary>
    <ProtoMember(3)>
    Friend Property PenCount As Int16

    ''' <summary>
    ''' ByteArray wrappers are used because protobuf-net cannot serialize a jagged Byte()()
    ''' directly.
    ''' </summary>
    <ProtoMember(4)>
    Friend Property PensAsByteArrays As ByteArray()

    <ProtoMember(5)>
    Friend Property ChartMarginsAsBytes As Byte()

    <ProtoMember(6)>
    Friend Property YAxisAsBytes As Byte()

    <ProtoMember(7)>
    Friend Property XAxisAsBytes As Byte()

    <ProtoMember(8)>
    Friend Property ChartHeaderAsBytes As Byte()

    <ProtoMember(9)>
    Friend Property MultiLineMode As Integer

    <ProtoMember(10)>
    Friend Property ChartWallsAsBytes As Byte()

    <ProtoMember(11)>
    Friend Property ChartLimitsAsBytes As Byte()

    <ProtoMember(12)>
    Friend Property MissingDataAppearanceAsBytes As Byte()

    <ProtoMember(13)>
    Friend Property ChartToolbarAsBytes As Byte()

    <ProtoMember(14)>
    Friend Property ChartDataGridAsBytes As Byte()

    <ProtoMember(15)>
    Friend Property ChartViewsAsBytes As Byte()

    <ProtoMember(16)>
    Friend Property CustomHistorySelectAsBytes As Byte()

    <ProtoMember(17)>
    Friend Property ChartTypesAsBytes As Byte()

End Class
