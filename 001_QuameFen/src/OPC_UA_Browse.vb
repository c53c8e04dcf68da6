''' <summary>
''' Request and reply messages for OPC UA browsing and for reading and writing named parameters,
''' each marked for protobuf-net and for .NET binary serialization. Every request class carries a
''' Version and a U_EP credentials object at field 2. The unattributed UserName and
''' EncryptedPassword properties are views onto that object. Reading a view never creates U_EP,
''' while setting either view creates it on first use, so the two setters may be called in any
''' order. OPC_UA_Browse_Result is the reply shape, with a success flag, an error text and string
''' arrays.
''' </summary>
<ProtoBuf.ProtoContract>
<System.Serializable()> Friend Class OPC_UA_Browse
    ''' <summary>
    ''' The ProtoMember numbers are the wire identity. Property names can change freely, but
    ''' renumbering or reusing a number breaks data already serialized by the other side.
    ''' </summary>
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoBuf.ProtoMember(3)> Friend Property ServerURL As String
    <ProtoBuf.ProtoMember(4)> Friend Property EndPoint As String
    <ProtoBuf.ProtoMember(5)> Friend Property UseSecurtiy As Boolean
    <ProtoBuf.ProtoMember(6)> Friend Property DomainNameSecurityOverride As String
    <ProtoBuf.ProtoMember(7)> Friend Property StartingNodeID As String
    <ProtoBuf.ProtoMember(8)> Friend Property GetOnlyVariables As Boolean
    <ProtoBuf.ProtoMember(9)> Friend Property UseUsername As Boolean
    <ProtoBuf.ProtoMember(10)> Friend Property OPCUAUsername As String
    <ProtoBuf.ProtoMember(11)> Friend Property OPCUAPassword As String
    <ProtoBuf.ProtoMember(12)> Friend Property GetAllItems As Boolean
    <ProtoBuf.ProtoMember(13)> Friend Property AllowInvalidCertificate As Boolean

    ''' <summary>
    ''' Carries no ProtoMember and has no backing field, so neither serializer writes it; the user
    ''' name travels only inside UEP at field 2.
    ''' </summary>
    Friend Property UserName As String
        Get
            ' When UEP is Nothing the getter returns "" rather than Nothing, so callers cannot
            ' tell an unset name from an empty one. The getter also leaves UEP unset.
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                ' Creates U_EP with an empty password. For example, setting UserName to "op1" and
                ' then EncryptedPassword to "k" ends with both values in UEP: the first call
                ' builds the object and the second only updates it.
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
                ' Mirrors the UserName setter with the arguments swapped, so the first constructor
                ' argument is always the user name.
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property
End Class

<ProtoBuf.ProtoContract>
<System.Serializable()> Friend Class OPC_UA_Browse_Result
    ''' <summary>
    ''' Success and ErrorString report the outcome. The Version of the request sits here at field 3,
    ''' not field 1, so the numbering differs from the request classes.
    ''' </summary>
    <ProtoBuf.ProtoMember(1)> Friend Property Success As Boolean
    <ProtoBuf.ProtoMember(2)> Friend Property ErrorString As String
    <ProtoBuf.ProtoMember(3)> Friend Property Version As Short
    ''' <summary>
    ''' Protobuf does not distinguish an empty repeated field from an absent one, so any of these
    ''' arrays may arrive as Nothing after deserialization even if the sender set it empty.
    ''' </summary>
    <ProtoBuf.ProtoMember(4)> Friend Property FolderNames As String()
    <ProtoBuf.ProtoMember(5)> Friend Property FolderNodeIDs As String()
    <ProtoBuf.ProtoMember(6)> Friend Property VariableNames As String()
    <ProtoBuf.ProtoMember(7)> Friend Property VariableNodeIDs As String()
    <ProtoBuf.ProtoMember(8)> Friend Property VariableNamespaces As String()
    <ProtoBuf.ProtoMember(9)> Friend Property VariableDescriptions As String()
    <ProtoBuf.ProtoMember(10)> Friend Property VariableDataTypes As String()
    <ProtoBuf.ProtoMember(11)> Friend Property VariableIdTypes As String()
End Class

<ProtoBuf.ProtoContract>
<System.Serializable()> Friend Class Get_Tag_Parameter_Value
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    ''' <summary>
    ''' Same credential layout as the browse request, so the UserName and EncryptedPassword views
    ''' below behave identically and read and write only this UEP.
    ''' </summary>
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoBuf.ProtoMember(3)> Friend Property ParameterName As String
    <ProtoBuf.ProtoMember(4)> Friend Property PropertyName As String
    <ProtoBuf.ProtoMember(5)> Friend Property TagName As String
    <ProtoBuf.ProtoMember(6)> Friend Property ReferenceGroup As String

    ''' <summary>
    ''' The getter returns "" without allocating, and the setter allocates U_EP lazily, as in
    ''' OPC_UA_Browse.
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


<ProtoBuf.ProtoContract>
<System.Serializable()> Friend Class Get_Parameter_Value
    ''' <summary>
    ''' Identifies a single value by ParameterName within GroupName.
    ''' </summary>
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoBuf.ProtoMember(3)> Friend Property ParameterName As String
    <ProtoBuf.ProtoMember(4)> Friend Property GroupName As String

    ''' <summary>
    ''' Same lazy U_EP view as the other requests, repeated per class because each has its own UEP
    ''' property.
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

<ProtoBuf.ProtoContract>
<System.Serializable()> Friend Class Get_Parameter_Values
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoBuf.ProtoMember(3)> Friend Property GroupName As String
    ''' <summary>
    ''' Carried as a string and passed through unchanged here; these classes do not parse it.
    ''' </summary>
    <ProtoBuf.ProtoMember(4)> Friend Property ConvertPropertiesVersion As String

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

<ProtoBuf.ProtoContract>
<System.Serializable()> Friend Class Set_Parameter_Value
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoBuf.ProtoMember(3)> Friend Property ParameterName As String
    <ProtoBuf.ProtoMember(4)> Friend Property GroupName As String
    ''' <summary>
    ''' The value to write travels as a FENREVEL_Value at field 5, alongside the credentials in UEP
    ''' at field 2.
    ''' </summary>
    <ProtoBuf.ProtoMember(5)> Friend Property FENREVELValue As FENREVEL_Value

    ''' <summary>
    ''' Writes only UEP; FENREVELValue is untouched by either credential view.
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

<ProtoBuf.ProtoContract>
<System.Serializable()> Friend Class Set_Parameter_Value_with_U_EP
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoBuf.ProtoMember(3)> Friend Property ParameterName As String
    <ProtoBuf.ProtoMember(4)> Friend Property GroupName As String
    <ProtoBuf.ProtoMember(5)> Friend Property FENREVELValue As FENREVEL_Value
    ''' <summary>
    ''' A second, independent U_EP at field 6. The UserNameValue and EncryptedPasswordValue views
    ''' below touch only this object, while UserName and EncryptedPassword touch only UEP, so
    ''' setting one pair never changes the other.
    ''' </summary>
    <ProtoBuf.ProtoMember(6)> Friend Property UEPValue As U_EP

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

    ''' <summary>
    ''' Creates UEPValue on first set with an empty password. Reading it while UEPValue is Nothing
    ''' returns "" and leaves the field unset, so an unread and unset UEPValue is simply omitted
    ''' from the message.
    ''' </summary>
    Friend Property UserNameValue As String
        Get
            If UEPValue Is Nothing Then Return ""
            Return UEPValue.UserName
        End Get
        Set(value As String)
            If UEPValue Is Nothing Then
                UEPValue = New U_EP(value, "")
            Else
                UEPValue.UserName = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' When UEPValue is Nothing the setter builds U_EP("", value), matching EncryptedPassword's
    ''' handling of UEP.
    ''' </summary>
    Friend Property EncryptedPasswordValue As String
        Get
            If UEPValue Is Nothing Then Return ""
            Return UEPValue.EncryptedPassword
        End Get
        Set(value As String)
            If UEPValue Is Nothing Then
                UEPValue = New U_EP("", value)
            Else
                UEPValue.EncryptedPassword = value
            End If
        End Set
    End Property
End Class


<ProtoBuf.ProtoContract>
<System.Serializable()> Friend Class Set_Parameter_Values
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    ''' <summary>
    ''' ParameterNames and FENREVELValues are separate repeated fields. Nothing in this class checks
    ''' that their lengths agree.
    ''' </summary>
    <ProtoBuf.ProtoMember(3)> Friend Property ParameterNames As String()
    <ProtoBuf.ProtoMember(4)> Friend Property GroupName As String
    <ProtoBuf.ProtoMember(5)> Friend Property FENREVELValues As FENREVEL_Value()
    ''' <summary>
    ''' Serialized as field 6 like any other member; protobuf omits it from the output when False,
    ''' its default value.
    ''' </summary>
    <ProtoBuf.ProtoMember(6)> Friend Property Adding As Boolean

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
    ''' Same view onto UEP as in every other request class here; a set before any UserName set
    ''' creates U_EP with an empty user name.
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
End Class
