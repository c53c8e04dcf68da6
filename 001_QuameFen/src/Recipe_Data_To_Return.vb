' Protobuf message pairing a recipe name with its Recipe_Values payload, fields 1 and 2.
Imports ProtoBuf

<Serializable(), ProtoContract()>
Class Recipe_Data_To_Return

#Region "Public Properties"

  <ProtoMember(1)>
  Friend Property Name As String

  <ProtoMember(2)>
  Friend Property RecipeValues As Recipe_Values

#End Region 'Public Properties

End Class
