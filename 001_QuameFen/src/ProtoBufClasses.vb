' Declares protobuf-net message contracts. Each class is a plain property bag, and its ProtoMember
' numbers, not its property names, identify fields on the wire, so a peer decoding the same bytes
' must use matching numbers and types. Seven request classes hold credentials in a U_EP at tag 2.
' They expose UserName and EncryptedPassword as unattributed wrappers over it, so only the U_EP
' object itself is serialized. The wrappers read an empty string while UEP is Nothing and build a
' U_EP on first assignment. Several requests come in a single-value and an array form that share
' the same tag order.
Imports System
Imports System.Windows.Forms

'these objects are for calls that are different between BeldaTo and the WCF Service.
'in all other cases an object being sent to the WCF service is also used by BeldaTo
'these objects will need to be duplicated one to one with the WCF classes
''' <summary>
''' This is the single-field request. Add_DBFields keeps the same tag layout but carries arrays
''' at tags 3 to 6.
''' </summary>
<Serializable()> <ProtoBuf.ProtoContract()> Friend Class Add_DBField
    ''' <summary>
    ''' Keep this parameterless constructor; the serializer needs one to create the instance before
    ''' it fills the tagged members.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Version sits at tag 1 in every class here that has one.
    ''' </summary>
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP   'since this is defined separately and is not used for any other message we could use the U_EP class but for simplicity lets refer to it directly.
    <ProtoBuf.ProtoMember(3)> Friend Property FieldName As String
    <ProtoBuf.ProtoMember(4)> Friend Property TagName As String
    <ProtoBuf.ProtoMember(5)> Friend Property DataType As String
    <ProtoBuf.ProtoMember(6)> Friend Property StringLength As Integer
    <ProtoBuf.ProtoMember(7)> Friend Property GroupName As String

    ''' <summary>
    ''' UserName has no ProtoMember, so it is never written on its own; its value travels inside UEP
    ''' at tag 2.
    ''' </summary>
    Friend Property UserName As String
        Get
            ' Reading before any credential was set yields an empty string instead of a null
            ' reference error, so callers need not check UEP first.
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.UserName
            End If
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                ' The first assignment creates the U_EP with this value as its first argument and
                ' an empty string as its second. For example, setting UserName to "op1" on a fresh
                ' object and then EncryptedPassword to "p" ends with one U_EP holding both,
                ' because the second setter finds UEP present and only updates its field.
                UEP = New U_EP(value, "")
                ' Return skips the assignment below, which would only write the same value again
                ' onto the object just built.
                Return
            End If
            UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.EncryptedPassword
            End If
        End Get
        Set(value As String)
            ' This mirrors the UserName setter with the arguments swapped. Whichever credential is
            ' set first creates the U_EP, and the other stays empty until it is assigned.
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
                Return
            End If
            UEP.EncryptedPassword = value
        End Set
    End Property
End Class

''' <summary>
''' A single GroupName at tag 7 accompanies all the arrays, so one request carries one group name
''' shared by every entry.
''' </summary>
<Serializable()> <ProtoBuf.ProtoContract()> Friend Class Add_DBFields
    Public Sub New()
    End Sub
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP   'since this is defined separately and is not used for any other message we could use the U_EP class but for simplicity lets refer to it directly.
    ''' <summary>
    ''' Nothing here ties the lengths of the four arrays at tags 3 to 6 together; any pairing of
    ''' entries by index is up to the code that fills and reads them.
    ''' </summary>
    <ProtoBuf.ProtoMember(3)> Friend Property FieldNames As String()
    <ProtoBuf.ProtoMember(4)> Friend Property TagNames As String()
    <ProtoBuf.ProtoMember(5)> Friend Property DataTypes As String()
    <ProtoBuf.ProtoMember(6)> Friend Property StringLengths As Integer()
    <ProtoBuf.ProtoMember(7)> Friend Property GroupName As String

    Friend Property UserName As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.UserName
            End If
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
                Return
            End If
            UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.EncryptedPassword
            End If
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
                Return
            End If
            UEP.EncryptedPassword = value
        End Set
    End Property
End Class
''' <summary>
''' Carries one tag name and its alias plus a group at tag 5; tags 1 and 2 match the other
''' credentialed requests.
''' </summary>
<Serializable()> <ProtoBuf.ProtoContract()> Friend Class Add_Tag_Alias
    Public Sub New()
    End Sub
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP   'since this is defined separately and is not used for any other message we could use the U_EP class but for simplicity lets refer to it directly.
    <ProtoBuf.ProtoMember(3)> Friend Property TagName As String
    <ProtoBuf.ProtoMember(4)> Friend Property TagAlias As String
    <ProtoBuf.ProtoMember(5)> Friend Property GroupName As String

    Friend Property UserName As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.UserName
            End If
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
                Return
            End If
            UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.EncryptedPassword
            End If
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
                Return
            End If
            UEP.EncryptedPassword = value
        End Set
    End Property
End Class
''' <summary>
''' Array form of Add_Tag_Alias with the same tag numbers, so tags 3 and 4 change from single
''' strings to repeated fields.
''' </summary>
<Serializable()> <ProtoBuf.ProtoContract()> Friend Class Add_Tag_Aliases
    Public Sub New()
    End Sub
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP   'since this is defined separately and is not used for any other message we could use the U_EP class but for simplicity lets refer to it directly.
    ''' <summary>
    ''' TagNames and TagAliases are separate repeated fields, and no check here keeps their counts
    ''' equal.
    ''' </summary>
    <ProtoBuf.ProtoMember(3)> Friend Property TagNames As String()
    <ProtoBuf.ProtoMember(4)> Friend Property TagAliases As String()
    <ProtoBuf.ProtoMember(5)> Friend Property GroupName As String

    Friend Property UserName As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.UserName
            End If
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
                Return
            End If
            UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.EncryptedPassword
            End If
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
                Return
            End If
            UEP.EncryptedPassword = value
        End Set
    End Property
End Class

''' <summary>
''' Unlike the Add requests, tag 6 here is ReferenceGroup rather than a GroupName, and tag 7 holds a
''' nested message.
''' </summary>
<Serializable()> <ProtoBuf.ProtoContract()> Friend Class Set_Tag_Parameter_Value
    Public Sub New()
    End Sub
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP

    <ProtoBuf.ProtoMember(3)> Friend Property ParameterName As String
    <ProtoBuf.ProtoMember(4)> Friend Property PropertyName As String
    <ProtoBuf.ProtoMember(5)> Friend Property TagName As String
    <ProtoBuf.ProtoMember(6)> Friend Property ReferenceGroup As String
    ''' <summary>
    ''' FENREVELValue is a nested contract object, so its own ProtoMember layout is also part of
    ''' this request's wire format.
    ''' </summary>
    <ProtoBuf.ProtoMember(7)> Friend Property FENREVELValue As FENREVEL_Value

    Friend Property UserName As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.UserName
            End If
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
                Return
            End If
            UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.EncryptedPassword
            End If
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
                Return
            End If
            UEP.EncryptedPassword = value
        End Set
    End Property
End Class
''' <summary>
''' Only tags 3, 4 and 7 become arrays; TagName and ReferenceGroup stay single, so each request
''' names one tag and one reference group.
''' </summary>
<Serializable()> <ProtoBuf.ProtoContract()> Friend Class Set_Tag_Parameter_Values
    Public Sub New()
    End Sub
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    ''' <summary>
    ''' ParameterNames, PropertyNames and FENREVELValues are independent repeated fields. Nothing
    ''' here ties their lengths together.
    ''' </summary>
    <ProtoBuf.ProtoMember(3)> Friend Property ParameterNames As String()
    <ProtoBuf.ProtoMember(4)> Friend Property PropertyNames As String()
    <ProtoBuf.ProtoMember(5)> Friend Property TagName As String
    <ProtoBuf.ProtoMember(6)> Friend Property ReferenceGroup As String
    ''' <summary>
    ''' Same tag 7 as the single-value class, but repeated; every element is encoded as its own
    ''' nested FENREVEL_Value message.
    ''' </summary>
    <ProtoBuf.ProtoMember(7)> Friend Property FENREVELValues As FENREVEL_Value()

    Friend Property UserName As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.UserName
            End If
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
                Return
            End If
            UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.EncryptedPassword
            End If
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
                Return
            End If
            UEP.EncryptedPassword = value
        End Set
    End Property
End Class
''' <summary>
''' Has no tag name or group fields; it carries only the credentials, parallel names and values, and
''' two flags.
''' </summary>
<Serializable()> <ProtoBuf.ProtoContract()> Friend Class Set_Properties
    Public Sub New()
    End Sub
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoBuf.ProtoMember(3)> Friend Property ParameterNames As String()
    ''' <summary>
    ''' As with the other array requests, ParameterNames and FENREVELValues are independent repeated
    ''' fields with no length check between them.
    ''' </summary>
    <ProtoBuf.ProtoMember(4)> Friend Property FENREVELValues As FENREVEL_Value()
    <ProtoBuf.ProtoMember(5)> Friend Property Adding As Boolean 'this is a hack to adapt for a backward incompatible change between version 1 and version 2 of the server.  Adding if set true means it is a add_property, if set false it is a set_property call
    ''' <summary>
    ''' AddOrUpdate is a second independent flag at tag 6; nothing here relates it to Adding, and
    ''' both start as False on a new instance.
    ''' </summary>
    <ProtoBuf.ProtoMember(6)> Friend Property AddOrUpdate As Boolean

    Friend Property UserName As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.UserName
            End If
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
                Return
            End If
            UEP.UserName = value
        End Set
    End Property
    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.EncryptedPassword
            End If
        End Get
        Set(value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
                Return
            End If
            UEP.EncryptedPassword = value
        End Set
    End Property
End Class

''' <summary>
''' Carries no credentials. Header holds one string and Columns a separate array, and nothing here
''' keeps the two consistent.
''' </summary>
<Serializable()> <ProtoBuf.ProtoContract()> Friend Class CSV_Header_String
    Public Sub New()
    End Sub
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property Header As String
    <ProtoBuf.ProtoMember(3)> Friend Property Columns As String()
End Class

''' <summary>
''' Unlike the other classes it has no Version, so StringValue takes tag 1.
''' </summary>
<Serializable()> <ProtoBuf.ProtoContract()> Friend Class String_Bool
    Public Sub New()
    End Sub
    <ProtoBuf.ProtoMember(1)> Friend Property StringValue As String
    <ProtoBuf.ProtoMember(2)> Friend Property BoolValue As Boolean
End Class

''' <summary>
''' Version at tag 1 and ClientVersion at tag 3 are separate Short fields. InstanceGUID is carried
''' as a String rather than a Guid, so its format is whatever the sender writes.
''' </summary>
<Serializable()> <ProtoBuf.ProtoContract()> Friend Class Version_GUID_Version
    Public Sub New()
    End Sub
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property InstanceGUID As String
    <ProtoBuf.ProtoMember(3)> Friend Property ClientVersion As Short

End Class
''' <summary>
''' Shares tags 1 and 2 with Version_GUID_Version, but tag 3 is a LoggingGroup string instead of a
''' Short ClientVersion, so the two classes must not be used to decode each other's bytes.
''' </summary>
<Serializable()> <ProtoBuf.ProtoContract()> Friend Class Get_Alarm_Log_Data
    Public Sub New()
    End Sub
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property InstanceGUID As String
    <ProtoBuf.ProtoMember(3)> Friend Property LoggingGroup As String

End Class

''' <summary>
''' Same layout as Version_GUID_Version except that tag 2 is an Integer instead of a GUID string.
''' </summary>
<Serializable()> <ProtoBuf.ProtoContract()> Friend Class Version_Int_Version
    Public Sub New()
    End Sub
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property IntVal As Integer
    <ProtoBuf.ProtoMember(3)> Friend Property ClientVersion As Short

End Class
''' <summary>
''' Carries no U_EP. The sender is described by LicenseNumber, InstanceGUID and ClientIDAsNumber,
''' and PacketType is a Short at tag 3.
''' </summary>
<Serializable()> <ProtoBuf.ProtoContract()> Friend Class Client_Tag_Data
    Public Sub New()
    End Sub
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property LicenseNumber As Integer
    <ProtoBuf.ProtoMember(3)> Friend Property PacketType As Short
    <ProtoBuf.ProtoMember(4)> Friend Property InstanceGUID As String
    <ProtoBuf.ProtoMember(5)> Friend Property ClientIDAsNumber As Integer
    ''' <summary>
    ''' A repeated nested field: each FENREVEL_Tag_Value element is written as its own message under
    ''' tag 6.
    ''' </summary>
    <ProtoBuf.ProtoMember(6)> Friend Property FENREVELTagValues As FENREVEL_Tag_Value()

End Class
