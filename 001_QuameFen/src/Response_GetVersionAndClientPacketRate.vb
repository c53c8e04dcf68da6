' Protobuf reply with a version number, client packet rate, integer client ID and Active Directory
' enable flag, entry and filter, fields 1 to 6.
Imports ProtoBuf

<Serializable(), ProtoContract()>
Class Response_GetVersionAndClientPacketRate

  <ProtoMember(1)>
  Friend Property FENREVELVersion As Short

  <ProtoMember(2)>
  Friend Property ClientPacketRate As Integer

  <ProtoMember(3)>
  Friend Property ClientID As Integer

  <ProtoMember(4)>
  Friend Property EnableActiveDirectory As Boolean

  <ProtoMember(5)>
  Friend Property ActiveDirectoryEntry As String

  <ProtoMember(6)>
  Friend Property ActiveDirectoryFilter As String
End Class
