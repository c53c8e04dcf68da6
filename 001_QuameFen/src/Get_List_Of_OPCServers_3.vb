<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Get_List_Of_OPCServers_3 'Get_List_Of_OPCServers_3
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    'Request parameters
    <ProtoBuf.ProtoMember(3)> Friend Property NodeName As String ' V3 (if "" then all nodes, otherwise the service will only return the OPC Servers running on the specified node) 
    <ProtoBuf.ProtoMember(4)> Friend Property SendAppGUID As String ' V3
    <ProtoBuf.ProtoMember(5)> Friend Property SpecVersion As Integer ' V3

    ''' <summary>
    ''' UserName and EncryptedPassword are not serialized; only UEP, field 2, carries them.
    ''' </summary>
    Friend Property UserName As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(value As String)
            ' Creating U_EP here sets the password to ""; the EncryptedPassword setter likewise
            ' blanks the user name.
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
