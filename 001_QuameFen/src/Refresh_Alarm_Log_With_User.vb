Imports ProtoBuf

''' <summary>
''' Field numbers 1 to 4 are the wire contract; the credential accessors below only wrap UEP.
''' </summary>
<Serializable(), ProtoContract()>
Class Refresh_Alarm_Log_With_User

  <ProtoMember(1)>
  Friend Property Version As Short

  <ProtoMember(2)>
  Friend Property UEP As U_EP

  <ProtoMember(3)>
  Friend Property InstanceGUID As String

  <ProtoMember(4)>
  Friend Property LoggingGroup As String

#Region "Not Serialized"

  ''' <summary>
  ''' Gets or sets the username.
  ''' </summary>
  ''' <value>
  ''' The username.
  ''' </value>
  Friend Property UserName As String
    Get
      ' A missing UEP reads as an empty string.
      If UEP Is Nothing Then
        Return ""
      Else
        Return UEP.UserName
      End If
    End Get
    Set(value As String)
      ' Assigning any value, empty included, creates UEP, so credentials are sent from then on.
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
