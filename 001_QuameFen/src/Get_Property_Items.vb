''' <summary>
''' Request message for the properties of one item, given by node, application GUID, server name and
''' full item path. It also carries a version and a U_EP credential object, and UserName and
''' EncryptedPassword are unserialized shortcuts into UEP.
''' </summary>
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Get_Property_Items 'Get_OPCItem_Properties_5
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    'Request parameters
    <ProtoBuf.ProtoMember(3)> Friend Property NodeName As String
    <ProtoBuf.ProtoMember(4)> Friend Property SendAppGUID As String
    <ProtoBuf.ProtoMember(5)> Friend Property ServerName As String
    <ProtoBuf.ProtoMember(6)> Friend Property FullItemPath As String
    <ProtoBuf.ProtoMember(7)> Friend Property PropertiesToReturn As Boolean()

    Friend Property UserName As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(value As String)
            ' With no UEP yet, this creates one from the value and an empty string; otherwise it
            ' changes the existing object in place, so every holder of that same U_EP sees the new
            ' name.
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
