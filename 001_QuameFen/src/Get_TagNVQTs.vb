''' <summary>
''' Request message for a reference group's tags, with a text browse type, an all-names flag and a
''' client ID, plus the ShowValues and ShowTimestamps flags. UserName and EncryptedPassword read
''' through UEP and return "" when it is Nothing.
''' </summary>
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Get_TagNVQTs ' Get_TagNVQTs
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoBuf.ProtoMember(3)> Friend Property ReferenceGroup As String
    <ProtoBuf.ProtoMember(4)> Friend Property BrowseType As String ' Name, Guid, Both
    <ProtoBuf.ProtoMember(5)> Friend Property GetAllTagNames As Boolean
    <ProtoBuf.ProtoMember(6)> Friend Property ClientID As String
    ' These next 2 added in Spec version 2
    <ProtoBuf.ProtoMember(7)> Friend Property ShowValues As Boolean
    <ProtoBuf.ProtoMember(8)> Friend Property ShowTimestamps As Boolean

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
