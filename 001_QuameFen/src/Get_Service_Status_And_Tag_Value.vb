Imports ProtoBuf

''' <summary>
''' Request record for a service-status and tag-value read, naming the tag through ReferenceGroup
''' and TagName and carrying credentials in UEP, serialized under protobuf-net tags 1 to 4. UserName
''' and EncryptedPassword carry no tag and only reach into UEP, creating it when it is absent.
''' </summary>
<Serializable>
<ProtoContract>
Friend Class [Get_Service_Status_And_Tag_Value]
    Private _Version As Short
    <ProtoMember(1)>
    Friend Property [Version] As Short
        Get
            Return Me._Version
        End Get
        Set(ByVal value As Short)
            Me._Version = value
        End Set
    End Property
    Private _UEP As U_EP 'Holds Both Username and Encrypted Password strings.
    <ProtoMember(2)>
    Friend Property UEP As U_EP
        Get
            Return _UEP
        End Get
        Set(value As U_EP)
            _UEP = value
        End Set
    End Property
    Private _ReferenceGroup As String
    <ProtoMember(3)>
    Friend Property ReferenceGroup As String
        Get
            Return Me._ReferenceGroup
        End Get
        Set(ByVal value As String)
            Me._ReferenceGroup = value
        End Set
    End Property
    Private _TagName As String
    <ProtoMember(4)>
    Friend Property [TagName] As String
        Get
            Return Me._TagName
        End Get
        Set(ByVal value As String)
            Me._TagName = value
        End Set
    End Property

    ''' <summary>
    ''' Gives an empty string when UEP is Nothing. Setting either wrapper first builds a U_EP with
    ''' the other slot empty, and later sets change that same instance, so credentials set in any
    ''' order end up together.
    ''' </summary>
    Friend Property UserName As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
    End Property

    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.EncryptedPassword
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property

End Class
