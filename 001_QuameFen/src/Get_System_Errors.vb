''' <summary>
''' Describes a system errors request: a version, credentials held in a U_EP object, and system
''' type, group and category strings, as protobuf fields 1 to 5.
''' </summary>
<Serializable(), ProtoBuf.ProtoContract()>
Class Get_System_Errors
    <ProtoBuf.ProtoMember(1)>
    Friend Property Version As Int16
    <ProtoBuf.ProtoMember(2)>
    Friend Property UEP As U_EP
    ''' <summary>
    ''' This property is not serialized; it reads and writes through UEP and returns an empty string
    ''' while UEP is Nothing.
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

    ''' <summary>
    ''' Works like UserName. Whichever of the two properties is set first creates UEP, and the other
    ''' then updates that same object.
    ''' </summary>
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
    <ProtoBuf.ProtoMember(3)>
    Friend Property SystemType As String
    <ProtoBuf.ProtoMember(4)>
    Friend Property Group As String
    <ProtoBuf.ProtoMember(5)>
    Friend Property Category As String
End Class
