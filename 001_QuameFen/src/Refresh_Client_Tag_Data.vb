' Protobuf request carrying tag names for one instance, with a watchdog rate, a refresh-all flag
' and a client version, in fields 1 to 7. Credentials travel in the serialized UEP object.
' UserName and EncryptedPassword are unserialized wrappers that return an empty string when UEP is
' Nothing and create it on first assignment.
Imports ProtoBuf

<Serializable(), ProtoContract()>
Class Refresh_Client_Tag_Data

  <ProtoMember(1)>
  Friend Property Version As Short

  <ProtoMember(2)>
  Friend Property UEP As U_EP

  <ProtoMember(3)>
  Friend Property InstanceGUID As String

  <ProtoMember(4)>
  Friend Property Tags As String()

  <ProtoMember(5)>
  Friend Property WatchDogRate As Integer

  <ProtoMember(6)>
  Friend Property RefreshAll As Boolean

  <ProtoMember(7)>
  Friend Property ClientVersion As Short

#Region "Not Serialized"

  ''' <summary>
  ''' Gets or sets the username.
  ''' </summary>
  ''' <value>
  ''' The username.
  ''' </value>
  Friend Property UserName As String
    Get
      If UEP Is Nothing Then
        Return ""
      Else
        Return UEP.UserName
      End If
    End Get
    Set(value As String)
      ' Creating UEP here means a later EncryptedPassword assignment updates this object instead
      ' of building a new one.
      If UEP Is Nothing Then
        UEP = New U_EP(value, "")
      Else
        UEP.UserName = value
      End If
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets the encrypted password.
  ''' </summary>
  ''' <value>
  ''' The encrypted password.
  ''' </value>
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

#End Region

End Class
