Imports ProtoBuf
Imports System.IO
<Serializable()>
<ProtoContract()>
Friend Class U_EP

    ''' <summary>
    ''' Gives the fixed tail that pads each derived key string out to 32 characters; it is not
    ''' serialized.
    ''' </summary>
    Dim basekey As String = "PLACEHOLDER_BASE_KEY_32_CHARS_00"
    ''' <summary>
    ''' Not a ProtoMember, so after deserialization it is Nothing and gets filled from DataAsBytes
    ''' on first access.
    ''' </summary>
    Dim m_UserEP As User_EncryptedPassword
    Dim m_bytesKey As Byte()

    <ProtoMember(1)> Friend Property Version As Short
    ''' <summary>
    ''' Private but still serialized, because GetUAndEP rebuilds the key from this value; without it
    ''' DataAsBytes cannot be turned back into the pair.
    ''' </summary>
    <ProtoMember(2)> Private Property Seed As Integer
    <ProtoMember(3)> Friend Property DataAsBytes() As Byte()

    ''' <summary>
    ''' Lets protobuf-net create instances when deserializing; members stay at defaults until tags
    ''' are read.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(Username As String, EncyprtedPassword As String)

        Version = 1
        Dim randomizer As New Random()
        ' Seed lies in 0 to 1073736820, so k runs from -3274 up to ten digits, and the padding
        ' branch below always runs.
        Seed = randomizer.Next(1073736821)
        Dim k As Integer = Seed - 3274
        Dim TempKey As String = k.ToString
        If TempKey.Length < 32 Then
            ' For example, Seed 5000 gives k 1726, the text "1726" of length 4, so the first 28
            ' characters of basekey are appended to make 32.
            TempKey &= basekey.Substring(0, 32 - (TempKey.Length))
        End If
        m_bytesKey = System.Text.Encoding.UTF8.GetBytes(TempKey)

        If m_UserEP Is Nothing Then
            m_UserEP = New User_EncryptedPassword
        End If

        m_UserEP.Username = Username
        m_UserEP.EncyprtedPassword = EncyprtedPassword

        Dim UEPStream As New IO.MemoryStream()
        ProtoBuf.Serializer.Serialize(UEPStream, m_UserEP)
        Dim DataBytes As Byte() = UEPStream.ToArray()

        ' Only Version, Seed and this ciphertext are serialized; the name and password are held
        ' as-is only in m_UserEP.
        DataAsBytes = AesOperation.EncryptBytes(m_bytesKey, DataBytes)
    End Sub

    ''' <summary>
    ''' Repeats the key derivation of the constructor and setters from the stored Seed, then
    ''' decrypts and protobuf-deserializes DataAsBytes; it must match them exactly.
    ''' </summary>
    Private Function GetUAndEP() As User_EncryptedPassword

        Dim k As Integer = Seed - 3274
        Dim TempKey As String = k.ToString
        If TempKey.Length < 32 Then
            TempKey &= basekey.Substring(0, 32 - (TempKey.Length))
        End If
        Dim ByteKey As Byte() = System.Text.Encoding.UTF8.GetBytes(TempKey)

        Dim ByteDecyrtedBytes As Byte() = AesOperation.DecryptBytes(ByteKey, DataAsBytes)
        Dim ReturnedObect As User_EncryptedPassword = ProtoBuf.Serializer.Deserialize(Of User_EncryptedPassword)(New MemoryStream(ByteDecyrtedBytes))
        Return ReturnedObect
    End Function


    Friend Property UserName As String
        Get
            If m_UserEP Is Nothing Then
                m_UserEP = GetUAndEP()
            End If
            Return m_UserEP.Username
        End Get
        Set(value As String)
            ' Loads the existing pair first, so the password is kept when only the name changes.
            If m_UserEP Is Nothing AndAlso DataAsBytes IsNot Nothing Then m_UserEP = GetUAndEP()
            If m_UserEP Is Nothing Then
                m_UserEP = New User_EncryptedPassword
            End If
            m_UserEP.Username = value

            Dim UEPStream As New IO.MemoryStream()
            ProtoBuf.Serializer.Serialize(UEPStream, m_UserEP)
            Dim DataBytes As Byte() = UEPStream.ToArray()
            'Encrypt the data
            Dim randomizer As New Random()
            ' Each assignment picks a new Seed and re-encrypts, so DataAsBytes changes on every
            ' set, even for the same value.
            Seed = randomizer.Next(1073736821)
            Dim k As Integer = Seed - 3274
            Dim TempKey As String = k.ToString
            If TempKey.Length < 32 Then
                TempKey &= basekey.Substring(0, 32 - (TempKey.Length))
            End If
            m_bytesKey = System.Text.Encoding.UTF8.GetBytes(TempKey)
            DataAsBytes = AesOperation.EncryptBytes(m_bytesKey, DataBytes)

        End Set
    End Property

    Friend Property EncryptedPassword As String
        Get
            If m_UserEP Is Nothing Then
                m_UserEP = GetUAndEP()
            End If
            Return m_UserEP.EncyprtedPassword
        End Get
        Set(value As String)
            ' Same pattern as UserName: load the existing pair, change one field, then
            ' re-serialize under a fresh Seed.
            If m_UserEP Is Nothing AndAlso DataAsBytes IsNot Nothing Then m_UserEP = GetUAndEP()
            If m_UserEP Is Nothing Then
                m_UserEP = New User_EncryptedPassword
            End If
            m_UserEP.EncyprtedPassword = value

            Dim UEPStream As New IO.MemoryStream()
            ProtoBuf.Serializer.Serialize(UEPStream, m_UserEP)
            Dim DataBytes As Byte() = UEPStream.ToArray()
            'Encrypt the data
            Dim randomizer As New Random()
            Seed = randomizer.Next(1073736821)
            Dim k As Integer = Seed - 3274
            Dim TempKey As String = k.ToString
            If TempKey.Length < 32 Then
                TempKey &= basekey.Substring(0, 32 - (TempKey.Length))
            End If
            m_bytesKey = System.Text.Encoding.UTF8.GetBytes(TempKey)
            DataAsBytes = AesOperation.EncryptBytes(m_bytesKey, DataBytes)
        End Set
    End Property

End Class
