''' <summary>
''' Request message for tags under a reference group, carrying an all-names flag, a DirectCall flag
''' and a text browse type, plus a version and UEP credentials. BrowseType is member 6 here, after
''' DirectCall, while in the tag queries it is member 4, so member numbers must not be copied
''' between these classes.
''' </summary>
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Get_Tags_And_Properties ' Get_Tags_And_Properties
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    'Request parameters
    <ProtoBuf.ProtoMember(3)> Friend Property ReferenceGroup As String
    <ProtoBuf.ProtoMember(4)> Friend Property GetAllTagNames As Boolean
    <ProtoBuf.ProtoMember(5)> Friend Property DirectCall As Boolean
    <ProtoBuf.ProtoMember(6)> Friend Property BrowseType As String 'Name, Guid, Both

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
