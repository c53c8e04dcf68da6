' Protobuf message carrying a short version number and a client identifier string.
Imports ProtoBuf

<Serializable(), ProtoContract()>
Class Get_Version_And_Client_Packet_Rate

  <ProtoMember(1)>
  Friend Property Version As Short

  <ProtoMember(2)>
  Friend Property ClientIDGUID As String

End Class
