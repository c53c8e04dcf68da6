''' <summary>
''' Holds a user name and an encrypted password. The constructor stores the user as given and
''' encrypts the password with ClassSecEncrypt only when it is non-empty; otherwise
''' PasswordEncrypted stays empty.
''' </summary>
Public Class ClassUserAndPassword
    Friend Property User As String
    Friend Property PasswordEncrypted As String
    Friend Sub New(NewUser As String, NewPassword As String)
        User = ""
        PasswordEncrypted = ""
        User = NewUser
        If NewPassword <> "" Then
            Dim tmpSecurity As New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
            Dim tmpEncrypted As String = tmpSecurity.EncryptData(NewPassword)
            PasswordEncrypted = tmpEncrypted
        End If
    End Sub
End Class
