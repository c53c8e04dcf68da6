' Stores trend control settings as protobuf fields, with logging set by a flag plus a path.
Imports ProtoBuf
<Serializable()>
<ProtoContract>
Friend Class File_Trend_Control

    <ProtoMember(1)>
    Friend Property Version As Int16

    <ProtoMember(2)>
    Friend Property DataConfigurationFile As String

    <ProtoMember(3)>
    Friend Property AutoRuntime As Boolean

    ''' <summary>
    ''' Chart parameters are nested as raw bytes, so they must be deserialized separately.
    ''' </summary>
    <ProtoMember(4)>
    Friend Property ChartParametersAsBytes As Byte()

    <ProtoMember(5)>
    Friend Property RenderMode3D As Boolean

    <ProtoMember(6)>
    Friend Property LogTransactions As Boolean

    <ProtoMember(7)>
    Friend Property LogTransactionsPath As String

    <ProtoMember(8)>
    Friend Property DisableFakePen As Boolean

End Class
