#Region "Update"
''' <summary>
''' Each ProtoMember number is the field's tag on the wire, so it must stay unique within the class
''' and must not change once peers exchange messages; otherwise senders and receivers will read
''' values into the wrong properties.
''' </summary>
<Serializable, ProtoBuf.ProtoContract> Friend Class Update_Version
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short ' FENREVEL Version

    ''' <summary>
    ''' The credentials travel only through this member. The UserName and EncryptedPassword
    ''' properties below have no ProtoMember tag, so they are not serialized themselves and only
    ''' read or write through this object.
    ''' </summary>
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP

    ''' <summary>
    ''' Byte arrays are written as length-prefixed blobs. A Nothing array is left out of the message
    ''' and deserializes back as Nothing.
    ''' </summary>
    <ProtoBuf.ProtoMember(3)> Friend Property FENREVELBytes As Byte()
    <ProtoBuf.ProtoMember(4)> Friend Property UpdateBytes As Byte()

    <ProtoBuf.ProtoMember(5)> Friend Property EngineZipSubDirectory As String
    <ProtoBuf.ProtoMember(6)> Friend Property UpdateZipSubDirectory As String

    ''' <summary>
    ''' Reading returns an empty string when no U_EP is attached, so callers never get Nothing
    ''' because the credentials object is missing.
    ''' </summary>
    Friend Property UserName As String
        Get
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(value As String)
            ' Whichever setter runs first creates the U_EP and puts an empty string in the slot it
            ' is not setting. A later call to the other setter updates that same object, so
            ' UserName and EncryptedPassword can be assigned in either order.
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mirrors UserName: with UEP Nothing the getter yields an empty string and the setter builds
    ''' U_EP("", value), putting the value in the second constructor argument.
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
#End Region

''' <summary>
''' Tags 1 and 2 use the same layout as Update_Version; the tags after them add an authorization
''' code and a date.
''' </summary>
<Serializable, ProtoBuf.ProtoContract> Friend Class Maintenance_Update ' Maintenance contract from service
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short ' FENREVEL Version

    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoBuf.ProtoMember(3)> Friend Property AuthCode As String

    ''' <summary>
    ''' The date comes as three separate strings rather than a DateTime, so any parsing or range
    ''' checking falls to the code that reads them.
    ''' </summary>
    <ProtoBuf.ProtoMember(4)> Friend Property Month As String
    <ProtoBuf.ProtoMember(5)> Friend Property Day As String
    <ProtoBuf.ProtoMember(6)> Friend Property Year As String

    ''' <summary>
    ''' Same forwarding as in Update_Version: reads fall back to an empty string and writes create
    ''' UEP on demand.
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

<Serializable, ProtoBuf.ProtoContract> Friend Class Verify_From_Number
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short ' FENREVEL Version

    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    ''' <summary>
    ''' protobuf-net does not write an Integer that equals its default of 0, so the receiver sees 0
    ''' both when 0 was sent and when the field was never set.
    ''' </summary>
    <ProtoBuf.ProtoMember(3)> Friend Property ServiceType As Integer
    <ProtoBuf.ProtoMember(4)> Friend Property GroupName As String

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

#Region "File Browsing"



''' <summary>
''' Three independent Boolean flags pick which listings the reply should fill, so any combination
''' can be sent, including none.
''' </summary>
<Serializable, ProtoBuf.ProtoContract> Friend Class Browse_File
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short ' FENREVEL Version
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP

    <ProtoBuf.ProtoMember(3)> Friend Property GetDrives As Boolean
    <ProtoBuf.ProtoMember(4)> Friend Property GetDirectories As Boolean
    <ProtoBuf.ProtoMember(5)> Friend Property GetFiles As Boolean

    <ProtoBuf.ProtoMember(6)> Friend Property DirectoryPath As String
    <ProtoBuf.ProtoMember(7)> Friend Property FileExtension As String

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

''' <summary>
''' Unlike the requests, this reply carries no version or credentials, only an outcome and the
''' listings.
''' </summary>
<Serializable, ProtoBuf.ProtoContract> Friend Class Browse_File_Result
    <ProtoBuf.ProtoMember(1)> Friend Property Success As Boolean
    <ProtoBuf.ProtoMember(2)> Friend Property ErrorString As String

    ''' <summary>
    ''' Protobuf writes an array as repeated elements with no count, so an empty array and Nothing
    ''' look the same on the wire. An empty listing can therefore arrive as Nothing, and code
    ''' reading these arrays has to handle that.
    ''' </summary>
    <ProtoBuf.ProtoMember(3)> Friend Property Drives As String()

    <ProtoBuf.ProtoMember(4)> Friend Property Directories As String()
    ''' <summary>
    ''' Directories and ShortDirectories, like Files and ShortFileNames, are separate tags. Any
    ''' pairing of their elements by index depends on how the sender fills them.
    ''' </summary>
    <ProtoBuf.ProtoMember(5)> Friend Property ShortDirectories As String()

    <ProtoBuf.ProtoMember(6)> Friend Property Files As String()
    <ProtoBuf.ProtoMember(7)> Friend Property ShortFileNames As String()

End Class


<Serializable, ProtoBuf.ProtoContract> Friend Class Create_Directory
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short ' FENREVEL Version
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP

    ''' <summary>
    ''' The existing directory and the new directory name travel as two separate strings rather than
    ''' one joined path.
    ''' </summary>
    <ProtoBuf.ProtoMember(3)> Friend Property ExistingDirectory As String
    <ProtoBuf.ProtoMember(4)> Friend Property NewDirectory As String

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

#End Region

#Region "Get DB Data"


''' <summary>
''' This request uses tags 1 through 14, so a new field needs a number not yet used in this class.
''' </summary>
<Serializable, ProtoBuf.ProtoContract> Friend Class Get_Database_Data
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short ' FENREVEL Version
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP

    <ProtoBuf.ProtoMember(3)> Friend Property InstanceGUID As String

    <ProtoBuf.ProtoMember(4)> Friend Property DBProvider As String
    <ProtoBuf.ProtoMember(5)> Friend Property DBServer As String
    <ProtoBuf.ProtoMember(6)> Friend Property Database As String
    <ProtoBuf.ProtoMember(7)> Friend Property TableOrView As String
    ''' <summary>
    ''' A Boolean False is its default and is not written, so the receiver cannot tell an explicit
    ''' False from a sender that never set it.
    ''' </summary>
    <ProtoBuf.ProtoMember(8)> Friend Property MSSQLWindowsAuthentication As Boolean
    <ProtoBuf.ProtoMember(9)> Friend Property DBUser As String
    ''' <summary>
    ''' DBPassword is a String member of its own, separate from the UEP credentials, and is
    ''' serialized exactly as assigned.
    ''' </summary>
    <ProtoBuf.ProtoMember(10)> Friend Property DBPassword As String

    ''' <summary>
    ''' FieldNames and FieldDataTypes are two independent arrays; nothing in this class ties their
    ''' lengths or order together.
    ''' </summary>
    <ProtoBuf.ProtoMember(11)> Friend Property FieldNames As String()
    <ProtoBuf.ProtoMember(12)> Friend Property HistoryCustomQuery As String
    <ProtoBuf.ProtoMember(13)> Friend Property DateTimeFieldName As String
    <ProtoBuf.ProtoMember(14)> Friend Property FieldDataTypes As String()

    ''' <summary>
    ''' Credentials are forwarded to UEP here in the same way as in the other request classes.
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

<Serializable, ProtoBuf.ProtoContract> Friend Class Get_Database_Data_Response
    <ProtoBuf.ProtoMember(1)> Friend Property Success As Boolean
    <ProtoBuf.ProtoMember(2)> Friend Property ErrorString As String

    ''' <summary>
    ''' The returned data arrives as one byte array, and this class does not define how its contents
    ''' are laid out.
    ''' </summary>
    <ProtoBuf.ProtoMember(3)> Friend Property DataAsBytes As Byte()

End Class

#End Region

#Region "Web"


<Serializable, ProtoBuf.ProtoContract> Friend Class Get_Web_Tags_And_Properties
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short ' FENREVEL Version
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP

    <ProtoBuf.ProtoMember(3)> Friend Property ReferenceGroup As String
    <ProtoBuf.ProtoMember(4)> Friend Property GetAllTagNames As Boolean
    ''' <summary>
    ''' VersionForCall is an Integer separate from the Short Version in tag 1, so the two can carry
    ''' different values in the same message.
    ''' </summary>
    <ProtoBuf.ProtoMember(5)> Friend Property VersionForCall As Integer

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
    ''' As in every EncryptedPassword wrapper here, setting it never changes the UserName already
    ''' held in UEP.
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

#End Region
