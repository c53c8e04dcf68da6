' Protobuf reply carrying a version number, runtime and operating-system flags, assembly and
' product version strings, a processor type and Active Directory settings, fields 1 to 10. The OS
' flags are separate booleans, so nothing here forces exactly one of them to be set.
Imports ProtoBuf

<Serializable(), ProtoContract()>
Class Response_GetVersion_6
  <ProtoMember(1)>
  Friend Property FENREVELVersion As Short

  <ProtoMember(2)>
  Friend Property IsNetCore As Boolean

  <ProtoMember(3)>
  Friend Property WinOS As Boolean

  <ProtoMember(4)>
  Friend Property LinuxOS As Boolean

  <ProtoMember(5)>
  Friend Property AssemblyVersion As String

  <ProtoMember(6)>
  Friend Property ProductVersion As String

  <ProtoMember(7)>
  Friend Property ProcessorType As String

  <ProtoMember(8)>
  Friend Property EnableActiveDirectory As Boolean

  <ProtoMember(9)>
  Friend Property ActiveDirectoryEntry As String

  <ProtoMember(10)>
  Friend Property ActiveDirectoryFilter As String
End Class
