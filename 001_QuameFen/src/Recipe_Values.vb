' Protobuf message holding an instance GUID string and an array of Classic_Wrapped values.
Imports ProtoBuf

<Serializable(), ProtoContract()>
Class Recipe_Values

#Region "Public Properties"

  <ProtoMember(1)>
  Friend Property InstanceGUID As String

  <ProtoMember(2)>
  Friend Property WrappedValues As Classic_Wrapped()

#End Region 'Public Properties

End Class
