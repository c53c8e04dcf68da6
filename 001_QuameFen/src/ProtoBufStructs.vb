' Visual Basic copies of request messages that the service's other client (002_BeldaTo, ProtoBufStructs.cs) also
' defines; the ProtoMember numbers are the same as there, as both build the same messages on the wire.
Imports System.IO

''' <summary>
''' Version and UEP travel as fields 1 and 2. The four message classes after this one reuse those
''' two numbers. Strings_with_Encryption and Config_Sub_Values do not. Protobuf identifies values by
''' field number, not by property name, so renaming a property keeps compatibility but renumbering
''' one does not.
''' </summary>
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Ver_User_Pass
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP

    ''' <summary>
    ''' UserName and EncryptedPassword have no ProtoMember attribute, so they are never serialized
    ''' themselves. They only read and write through UEP, which is what goes on the wire.
    ''' </summary>
    Friend Property UserName As String
        Get
            ' Reading never creates UEP. With UEP unset, the getter returns an empty string and
            ' field 2 stays absent.
            If UEP Is Nothing Then Return ""
            Return UEP.UserName
        End Get
        Set(value As String)
            ' Setting either value on a message with no UEP creates one with the other value
            ' empty. A later set of the other property then updates that same object rather than
            ' replacing it.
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
''' Same version, UEP and credential wrappers as Ver_User_Pass, with an address string and port
''' added as fields 3 and 4.
''' </summary>
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Add_IPAddress_And_Port
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoBuf.ProtoMember(3)> Friend Property IPAddress As String
    <ProtoBuf.ProtoMember(4)> Friend Property Port As Integer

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
''' Adds two settings as fields 3 and 4 after the shared version and UEP fields.
''' </summary>
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Get_Options
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoBuf.ProtoMember(3)> Friend Property ConvertPropertiesVersion As Short
    <ProtoBuf.ProtoMember(4)> Friend Property ReturnCSVColumnNames As Boolean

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
''' Strings travels as repeated field 3 after the shared version and UEP fields.
''' </summary>
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class CSV_Import
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoBuf.ProtoMember(3)> Friend Property Strings As String()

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
''' PackedValueFromRequest goes out here as plain bytes in field 6. Config_Values_with_Encryption
''' uses the same numbers 1 to 6 but encrypts field 6 and adds the seed as field 7.
''' </summary>
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Config_Values
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoBuf.ProtoMember(3)> Friend Property ConvertPropertiesVersion As Short
    <ProtoBuf.ProtoMember(4)> Friend Property FromConfigApp As Boolean
    <ProtoBuf.ProtoMember(5)> Friend Property ConfigType As String
    <ProtoBuf.ProtoMember(6)> Friend Property PackedValueFromRequest As Byte()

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

<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Config_Values_with_Encryption
    ''' <summary>
    ''' Only KeyBytes reads basekey. It has no ProtoMember attribute, so it never goes on the wire.
    ''' Seed text is at least one character long, so basekey needs at least 31 characters or
    ''' Substring throws ArgumentOutOfRangeException.
    ''' </summary>
    Private basekey As String = "REPLACE_WITH_32_CHAR_BASE_KEY_01"
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property UEP As U_EP
    <ProtoBuf.ProtoMember(3)> Friend Property ConvertPropertiesVersion As Short
    <ProtoBuf.ProtoMember(4)> Friend Property FromConfigApp As Boolean
    <ProtoBuf.ProtoMember(5)> Friend Property ConfigType As String
    ''' <summary>
    ''' Private, so callers can fill it only through SetPackedValueFromRequest. protobuf-net still
    ''' serializes it because of the attribute.
    ''' </summary>
    <ProtoBuf.ProtoMember(6)> Private Property PackedValueFromRequest As Byte()
    ''' <summary>
    ''' Sent as field 7 so the receiving side can rebuild the same key from the same seed.
    ''' </summary>
    <ProtoBuf.ProtoMember(7)> Private Property Seed As Integer

    ''' <summary>Encrypts the packed request (T is Byte()) under a new seed.</summary>
    Friend Sub SetPackedValueFromRequest(Of T As Class)(tempBytes As T)
        ' A null input returns early and leaves the previous packed value and seed as they were.
        If tempBytes Is Nothing Then Return
        ' NewSeed must run before KeyBytes so the key matches the seed that is sent. In the
        ' reverse order the bytes would be encrypted under the old seed while the new one went
        ' out.
        NewSeed()
        ' Despite the generic signature, DirectCast throws InvalidCastException when T is anything
        ' but Byte().
        PackedValueFromRequest = AesOperation.EncryptBytes(KeyBytes(), DirectCast(CObj(tempBytes), Byte()))
    End Sub

    ' The AES key is the seed less 3274, padded to 32 characters from basekey, as in the other encrypted messages.
    Private Function KeyBytes() As Byte()
        ' Seed lies from 0 to 1073736820, so this text is 1 to 10 characters long ("-3274" at seed
        ' 0) and padding always applies. For example, seed 5000 gives "1726", four characters, so
        ' 28 characters of basekey are appended to make 32.
        Dim tempkey As String = (Seed - 3274).ToString
        If tempkey.Length < 32 Then
            tempkey += basekey.Substring(0, 32 - tempkey.Length)
        End If
        Return System.Text.Encoding.UTF8.GetBytes(tempkey)
    End Function
    Private Sub NewSeed()
        ' A VB array bound of 3 gives four bytes, exactly what ToUInt32 reads.
        Dim randBytes(3) As Byte
        Using rng As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
            rng.GetBytes(randBytes)
        End Using
        ' The modulus keeps the value below 1073736821, which fits in Integer, so CInt cannot
        ' overflow. For example, a raw value of 1073736822 becomes 1.
        Seed = CInt(BitConverter.ToUInt32(randBytes, 0) Mod 1073736821UI)
    End Sub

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

<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Strings_with_Encryption
    Private basekey As String = "REPLACE_WITH_32_CHAR_BASE_KEY_02"
    <ProtoBuf.ProtoMember(1)> Private Property PackedValueFromRequest As Byte()
    <ProtoBuf.ProtoMember(2)> Friend Property Seed As Integer

    ''' <summary>
    ''' The key comes from the Seed received in this message, so GetStrings only works after
    ''' deserialization has filled Seed. The decrypted bytes are then read as a protobuf string
    ''' array. With no packed bytes it returns Nothing.
    ''' </summary>
    Friend Function GetStrings() As String()
        If PackedValueFromRequest Is Nothing Then Return Nothing
        Return ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(AesOperation.DecryptBytes(KeyBytes(), PackedValueFromRequest)))
    End Function

    ' The AES key is the seed less 3274, padded to 32 characters from basekey, as in the other encrypted messages.
    Private Function KeyBytes() As Byte()
        ' Must derive the key exactly as the encrypting side did, including this class's own
        ' basekey, or decryption fails.
        Dim tempkey As String = (Seed - 3274).ToString
        If tempkey.Length < 32 Then
            tempkey += basekey.Substring(0, 32 - tempkey.Length)
        End If
        Return System.Text.Encoding.UTF8.GetBytes(tempkey)
    End Function
End Class

''' <summary>
''' Carries no credentials. MethodName takes field 2, which the other classes use for UEP.
''' </summary>
<Serializable()>
<ProtoBuf.ProtoContract()>
Friend Class Config_Sub_Values
    <ProtoBuf.ProtoMember(1)> Friend Property Version As Short
    <ProtoBuf.ProtoMember(2)> Friend Property MethodName As String
    <ProtoBuf.ProtoMember(3)> Friend Property PackedValueFromRequest As Byte()
End Class
