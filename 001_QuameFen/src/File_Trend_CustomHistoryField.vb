' Describes one custom history field by its name, comparison code, description and default value,
' stored as protobuf fields after a version number.
Imports ProtoBuf

<Serializable()>
<ProtoContract>
Friend Class File_Trend_CustomHistoryField

    <ProtoMember(1)>
    Friend Property Version As Int16

    <ProtoMember(2)>
    Friend Property FieldName As String

    <ProtoMember(3)>
    Friend Property ComparisonType As Integer

    <ProtoMember(4)>
    Friend Property Description As String

    <ProtoMember(5)>
    Friend Property DefaultValue As String
End Class
