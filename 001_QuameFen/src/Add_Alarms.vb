' Carries a batch of alarms as a protobuf-net contract, with a version number, a UEP value and one
' array per alarm attribute. Element i of each array describes the same alarm only if sender and
' receiver agree on it, because nothing here checks that the arrays have equal lengths. UserName
' and EncryptedPassword carry no tag, so they are not serialized themselves. They read and write
' through UEP, and their values reach the wire only inside field 2.
Imports ProtoBuf
<ProtoContractAttribute()>
<Serializable()>
Class Add_Alarms

    Private _Version As Int16
    ''' <summary>
    ''' Protobuf tag numbers identify fields on the wire, here and for every member below. Changing
    ''' a number stops data written with the old number from being read into this property.
    ''' </summary>
    <ProtoMemberAttribute(1)>
    Friend Property Version() As Int16
        Get
            Return _Version
        End Get
        Set(ByVal value As Int16)
            _Version = value
        End Set
    End Property

    ''' <summary>
    ''' UEP may stay Nothing. The UserName and EncryptedPassword properties below handle that case
    ''' instead of dereferencing it.
    ''' </summary>
    Private _UEP As U_EP
    <ProtoMemberAttribute(2)>
    Friend Property UEP() As U_EP
        Get
            Return _UEP
        End Get
        Set(ByVal value As U_EP)
            _UEP = value
        End Set
    End Property

    ''' <summary>
    ''' A read returns an empty string while UEP is Nothing. A write at that point creates UEP with
    ''' this name and an empty password. Setting UserName and then EncryptedPassword, or the
    ''' reverse, therefore ends with both values in one UEP.
    ''' </summary>
    Friend Property UserName As String
        Get
            If UEP Is Nothing Then Return "" Else Return UEP.UserName
        End Get
        Set(ByVal value As String)
            If UEP Is Nothing Then UEP = New U_EP(value, "") Else UEP.UserName = value
        End Set
    End Property

    ''' <summary>
    ''' This mirrors UserName: when there is no UEP yet, the write creates one with an empty user
    ''' name.
    ''' </summary>
    Friend Property EncryptedPassword As String
        Get
            If UEP Is Nothing Then Return "" Else Return UEP.EncryptedPassword
        End Get
        Set(ByVal value As String)
            If UEP Is Nothing Then UEP = New U_EP("", value) Else UEP.EncryptedPassword = value
        End Set
    End Property

    ''' <summary>
    ''' This and the other array members are repeated fields. An array with no elements puts nothing
    ''' on the wire, so a receiver cannot tell it apart from Nothing.
    ''' </summary>
    Private _AlarmIDs As String()
    <ProtoMemberAttribute(3)>
    Friend Property AlarmIDs() As String()
        Get
            Return _AlarmIDs
        End Get
        Set(ByVal value As String())
            _AlarmIDs = value
        End Set
    End Property

    Private _AlarmTypes As String()
    <ProtoMemberAttribute(4)>
    Friend Property AlarmTypes() As String()
        Get
            Return _AlarmTypes
        End Get
        Set(ByVal value As String())
            _AlarmTypes = value
        End Set
    End Property

    Private _AlarmGroups As String()
    <ProtoMemberAttribute(5)>
    Friend Property AlarmGroups() As String()
        Get
            Return _AlarmGroups
        End Get
        Set(ByVal value As String())
            _AlarmGroups = value
        End Set
    End Property

    Private _AlarmPriorities As Int32()
    <ProtoMemberAttribute(6)>
    Friend Property AlarmPriorities() As Int32()
        Get
            Return _AlarmPriorities
        End Get
        Set(ByVal value As Int32())
            _AlarmPriorities = value
        End Set
    End Property

    Private _AlarmText As String()
    <ProtoMemberAttribute(7)>
    Friend Property AlarmText() As String()
        Get
            Return _AlarmText
        End Get
        Set(ByVal value As String())
            _AlarmText = value
        End Set
    End Property

    Private _AlarmActive As Boolean()
    <ProtoMemberAttribute(8)>
    Friend Property AlarmActive() As Boolean()
        Get
            Return _AlarmActive
        End Get
        Set(ByVal value As Boolean())
            _AlarmActive = value
        End Set
    End Property

    Private _AlarmValues As Double()
    <ProtoMemberAttribute(9)>
    Friend Property AlarmValues() As Double()
        Get
            Return _AlarmValues
        End Get
        Set(ByVal value As Double())
            _AlarmValues = value
        End Set
    End Property

    Private _AlarmTimestamps As Date()
    <ProtoMemberAttribute(10)>
    Friend Property AlarmTimestamps() As Date()
        Get
            Return _AlarmTimestamps
        End Get
        Set(ByVal value As Date())
            _AlarmTimestamps = value
        End Set
    End Property

    Private _AlarmTimeDelays As Int32()
    <ProtoMemberAttribute(11)>
    Friend Property AlarmTimeDelays() As Int32()
        Get
            Return _AlarmTimeDelays
        End Get
        Set(ByVal value As Int32())
            _AlarmTimeDelays = value
        End Set
    End Property

    Private _AckDirectly As Boolean()
    <ProtoMemberAttribute(12)>
    Friend Property AckDirectly() As Boolean()
        Get
            Return _AckDirectly
        End Get
        Set(ByVal value As Boolean())
            _AckDirectly = value
        End Set
    End Property

    Private _ForceNewAlarm As Boolean()
    <ProtoMemberAttribute(13)>
    Friend Property ForceNewAlarm() As Boolean()
        Get
            Return _ForceNewAlarm
        End Get
        Set(ByVal value As Boolean())
            _ForceNewAlarm = value
        End Set
    End Property

End Class
