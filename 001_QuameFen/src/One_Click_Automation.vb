' Holds the settings for one automation request as a protobuf-net contract, with fields 1 through
' 31 written under their tag numbers. Credentials sit in the nested UEP object. The UserName and
' EncryptedPassword properties below carry no ProtoMember attribute, so they are not serialized;
' they read and write through UEP instead.
Imports ProtoBuf

<Serializable(), ProtoContract()>
Class One_Click_Automation

  ''' <summary>
  ''' Tag numbers identify each field on the wire, so renumbering or reusing one breaks reading
  ''' messages written with the old numbers.
  ''' </summary>
  <ProtoMember(1)>
  Friend Property Version As Short

  <ProtoMember(2)>
  Friend Property UEP As U_EP

  <ProtoMember(3)>
  Friend Property AutomationType As String

  <ProtoMember(4)>
  Friend Property GroupToAddTo As String

  <ProtoMember(5)>
  Friend Property NodeName As String

  <ProtoMember(6)>
  Friend Property ServeName As String

  <ProtoMember(7)>
  Friend Property ReferencePath As String

  <ProtoMember(8)>
  Friend Property DataType As String

  <ProtoMember(9)>
  Friend Property GetDataType As Boolean

  <ProtoMember(10)>
  Friend Property UpdateRate As Double

  <ProtoMember(11)>
  Friend Property GetUpdateRate As Boolean

  <ProtoMember(12)>
  Friend Property Description As String

  <ProtoMember(13)>
  Friend Property GetDescription As Boolean

  <ProtoMember(14)>
  Friend Property Units As String

  <ProtoMember(15)>
  Friend Property GetUnits As Boolean

  <ProtoMember(16)>
  Friend Property TrendPoint As Boolean

  <ProtoMember(17)>
  Friend Property HighRange As Double

  <ProtoMember(18)>
  Friend Property LowRange As Double

  <ProtoMember(19)>
  Friend Property IsReadOnly As Boolean


  <ProtoMember(20)>
  Friend Property Gain As Double

  <ProtoMember(21)>
  Friend Property Offset As Double

  <ProtoMember(22)>
  Friend Property OPCUAServerName As String

  <ProtoMember(23)>
  Friend Property UseOPCUASecurity As Boolean

  <ProtoMember(24)>
  Friend Property DomainNameSecurityOverride As String

  <ProtoMember(25)>
  Friend Property BaseNodeID As String

  <ProtoMember(26)>
  Friend Property UseUsername As Boolean

  <ProtoMember(27)>
  Friend Property OPCUAUsername As String

  <ProtoMember(28)>
  Friend Property OPCUAPassword As String

  <ProtoMember(29)>
  Friend Property DriverInterface As String

  <ProtoMember(30)>
  Friend Property EndPoint As String

  <ProtoMember(31)>
  Friend Property AllowInvalidCertificate As Boolean

#Region "Not Serialized"

  ''' <summary>
  ''' Gets or sets the username.
  ''' </summary>
  ''' <value>
  ''' The username.
  ''' </value>
  Friend Property UserName As String
    Get
      ' Returns an empty string instead of Nothing when no credentials object exists yet.
      If UEP Is Nothing Then
        Return ""
      Else
        Return UEP.UserName
      End If
    End Get
    Set(value As String)
      ' The first assignment creates UEP from the name and an empty string, so a later
      ' EncryptedPassword assignment updates that same object instead of replacing it.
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
      ' Like UserName, this yields an empty string when UEP is Nothing, so callers never receive
      ' Nothing from this wrapper.
      If UEP Is Nothing Then
        Return ""
      Else
        Return UEP.EncryptedPassword
      End If
    End Get
    Set(ByVal value As String)
      ' With no UEP yet, this creates one from an empty string and the value, so a later UserName
      ' assignment edits this object.
      If UEP Is Nothing Then
        UEP = New U_EP("", value)
      Else
        UEP.EncryptedPassword = value
      End If
    End Set
  End Property

#End Region
End Class
