Imports System.Security.Cryptography
Imports System.IO
Imports System.Text

Friend Class AesOperation

#Region "1. Main Function(s) That START Encrypt/Decrypt Of Bytes In Memory Using Provided AB."
    Friend Shared Function EncryptBytes(ByVal keybytes() As Byte, ByVal valbytes() As Byte) As Byte()
        '===== Encrypt ValBytes Based On Input KeyBytes =====
        Dim IV(15) As Byte
        Using aesalg As Aes = Aes.Create()
            aesalg.Key = keybytes
            aesalg.IV = IV
            Dim encryptor As ICryptoTransform = aesalg.CreateEncryptor(aesalg.Key, aesalg.IV)
            Using msEncrypt As New MemoryStream()
                Using csEncrypt As New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
                    csEncrypt.Write(valbytes, 0, valbytes.Length)
                    csEncrypt.FlushFinalBlock()
                    Return msEncrypt.ToArray()
                End Using 'CryptoStream
            End Using 'MemoryStream
        End Using 'Aes
    End Function 'EncryptBytes

    Friend Shared Function DecryptBytes(ByVal keybytes() As Byte, ByVal valbytes() As Byte) As Byte()
        '===== Decrypt ByteValue Based On Input KeyBytes =====
        Dim IV(15) As Byte
        Using aesalg As Aes = Aes.Create()
            aesalg.Key = keybytes
            aesalg.IV = IV
            Dim decryptor As ICryptoTransform = aesalg.CreateDecryptor(aesalg.Key, aesalg.IV)
            Using msDecrypt As New MemoryStream()
                Using csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Write)
                    csDecrypt.Write(valbytes, 0, valbytes.Length)
                    csDecrypt.FlushFinalBlock()
                    Return msDecrypt.ToArray()
                End Using 'CryptoStream
            End Using 'MemoryStream
        End Using 'Aes
    End Function 'DecryptBytes
#End Region

End Class 'AesOperation

Friend Class ABFunctions

#Region "A. Functions That To Work With ABFunctions"
    Friend Shared Function ComputeAB(ByVal A As String, ByVal B As String) As Byte()
        'Provides To The User The Ability To Compute An AB If Needed.
        Using sha256Hash As SHA256 = SHA256.Create()
            Dim B_plus_PTK As Byte()
            B_plus_PTK = sha256Hash.ComputeHash(Encoding.Unicode.GetBytes(A & "_|_" & B))
            Return B_plus_PTK
        End Using
    End Function

    Friend Shared Function ComputeABAsString(ByVal A As String, ByVal B As String) As String
        Return Encoding.Unicode.GetString(ComputeAB(A, B))
    End Function

    Friend Shared Function ConfigPack(ByVal B As String, ByVal InstanceID As String, ByVal dataBytes As Byte()) As Byte()
        'Packs Sensitive Data Into Byte Array Before Saving To Config File.
        If B = "" Then B = ABFunctions.ComputeABAsString("", "")
        If InstanceID = "" Then InstanceID = ABFunctions.ComputeABAsString("", "")
        Return AesOperation.EncryptBytes(ABFunctions.ComputeAB(B, InstanceID), dataBytes) '(Key, Value)
    End Function

    Friend Shared Function ConfigUnPack(ByVal B As String, ByVal InstanceID As String, ByVal dataBytes As Byte()) As Byte()
        'UnPacks Sensitive Data From Byte Array After Reading From Config File.
        If B = "" Then B = ABFunctions.ComputeABAsString("", "")
        If InstanceID = "" Then InstanceID = ABFunctions.ComputeABAsString("", "")
        Return AesOperation.DecryptBytes(ABFunctions.ComputeAB(B, InstanceID), dataBytes) '(Key, Value)
    End Function

#End Region 'A. Functions That To Work With ABFunctions

End Class 'ABFunctions
