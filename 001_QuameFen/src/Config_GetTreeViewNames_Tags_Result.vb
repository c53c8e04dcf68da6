''' <summary>
''' Carries two string arrays, group names and tag names, as protobuf fields 1 and 2.
''' </summary>
<Serializable(), ProtoBuf.ProtoContract()>
Class Config_GetTreeViewNames_Tags_Result
    <ProtoBuf.ProtoMember(1)>
    Friend Property GroupNames As String()
    <ProtoBuf.ProtoMember(2)>
    Friend Property TagNames As String()
End Class
