Imports System.Collections.Generic
Imports System.IO
Imports System.Data
Imports System.Data.OleDb

''' <summary>
''' Holds the Protobuffer binary data for proper serialization/deserialization
''' </summary>
''' <remarks></remarks>
<ProtoBuf.ProtoContract()>
<Serializable()>
Friend Class History_Chart_Data_With_Custom_Fields
    ''' <summary>
    ''' Tag numbers 1 to 11 are the wire contract with the peer. Renumbering or reusing a number
    ''' makes data from the other side land in the wrong property, so a new field needs an unused
    ''' number.
    ''' </summary>
    <ProtoBuf.ProtoMember(1)>
    Friend Property Version As Int16
    ''' <summary>
    ''' UserName and EncryptedPassword below are not ProtoMembers, so credentials reach the wire
    ''' only through this property.
    ''' </summary>
    <ProtoBuf.ProtoMember(2)>
    Friend Property UEP As U_EP
    <ProtoBuf.ProtoMember(3)>
    Friend Property InstanceGUID As String
    <ProtoBuf.ProtoMember(4)>
    Friend Property HistoryTags As String()
    <ProtoBuf.ProtoMember(5)>
    Friend Property FullTagPaths As String() 'Also Clients List Names
    <ProtoBuf.ProtoMember(6)>
    Friend Property StatProcessing As Integer()
    <ProtoBuf.ProtoMember(7)>
    Friend Property HistoryCustomQuery As String
    <ProtoBuf.ProtoMember(8)>
    Friend Property MinSampleRate As Double
    <ProtoBuf.ProtoMember(9)>
    Friend Property HistoryMatchingIndex As Integer
    <ProtoBuf.ProtoMember(10)>
    Friend Property ReturnFullHistory As Boolean
    <ProtoBuf.ProtoMember(11)>
    Friend Property XAxis_DateAndTimeAsLocal As Boolean

    ''' <summary>
    ''' The Protected UserName Property
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property UserName() As String
        Get
            ' Returns an empty string instead of Nothing when no UEP was ever assigned, so callers
            ' need no null check.
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.UserName
            End If
        End Get
        Set(ByVal value As String)
            If UEP Is Nothing Then
                ' The first credential write creates the UEP with the other half empty, which lets
                ' UserName and EncryptedPassword be set in either order.
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Protected EncryptedPassword Property
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property EncryptedPassword() As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.EncryptedPassword
            End If
        End Get
        Set(ByVal value As String)
            If UEP Is Nothing Then
                ' Mirror of the UserName setter: the user name starts empty here until UserName is
                ' assigned.
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property
End Class

''' <summary>
''' Holds the Protobuffer binary data for proper serialization/deserialization
''' </summary>
''' <remarks></remarks>
<ProtoBuf.ProtoContract()>
<Serializable()>
Friend Class Sync_History_Chart_Data_ReturnAllData
    ''' <summary>
    ''' Tags 1 to 6 match History_Chart_Data_With_Custom_Fields, but from tag 7 on the same numbers
    ''' carry different fields. The two classes cannot be read as each other.
    ''' </summary>
    <ProtoBuf.ProtoMember(1)>
    Friend Property Version As Int16
    <ProtoBuf.ProtoMember(2)>
    Friend Property UEP As U_EP
    <ProtoBuf.ProtoMember(3)>
    Friend Property InstanceGUID As String
    <ProtoBuf.ProtoMember(4)>
    Friend Property HistoryTags As String()
    <ProtoBuf.ProtoMember(5)>
    Friend Property FullTagPaths As String() 'Also Clients List Names
    <ProtoBuf.ProtoMember(6)>
    Friend Property StatProcessing As Integer()
    ''' <summary>
    ''' Start and end dates travel as text, so sender and receiver must agree on the format outside
    ''' this class.
    ''' </summary>
    <ProtoBuf.ProtoMember(7)>
    Friend Property StartDateAsString As String
    <ProtoBuf.ProtoMember(8)>
    Friend Property EndDateAsString As String
    <ProtoBuf.ProtoMember(9)>
    Friend Property TimeFrame As Double
    <ProtoBuf.ProtoMember(10)>
    Friend Property SampleRate As Double
    <ProtoBuf.ProtoMember(11)>
    Friend Property HistoryMatchingIndex As Integer
    <ProtoBuf.ProtoMember(12)>
    Friend Property XAxis_DateAndTimeAsLocal As Boolean

    ''' <summary>
    ''' The Protected UserName Property
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property UserName() As String
        Get
            ' Same empty-string fallback as the other credential getters; UEP stays Nothing until
            ' a setter runs.
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.UserName
            End If
        End Get
        Set(ByVal value As String)
            If UEP Is Nothing Then
                ' Creating the UEP here leaves its password empty until EncryptedPassword is set.
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Protected EncryptedPassword Property
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property EncryptedPassword() As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.EncryptedPassword
            End If
        End Get
        Set(ByVal value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property
End Class

''' <summary>
''' Holds the Protobuffer binary data for proper serialization/deserialization
''' </summary>
''' <remarks></remarks>
<ProtoBuf.ProtoContract()>
<Serializable()>
Friend Class Refresh_Chart_Data
    ''' <summary>
    ''' Version at tag 1 is separate from VersionForData at tag 7; the two are independent
    ''' serialized values.
    ''' </summary>
    <ProtoBuf.ProtoMember(1)>
    Friend Property Version As Int16
    <ProtoBuf.ProtoMember(2)>
    Friend Property UEP As U_EP
    <ProtoBuf.ProtoMember(3)>
    Friend Property InstanceGUID As String
    <ProtoBuf.ProtoMember(4)>
    Friend Property UpdateRate As Double
    <ProtoBuf.ProtoMember(5)>
    Friend Property TimeFrame As Double
    <ProtoBuf.ProtoMember(6)>
    Friend Property TrendTags As String() 'Also Clients List Names
    ''' <summary>
    ''' VersionForData is its own field and does not change Version.
    ''' </summary>
    <ProtoBuf.ProtoMember(7)>
    Friend Property VersionForData As Integer

    ''' <summary>
    ''' The Protected UserName Property
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property UserName() As String
        Get
            ' Reads through UEP and gives an empty string when UEP is Nothing.
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.UserName
            End If
        End Get
        Set(ByVal value As String)
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Protected EncryptedPassword Property
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property EncryptedPassword() As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.EncryptedPassword
            End If
        End Get
        Set(ByVal value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property
End Class

''' <summary>
''' Holds the Protobuffer binary data for proper serialization/deserialization
''' </summary>
''' <remarks></remarks>
<ProtoBuf.ProtoContract()>
<Serializable()>
Friend Class Remove_Trend_Broadcasts
    ''' <summary>
    ''' This message has no UEP, so it has neither credential wrapper, unlike the classes around it.
    ''' </summary>
    <ProtoBuf.ProtoMember(1)>
    Friend Property Version As Int16
    <ProtoBuf.ProtoMember(2)>
    Friend Property NetworkNodeGUIDToRemove As String
    <ProtoBuf.ProtoMember(3)>
    Friend Property ChartInstanceGUIDToRemove As String
    ''' <summary>
    ''' Carried as a plain flag next to the two GUID strings; its effect is decided by whoever
    ''' handles the message.
    ''' </summary>
    <ProtoBuf.ProtoMember(4)>
    Friend Property RefreshConnections As Boolean
End Class

''' <summary>
''' Holds the Protobuffer binary data for proper serialization/deserialization
''' </summary>
''' <remarks></remarks>
<ProtoBuf.ProtoContract()>
<Serializable()>
Friend Class Ver_User_Pass_Strings
    <ProtoBuf.ProtoMember(1)>
    Friend Property Version As Int16
    <ProtoBuf.ProtoMember(2)>
    Friend Property UEP As U_EP
    ''' <summary>
    ''' StringValues is serialized as a plain protobuf string array. Compare
    ''' Ver_User_Pass_Strings_with_Encryption, which packs its strings into an encrypted byte array.
    ''' </summary>
    <ProtoBuf.ProtoMember(3)>
    Friend Property StringValues As String()

    ''' <summary>
    ''' The Protected UserName Property
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property UserName() As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.UserName
            End If
        End Get
        Set(ByVal value As String)
            ' On the first credential write the UEP is created with an empty password.
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Protected EncryptedPassword Property
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property EncryptedPassword() As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.EncryptedPassword
            End If
        End Get
        Set(ByVal value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property
End Class

''' <summary>
''' Holds the Protobuffer binary data for proper serialization/deserialization
''' </summary>
''' <remarks></remarks>
<ProtoBuf.ProtoContract()>
<Serializable()>
Friend Class Ver_User_Pass_Strings_with_Encryption
    ''' <summary>
    ''' Base padding for the AES key string. It is not a ProtoMember, so GetStrings on the receiving
    ''' side relies on this field initializer having run there too. It must hold at least 32 minus
    ''' the length of the seed text, or Substring throws.
    ''' </summary>
    Private basekey As String = "REPLACE_WITH_32_CHARACTER_KEY___"
    ''' <summary>
    ''' Set only by SetStrings and never serialized; GetStrings rebuilds the key from Seed instead
    ''' of reading this field.
    ''' </summary>
    Private m_bytesKey() As Byte
    <ProtoBuf.ProtoMember(1)>
    Friend Property Version As Int16
    <ProtoBuf.ProtoMember(2)>
    Friend Property UEP As U_EP

    ''' <summary>
    ''' Private, yet still serialized because it carries a ProtoMember attribute. It holds the AES
    ''' output of SetStrings and is the only form in which the strings travel.
    ''' </summary>
    <ProtoBuf.ProtoMember(3)>
    Private Property PackedValueFromRequest As Byte()
    ''' <summary>
    ''' Sent in the clear next to the packed bytes, because GetStrings on the other side needs it to
    ''' rebuild the same key.
    ''' </summary>
    <ProtoBuf.ProtoMember(4)>
    Friend Property Seed As Integer

    ''' <summary>
    ''' Call SetStrings before serializing; the receiver calls GetStrings after deserializing. The
    ''' steps are: protobuf-encode the array, draw a random Seed, pad the seed text into a
    ''' 32-character key, and AES-encrypt the encoded bytes into PackedValueFromRequest.
    ''' </summary>
    Friend Sub SetStrings(tempStrings() As String)
        ' A Nothing array leaves any earlier PackedValueFromRequest and Seed untouched. It does
        ' not clear them.
        If tempStrings Is Nothing Then Return

        ' The one-byte initial array is replaced by the MemoryStream contents below.
        Dim tempStringArrayInBytes(0) As Byte
        Using tempStringMs As New MemoryStream
            ' Encoding the array with protobuf first means GetStrings can rebuild it with the
            ' matching Deserialize call after decryption.
            ProtoBuf.Serializer.Serialize(Of String())(tempStringMs, tempStrings)
            tempStringArrayInBytes = tempStringMs.ToArray
        End Using

        ' Four random bytes become one UInt32 for the seed.
        Dim randBytes(3) As Byte
        Using rng As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
            rng.GetBytes(randBytes)
        End Using
        ' The UInt32 ranges from 0 to 4294967295. Taking it Mod 1073736821 keeps Seed between 0
        ' and 1073736820, which fits in an Int32, so CInt cannot overflow.
        Seed = CInt(BitConverter.ToUInt32(randBytes, 0) Mod 1073736821UI)

        ' Seed minus 3274 has at most 10 characters, or 5 with a minus sign for small seeds, so
        ' the padding below always runs. Example: Seed 5000 gives "1726" plus the first 28
        ' characters of basekey. Seed 100 gives "-3174" plus 27 characters.
        Dim tempkey As String = (Seed - 3274).ToString
        ' The padding makes tempkey exactly 32 characters, whatever the seed length.
        If tempkey.Length < 32 Then
            tempkey += basekey.Substring(0, 32 - tempkey.Length)
        End If
        ' The seed digits and minus sign are one byte each in UTF-8. The resulting key bytes must
        ' match those GetStrings derives, which is why both methods share the same steps.
        m_bytesKey = System.Text.Encoding.UTF8.GetBytes(tempkey)

        Dim std_out As New MemoryStream
        ' AesOperation performs the encryption. Its output is all that is stored; the plain
        ' encoded array is discarded.
        PackedValueFromRequest = AesOperation.EncryptBytes(m_bytesKey, tempStringArrayInBytes)
    End Sub
    ''' <summary>
    ''' Returns Nothing when no packed value exists, for example when SetStrings was never called or
    ''' was given Nothing.
    ''' </summary>
    Friend Function GetStrings() As String()
        If PackedValueFromRequest Is Nothing Then
            Return Nothing
        End If

        ' Repeats the key derivation of SetStrings step for step. Any change to the offset,
        ' padding or encoding must be made in both methods, or decryption gets a different key.
        Dim tempkey As String = (Seed - 3274).ToString
        If tempkey.Length < 32 Then
            tempkey += basekey.Substring(0, 32 - tempkey.Length)
        End If

        ' The key is rebuilt from the deserialized Seed rather than from m_bytesKey, since that
        ' field is never sent.
        Dim bnewbytes() As Byte = AesOperation.DecryptBytes(System.Text.Encoding.UTF8.GetBytes(tempkey), PackedValueFromRequest)

        ' Undoes the protobuf encoding that SetStrings applied before encryption, giving back the
        ' original string array.
        Return ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(bnewbytes))
    End Function

    ''' <summary>
    ''' The Protected UserName Property
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property UserName() As String
        Get
            ' Falls back to an empty string while no UEP exists.
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.UserName
            End If
        End Get
        Set(ByVal value As String)
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Protected EncryptedPassword Property
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property EncryptedPassword() As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.EncryptedPassword
            End If
        End Get
        Set(ByVal value As String)
            ' Creating the UEP here leaves the user name empty until UserName is set.
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property
End Class

''' <summary>
''' Holds the Protobuffer binary data for proper serialization/deserialization
''' </summary>
''' <remarks></remarks>
<ProtoBuf.ProtoContract()>
<Serializable()>
Friend Class Ver_User_Pass_String_Strings
    <ProtoBuf.ProtoMember(1)>
    Friend Property Version As Int16
    <ProtoBuf.ProtoMember(2)>
    Friend Property UEP As U_EP
    ''' <summary>
    ''' StringValue at tag 3 and StringValues at tag 4 are separate fields. A single string is not
    ''' folded into the array.
    ''' </summary>
    <ProtoBuf.ProtoMember(3)>
    Friend Property StringValue As String
    <ProtoBuf.ProtoMember(4)>
    Friend Property StringValues As String()

    ''' <summary>
    ''' The Protected UserName Property
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property UserName() As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.UserName
            End If
        End Get
        Set(ByVal value As String)
            ' The first write creates the UEP with an empty password.
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Protected EncryptedPassword Property
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property EncryptedPassword() As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.EncryptedPassword
            End If
        End Get
        Set(ByVal value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property
End Class

''' <summary>
''' Holds the Protobuffer binary data for proper serialization/deserialization
''' </summary>
''' <remarks></remarks>
<ProtoBuf.ProtoContract()>
<Serializable()>
Friend Class Ver_User_Pass_String_Strings_Bool
    <ProtoBuf.ProtoMember(1)>
    Friend Property Version As Int16
    <ProtoBuf.ProtoMember(2)>
    Friend Property UEP As U_EP
    <ProtoBuf.ProtoMember(3)>
    Friend Property StringValue As String
    <ProtoBuf.ProtoMember(4)>
    Friend Property StringValues As String()
    ''' <summary>
    ''' This class extends the layout of Ver_User_Pass_String_Strings with tag 5. Tags 1 to 4 keep
    ''' the same types and order in both classes.
    ''' </summary>
    <ProtoBuf.ProtoMember(5)>
    Friend Property BoolValue As Boolean

    ''' <summary>
    ''' The Protected UserName Property
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property UserName() As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.UserName
            End If
        End Get
        Set(ByVal value As String)
            ' UEP is created on the first credential write; any later write only updates the
            ' existing object.
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Protected EncryptedPassword Property
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property EncryptedPassword() As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.EncryptedPassword
            End If
        End Get
        Set(ByVal value As String)
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property
End Class

''' <summary>
''' Holds the Protobuffer binary data for proper serialization/deserialization
''' </summary>
''' <remarks></remarks>
<ProtoBuf.ProtoContract()>
<Serializable()>
Friend Class Import_AB_Tags
    <ProtoBuf.ProtoMember(1)>
    Friend Property Version As Int16
    <ProtoBuf.ProtoMember(2)>
    Friend Property UEP As U_EP
    ''' <summary>
    ''' FilePath is only carried here; opening the file happens wherever this message is handled.
    ''' </summary>
    <ProtoBuf.ProtoMember(3)>
    Friend Property FilePath As String
    <ProtoBuf.ProtoMember(4)>
    Friend Property TagGroup As String
    <ProtoBuf.ProtoMember(5)>
    Friend Property PollRate As Double
    ''' <summary>
    ''' RSLogixType is a plain integer, and the meaning of its values is set by the consumer, not by
    ''' this class.
    ''' </summary>
    <ProtoBuf.ProtoMember(6)>
    Friend Property RSLogixType As Integer
    <ProtoBuf.ProtoMember(7)>
    Friend Property DriverInterface As String

    ''' <summary>
    ''' The Protected UserName Property
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property UserName() As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.UserName
            End If
        End Get
        Set(ByVal value As String)
            ' Same lazy UEP creation as the other classes: the password half starts as an empty
            ' string.
            If UEP Is Nothing Then
                UEP = New U_EP(value, "")
            Else
                UEP.UserName = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Protected EncryptedPassword Property
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property EncryptedPassword() As String
        Get
            If UEP Is Nothing Then
                Return ""
            Else
                Return UEP.EncryptedPassword
            End If
        End Get
        Set(ByVal value As String)
            ' The user name starts empty when this setter creates the UEP.
            If UEP Is Nothing Then
                UEP = New U_EP("", value)
            Else
                UEP.EncryptedPassword = value
            End If
        End Set
    End Property
End Class
