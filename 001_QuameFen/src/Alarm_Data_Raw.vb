' Holds one alarm as a protobuf-net contract of 23 tagged properties, each backed by a plain field
' with no checks. It overlaps Alarm_Data but uses its own tag order and a different set of
' members. It adds LastUserForComment and three Tag strings, and it lacks the Included and OK
' flags, so it has no way to mark a cleared or acked value as absent. Get_All_Alarms_Response
' carries these records in its Alarms array.
Imports ProtoBuf

<ProtoContractAttribute()>
<Serializable()>
Class Alarm_Data_Raw

    ''' <summary>
    ''' String members stay Nothing until set. Unlike UserName in Add_Alarms, no getter here turns
    ''' Nothing into an empty string.
    ''' </summary>
    Private _AlarmID As String
    <ProtoMemberAttribute(1)>
    Friend Property AlarmID() As String
        Get
            Return _AlarmID
        End Get
        Set(ByVal value As String)
            _AlarmID = value
        End Set
    End Property

    Private _AlarmType As String
    <ProtoMemberAttribute(2)>
    Friend Property AlarmType() As String
        Get
            Return _AlarmType
        End Get
        Set(ByVal value As String)
            _AlarmType = value
        End Set
    End Property

    Private _Group As String
    <ProtoMemberAttribute(3)>
    Friend Property Group() As String
        Get
            Return _Group
        End Get
        Set(ByVal value As String)
            _Group = value
        End Set
    End Property

    ''' <summary>
    ''' Priority is an Int32 with no range check, so any value, including a negative one,
    ''' round-trips unchanged.
    ''' </summary>
    Private _Priority As Int32
    <ProtoMemberAttribute(4)>
    Friend Property Priority() As Int32
        Get
            Return _Priority
        End Get
        Set(ByVal value As Int32)
            _Priority = value
        End Set
    End Property

    Private _Text As String
    <ProtoMemberAttribute(5)>
    Friend Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            _Text = value
        End Set
    End Property

    ''' <summary>
    ''' Booleans default to False. An alarm deserialized without this field reads as inactive, and
    ''' likewise as unacknowledged without Acked.
    ''' </summary>
    Private _Active As Boolean
    <ProtoMemberAttribute(6)>
    Friend Property Active() As Boolean
        Get
            Return _Active
        End Get
        Set(ByVal value As Boolean)
            _Active = value
        End Set
    End Property

    Private _Acked As Boolean
    <ProtoMemberAttribute(7)>
    Friend Property Acked() As Boolean
        Get
            Return _Acked
        End Get
        Set(ByVal value As Boolean)
            _Acked = value
        End Set
    End Property

    ''' <summary>
    ''' This is tag 8 here, while Alarm_Data uses 8 for TimeDelay and 18 for AlarmLimit. Bytes
    ''' written for one type therefore land in the wrong fields of the other.
    ''' </summary>
    Private _AlarmLimit As Double
    <ProtoMemberAttribute(8)>
    Friend Property AlarmLimit() As Double
        Get
            Return _AlarmLimit
        End Get
        Set(ByVal value As Double)
            _AlarmLimit = value
        End Set
    End Property

    Private _AlarmValue As Double
    <ProtoMemberAttribute(9)>
    Friend Property AlarmValue() As Double
        Get
            Return _AlarmValue
        End Get
        Set(ByVal value As Double)
            _AlarmValue = value
        End Set
    End Property

    ''' <summary>
    ''' There is no Included flag, so a ClearedValue of 0 cannot be told apart from one that was
    ''' never set.
    ''' </summary>
    Private _ClearedValue As Double
    <ProtoMemberAttribute(10)>
    Friend Property ClearedValue() As Double
        Get
            Return _ClearedValue
        End Get
        Set(ByVal value As Double)
            _ClearedValue = value
        End Set
    End Property

    ''' <summary>
    ''' All three Date fields hold Date.MinValue (1 January 0001, 00:00) until assigned, and nothing
    ''' here marks that value as absent.
    ''' </summary>
    Private _AlarmDateTime As Date
    <ProtoMemberAttribute(11)>
    Friend Property AlarmDateTime() As Date
        Get
            Return _AlarmDateTime
        End Get
        Set(ByVal value As Date)
            _AlarmDateTime = value
        End Set
    End Property

    Private _ClearedDateTime As Date
    <ProtoMemberAttribute(12)>
    Friend Property ClearedDateTime() As Date
        Get
            Return _ClearedDateTime
        End Get
        Set(ByVal value As Date)
            _ClearedDateTime = value
        End Set
    End Property

    Private _AckedDateTime As Date
    <ProtoMemberAttribute(13)>
    Friend Property AckedDateTime() As Date
        Get
            Return _AckedDateTime
        End Get
        Set(ByVal value As Date)
            _AckedDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' AckedUser is a separate field from LastUserForComment, and writing one never changes the
    ''' other.
    ''' </summary>
    Private _AckedUser As String
    <ProtoMemberAttribute(14)>
    Friend Property AckedUser() As String
        Get
            Return _AckedUser
        End Get
        Set(ByVal value As String)
            _AckedUser = value
        End Set
    End Property

    ''' <summary>
    ''' TimeDelay and TimeOffset are plain Int32 values with no unit fixed by this class. Both
    ''' default to 0.
    ''' </summary>
    Private _TimeDelay As Int32
    <ProtoMemberAttribute(15)>
    Friend Property TimeDelay() As Int32
        Get
            Return _TimeDelay
        End Get
        Set(ByVal value As Int32)
            _TimeDelay = value
        End Set
    End Property

    Private _TimeOffset As Int32
    <ProtoMemberAttribute(16)>
    Friend Property TimeOffset() As Int32
        Get
            Return _TimeOffset
        End Get
        Set(ByVal value As Int32)
            _TimeOffset = value
        End Set
    End Property

    Private _Units As String
    <ProtoMemberAttribute(17)>
    Friend Property Units() As String
        Get
            Return _Units
        End Get
        Set(ByVal value As String)
            _Units = value
        End Set
    End Property

    ''' <summary>
    ''' Document and Comment are free strings, and this class imposes no length limit on them.
    ''' </summary>
    Private _Document As String
    <ProtoMemberAttribute(18)>
    Friend Property Document() As String
        Get
            Return _Document
        End Get
        Set(ByVal value As String)
            _Document = value
        End Set
    End Property

    Private _Comment As String
    <ProtoMemberAttribute(19)>
    Friend Property Comment() As String
        Get
            Return _Comment
        End Get
        Set(ByVal value As String)
            _Comment = value
        End Set
    End Property

    Private _LastUserForComment As String
    <ProtoMemberAttribute(20)>
    Friend Property LastUserForComment() As String
        Get
            Return _LastUserForComment
        End Get
        Set(ByVal value As String)
            _LastUserForComment = value
        End Set
    End Property

    ''' <summary>
    ''' TagName, TagReference and TagParameter are independent strings, and nothing here requires
    ''' them to be set together.
    ''' </summary>
    Private _TagName As String
    <ProtoMemberAttribute(21)>
    Friend Property TagName() As String
        Get
            Return _TagName
        End Get
        Set(ByVal value As String)
            _TagName = value
        End Set
    End Property

    Private _TagReference As String
    <ProtoMemberAttribute(22)>
    Friend Property TagReference() As String
        Get
            Return _TagReference
        End Get
        Set(ByVal value As String)
            _TagReference = value
        End Set
    End Property

    Private _TagParameter As String
    <ProtoMemberAttribute(23)>
    Friend Property TagParameter() As String
        Get
            Return _TagParameter
        End Get
        Set(ByVal value As String)
            _TagParameter = value
        End Set
    End Property

End Class
