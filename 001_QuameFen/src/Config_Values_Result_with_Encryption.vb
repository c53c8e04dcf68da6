''' <summary>
''' Wraps response bytes that are AES-encrypted under a key built from a random seed, and serializes
''' that seed with the ciphertext as field 4. The byte-array constructor encrypts the bytes, and
''' GetPackedValueFromResponse rebuilds the same key from Seed and decrypts them. The two copies of
''' the key derivation must stay identical. A Nothing input, or the parameterless constructor,
''' leaves the payload unset, so the getter returns Nothing.
''' </summary>
<Serializable(), ProtoBuf.ProtoContract()>
Class Config_Values_Result_with_Encryption
    <ProtoBuf.ProtoMember(1)>
    Friend Property Success As Boolean
    <ProtoBuf.ProtoMember(2)>
    Friend Property ErrorString As String
    <ProtoBuf.ProtoMember(3)>
    Private Property PackedValueFromResponse As Byte()
    <ProtoBuf.ProtoMember(4)>
    Private Property Seed As Int32

    Private basekey As String = "REPLACE_WITH_32_CHAR_BASE_KEY___"
    Private m_bytesKey As Byte()
    Sub New()
    End Sub
    Sub New(tempBytes As Byte())
        If tempBytes Is Nothing Then Exit Sub
        Dim tempRandom As New Random
        Seed = tempRandom.Next(1073736821)
        ' For example, Seed 5000 gives "1726", which is then padded with the first 28 characters
        ' of basekey to reach 32 characters. A Seed below 3274 gives a negative number that keeps
        ' its minus sign in the string.
        Dim StartPoint As Int32 = Seed - 3274
        Dim Startstring = StartPoint.ToString
        If Startstring.Length < 32 Then
            Startstring += (basekey.Substring(0, 32 - Startstring.Length))
        End If
        m_bytesKey = System.Text.Encoding.UTF8.GetBytes(Startstring)
        PackedValueFromResponse = AesOperation.EncryptBytes(m_bytesKey, tempBytes)
    End Sub
    Friend Function GetPackedValueFromResponse() As Byte()
        If PackedValueFromResponse Is Nothing Then Return Nothing
        Dim StartPoint As Int32 = Seed - 3274
        Dim Startstring = StartPoint.ToString
        If Startstring.Length < 32 Then
            Startstring += (basekey.Substring(0, 32 - Startstring.Length))
        End If
        Return AesOperation.DecryptBytes(System.Text.Encoding.UTF8.GetBytes(Startstring), PackedValueFromResponse)
    End Function
End Class
