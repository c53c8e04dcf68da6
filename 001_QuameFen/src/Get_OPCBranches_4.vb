''' <summary>
''' Request message for the branches under a reference path, serialized by protobuf-net under fixed
''' member numbers. It carries a version, a U_EP credential object, a node, an application GUID, a
''' server name and the path. UserName and EncryptedPassword have no member numbers, so they are
''' never written on their own. They read and write through UEP and return "" when it is Nothing.
''' </summary>
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Get_OPCBranches_4 'Get_OPCBranches_4
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    'Request parameters
    <ProtoBuf.ProtoMember(3)> Friend Property NodeName As String
    <ProtoBuf.ProtoMember(4)> Friend Property SendAppGUID As String
    <ProtoBuf.ProtoMember(5)> Friend Property ServerName As String
    <ProtoBuf.ProtoMember(6)> Friend Property ReferencePath As String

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
