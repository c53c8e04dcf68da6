''' <summary>
''' Carries two string arrays, driver names and driver types, as protobuf fields 1 and 2.
''' </summary>
<Serializable(), ProtoBuf.ProtoContract()>
Class Config_GetListViewNames_Drivers_Result
    <ProtoBuf.ProtoMember(1)>
    Friend Property DriverNames As String()
    <ProtoBuf.ProtoMember(2)>
    Friend Property DriverTypes As String()
End Class
