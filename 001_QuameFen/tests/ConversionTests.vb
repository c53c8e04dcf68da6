Imports System.Security.Cryptography
Imports System.Text

''' <summary>The program's encryption and conversion classes, and their agreement with the library's copies.</summary>
Public Class ConversionTests

    Public Sub New()
        MonoPresentationFramework.Ensure()
    End Sub

    <Fact>
    Public Sub SecEncryptDecryptsWhatItEncrypted()
        Dim crypt As New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
        Dim encrypted As String = crypt.EncryptData("pässwörd 1")
        Assert.NotEqual("pässwörd 1", encrypted)
        Assert.Equal("pässwörd 1", crypt.DecryptData(encrypted))
        ' The engine compares the stored and the sent encrypted password: the library (and the engine) must encrypt alike.
        Assert.Equal(New Global.BeldaTo.ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER").EncryptData("pässwörd 1"), encrypted)
    End Sub

    <Fact>
    Public Sub StoredLogInDecryptsOnThePageConnect()
        ' ModuleNetworkConnect.LogIn stores the log-in as this; the page connect (PropertyForm.ServiceConnect.xaml.vb) decrypts it.
        Dim stored As New ClassUserAndPassword("tester", "pässwörd 1")
        Assert.Equal("pässwörd 1", New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER").DecryptData(stored.PasswordEncrypted))
    End Sub

    <Fact>
    Public Sub ByteConvertGivesBackTheArguments()
        Dim bytes As Byte() = ClassByteConvert.ToByte(1, "SecureCSVImportDriverInterfaces", New Object() {1, "user", "pw", New String() {"a,b"}})
        Dim back As Object() = ClassByteConvert.FromByte(bytes)
        Assert.Equal(3, back.Length)
        Assert.Equal(1, back(0))
        Assert.Equal("SecureCSVImportDriverInterfaces", back(1))
        Assert.Equal(New String() {"a,b"}, CType(back(2), Object())(3))
        ' Callers read Nothing as a failed call.
        Assert.Null(ClassByteConvert.FromByte(New Byte() {1, 2, 3}))
    End Sub

    <Fact>
    Public Sub ByteConvertReportsArgumentsItCannotSerialize()
        ' A request holding a value that cannot be serialized fails, rather than going out without it.
        Assert.ThrowsAny(Of Runtime.Serialization.SerializationException)(Function() ClassByteConvert.ToByte(1, "SetProperties", New Object() {New ClassAlarmGroup("Group1")}))
    End Sub

    <Fact>
    Public Sub ConfigPackAgreesWithTheLibrary()
        Dim data As Byte() = Encoding.UTF8.GetBytes("tag csv line, long enough for two AES blocks")
        Dim key As String = ABFunctions.ComputeABAsString("tester", "encrypted")
        For Each instance In {"", Guid.NewGuid().ToString()}
            Assert.Equal(data, Global.BeldaTo.ABFunctions.ConfigUnPack(key, instance, ABFunctions.ConfigPack(key, instance, data)))
            Assert.Equal(data, ABFunctions.ConfigUnPack(key, instance, Global.BeldaTo.ABFunctions.ConfigPack(key, instance, data)))
            Assert.Equal(data, ABFunctions.ConfigUnPack("", instance, Global.BeldaTo.ABFunctions.ConfigPack("", instance, data)))
        Next
        ' Packed under another user's key the data does not come out.
        Dim other As Byte() = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString("other", "encrypted"), "id", data)
        Assert.ThrowsAny(Of CryptographicException)(Function() ABFunctions.ConfigUnPack(key, "id", other))
    End Sub

    <Fact>
    Public Sub ReadBackUEPKeepsTheOtherValueWhenOneIsSet()
        ' Request classes read a U_EP from bytes and then set its user name or password.
        Dim bytes As New IO.MemoryStream()
        ProtoBuf.Serializer.Serialize(bytes, New U_EP("tester", "encrypted"))
        Dim userSet As U_EP = ProtoBuf.Serializer.Deserialize(Of U_EP)(New IO.MemoryStream(bytes.ToArray()))
        userSet.UserName = "other"
        Dim passwordSet As U_EP = ProtoBuf.Serializer.Deserialize(Of U_EP)(New IO.MemoryStream(bytes.ToArray()))
        passwordSet.EncryptedPassword = "changed"
        Dim again As New IO.MemoryStream()
        ProtoBuf.Serializer.Serialize(again, userSet)
        userSet = ProtoBuf.Serializer.Deserialize(Of U_EP)(New IO.MemoryStream(again.ToArray()))
        Assert.Equal("other", userSet.UserName)
        Assert.Equal("encrypted", userSet.EncryptedPassword)
        Assert.Equal("tester", passwordSet.UserName)
        Assert.Equal("changed", passwordSet.EncryptedPassword)
    End Sub
End Class
