' Protobuf message pairing a tag name with its FENREVEL_Value, fields 1 and 2.
Imports ProtoBuf

<Serializable(),
  ProtoContract()>
Class Tag_Value


#Region "Public Properties"

  <ProtoMember(1)>
  Friend Property TagName As String

  <ProtoMember(2)>
  Friend Property FENREVELValue As FENREVEL_Value

#End Region

End Class
