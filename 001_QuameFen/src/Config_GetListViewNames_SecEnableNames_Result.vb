''' <summary>
''' Carries two string arrays, enable names and disable names, as protobuf fields 1 and 2.
''' </summary>
<Serializable(), ProtoBuf.ProtoContract()>
Class Config_GetListViewNames_SecEnableNames_Result
    <ProtoBuf.ProtoMember(1)>
    Friend Property EnableNames As String()
    <ProtoBuf.ProtoMember(2)>
    Friend Property DisableNames As String()
End Class
