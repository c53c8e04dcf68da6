''' <summary>
''' Request message for tag names and qualities under a reference group, with a browse type given as
''' text (Name, Guid or Both), an all-tag-names flag and a client ID. Credentials travel only inside
''' UEP, because UserName and EncryptedPassword lack member numbers and only delegate to it.
''' </summary>
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Get_TagNQs ' Get_TagNQs
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    'Request parameters
    <ProtoBuf.ProtoMember(3)> Friend Property ReferenceGroup As String
    <ProtoBuf.ProtoMember(4)> Friend Property BrowseType As String  ' Name, Guid, Both
    <ProtoBuf.ProtoMember(5)> Friend Property GetAllTagNames As Boolean
    <ProtoBuf.ProtoMember(6)> Friend Property ClientID As String

    Friend Property UserName As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") : Return
            UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.EncryptedPassword
        End Get
        Set(value As String)
            If UEP Is Nothing Then UEP = New U_EP("", value) : Return
            UEP.EncryptedPassword = value
        End Set
    End Property

End Class
