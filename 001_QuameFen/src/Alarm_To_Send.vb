' Defines the protobuf-net message for a single alarm record: identity and classification strings,
' a value and state, timing fields, eight spare integers, tag details, a limit, a document, a
' comment and a second date with its flag. The class has no logic; each property only reads or
' writes its private backing field, and ProtoMember numbers 1 through 30 fix the wire layout. Many
' members share names with Alarm_Log_Data but carry different tags, so the two can only be
' converted by copying properties, not by reading one type's bytes as the other.
Imports ProtoBuf
<Serializable>
<ProtoContract>
Friend Class Alarm_To_Send

    Private _Version As Short
    <ProtoMember(1)>
    Friend Property Version() As Short
        Get
            Return _Version
        End Get
        Set(ByVal value As Short)
            _Version = value
        End Set
    End Property

    Private _AlarmID As String
    ''' <summary>
    ''' AlarmID is tag 2 here but tag 1 in Alarm_Log_Data; reading these bytes as Alarm_Log_Data
    ''' would, for instance, meet Priority's varint at tag 5 where Alarm_Log_Data expects the Text
    ''' string.
    ''' </summary>
    <ProtoMember(2)>
    Friend Property AlarmID() As String
        Get
            Return _AlarmID
        End Get
        Set(ByVal value As String)
            _AlarmID = value
        End Set
    End Property


    Private _AlarmType As String
    <ProtoMember(3)>
    Friend Property AlarmType() As String
        Get
            Return _AlarmType
        End Get
        Set(ByVal value As String)
            _AlarmType = value
        End Set
    End Property

    Private _Group As String
    <ProtoMember(4)>
    Friend Property Group() As String
        Get
            Return _Group
        End Get
        Set(ByVal value As String)
            _Group = value
        End Set
    End Property

    Private _Priority As Integer
    ''' <summary>
    ''' Any Integer is accepted, but under the default varint encoding 0 to 127 take one byte while
    ''' every negative priority takes ten.
    ''' </summary>
    <ProtoMember(5)>
    Friend Property Priority() As Integer
        Get
            Return _Priority
        End Get
        Set(ByVal value As Integer)
            _Priority = value
        End Set
    End Property

    Private _Text As String
    <ProtoMember(6)>
    Friend Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            _Text = value
        End Set
    End Property

    Private _Units As String
    <ProtoMember(7)>
    Friend Property Units() As String
        Get
            Return _Units
        End Get
        Set(ByVal value As String)
            _Units = value
        End Set
    End Property

    Private _Active As Boolean
    <ProtoMember(8)>
    Friend Property Active() As Boolean
        Get
            Return _Active
        End Get
        Set(ByVal value As Boolean)
            _Active = value
        End Set
    End Property

    Private _Value As Double
    ''' <summary>
    ''' Tags 9 and 10 hold a Double and a Date in both this type and Alarm_Log_Data, one of the few
    ''' spots where the two layouts line up.
    ''' </summary>
    <ProtoMember(9)>
    Friend Property Value() As Double
        Get
            Return _Value
        End Get
        Set(ByVal value As Double)
            _Value = value
        End Set
    End Property

    ''' <summary>
    ''' Declared As Date while _GetAlarmDateTime below is declared As DateTime; both are
    ''' System.DateTime, so they serialize identically.
    ''' </summary>
    Private _GetDateTime As Date
    <ProtoMember(10)>
    Friend Property GetDateTime() As Date
        Get
            Return _GetDateTime
        End Get
        Set(ByVal value As Date)
            _GetDateTime = value
        End Set
    End Property

    Private _TimeDelay As Integer
    <ProtoMember(11)>
    Friend Property TimeDelay() As Integer
        Get
            Return _TimeDelay
        End Get
        Set(ByVal value As Integer)
            _TimeDelay = value
        End Set
    End Property

    ''' <summary>
    ''' AckDirectly and ForceNewAlarm default to False, which protobuf-net leaves out of the output,
    ''' so a sender that never sets them produces the same bytes as one that sets them to False.
    ''' </summary>
    Private _AckDirectly As Boolean
    <ProtoMember(12)>
    Friend Property AckDirectly() As Boolean
        Get
            Return _AckDirectly
        End Get
        Set(ByVal value As Boolean)
            _AckDirectly = value
        End Set
    End Property

    Private _ForceNewAlarm As Boolean
    <ProtoMember(13)>
    Friend Property ForceNewAlarm() As Boolean
        Get
            Return _ForceNewAlarm
        End Get
        Set(ByVal value As Boolean)
            _ForceNewAlarm = value
        End Set
    End Property

    Private _AdditionalAlarmLogDataInteger01 As Integer
    ''' <summary>
    ''' Tags 14 to 21 here; read as Alarm_Log_Data, AdditionalAlarmLogDataInteger01 at tag 14 would
    ''' land on AckedDateIncluded instead.
    ''' </summary>
    <ProtoMember(14)>
    Friend Property AdditionalAlarmLogDataInteger01() As Integer
        Get
            Return _AdditionalAlarmLogDataInteger01
        End Get
        Set(ByVal value As Integer)
            _AdditionalAlarmLogDataInteger01 = value
        End Set
    End Property

    Private _AdditionalAlarmLogDataInteger02 As Integer
    <ProtoMember(15)>
    Friend Property AdditionalAlarmLogDataInteger02() As Integer
        Get
            Return _AdditionalAlarmLogDataInteger02
        End Get
        Set(ByVal value As Integer)
            _AdditionalAlarmLogDataInteger02 = value
        End Set
    End Property

    Private _AdditionalAlarmLogDataInteger03 As Integer
    <ProtoMember(16)>
    Friend Property AdditionalAlarmLogDataInteger03() As Integer
        Get
            Return _AdditionalAlarmLogDataInteger03
        End Get
        Set(ByVal value As Integer)
            _AdditionalAlarmLogDataInteger03 = value
        End Set
    End Property

    Private _AdditionalAlarmLogDataInteger04 As Integer
    <ProtoMember(17)>
    Friend Property AdditionalAlarmLogDataInteger04() As Integer
        Get
            Return _AdditionalAlarmLogDataInteger04
        End Get
        Set(ByVal value As Integer)
            _AdditionalAlarmLogDataInteger04 = value
        End Set
    End Property

    Private _AdditionalAlarmLogDataInteger05 As Integer
    <ProtoMember(18)>
    Friend Property AdditionalAlarmLogDataInteger05() As Integer
        Get
            Return _AdditionalAlarmLogDataInteger05
        End Get
        Set(ByVal value As Integer)
            _AdditionalAlarmLogDataInteger05 = value
        End Set
    End Property

    Private _AdditionalAlarmLogDataInteger06 As Integer
    <ProtoMember(19)>
    Friend Property AdditionalAlarmLogDataInteger06() As Integer
        Get
            Return _AdditionalAlarmLogDataInteger06
        End Get
        Set(ByVal value As Integer)
            _AdditionalAlarmLogDataInteger06 = value
        End Set
    End Property

    Private _AdditionalAlarmLogDataInteger07 As Integer
    <ProtoMember(20)>
    Friend Property AdditionalAlarmLogDataInteger07() As Integer
        Get
            Return _AdditionalAlarmLogDataInteger07
        End Get
        Set(ByVal value As Integer)
            _AdditionalAlarmLogDataInteger07 = value
        End Set
    End Property

    Private _AdditionalAlarmLogDataInteger08 As Integer
    <ProtoMember(21)>
    Friend Property AdditionalAlarmLogDataInteger08() As Integer
        Get
            Return _AdditionalAlarmLogDataInteger08
        End Get
        Set(ByVal value As Integer)
            _AdditionalAlarmLogDataInteger08 = value
        End Set
    End Property

    Private _TagName As String
    ''' <summary>
    ''' Tags 16 and above take two-byte keys, so every member from AdditionalAlarmLogDataInteger03
    ''' onward costs one extra byte when written.
    ''' </summary>
    <ProtoMember(22)>
    Friend Property TagName() As String
        Get
            Return _TagName
        End Get
        Set(ByVal value As String)
            _TagName = value
        End Set
    End Property

    Private _TagReference As String
    <ProtoMember(23)>
    Friend Property TagReference() As String
        Get
            Return _TagReference
        End Get
        Set(ByVal value As String)
            _TagReference = value
        End Set
    End Property

    Private _TagParameter As String
    <ProtoMember(24)>
    Friend Property TagParameter() As String
        Get
            Return _TagParameter
        End Get
        Set(ByVal value As String)
            _TagParameter = value
        End Set
    End Property

    Private _TimeStampOffsetHours As Integer
    ''' <summary>
    ''' A plain Integer with no range check: -5 and 5 are both accepted, the negative one taking ten
    ''' bytes on the wire.
    ''' </summary>
    <ProtoMember(25)>
    Friend Property TimeStampOffsetHours() As Integer
        Get
            Return _TimeStampOffsetHours
        End Get
        Set(ByVal value As Integer)
            _TimeStampOffsetHours = value
        End Set
    End Property

    Private _AlarmLimit As Double
    <ProtoMember(26)>
    Friend Property AlarmLimit() As Double
        Get
            Return _AlarmLimit
        End Get
        Set(ByVal value As Double)
            _AlarmLimit = value
        End Set
    End Property

    Private _Document As String
    <ProtoMember(27)>
    Friend Property Document() As String
        Get
            Return _Document
        End Get
        Set(ByVal value As String)
            _Document = value
        End Set
    End Property

    Private _Comment As String
    <ProtoMember(28)>
    Friend Property Comment() As String
        Get
            Return _Comment
        End Get
        Set(ByVal value As String)
            _Comment = value
        End Set
    End Property

    Private _ForceAlarmDateTime As Boolean
    ''' <summary>
    ''' ForceAlarmDateTime and GetAlarmDateTime are independent members; nothing in this class sets
    ''' one from the other or checks that they agree.
    ''' </summary>
    <ProtoMember(29)>
    Friend Property ForceAlarmDateTime() As Boolean
        Get
            Return _ForceAlarmDateTime
        End Get
        Set(ByVal value As Boolean)
            _ForceAlarmDateTime = value
        End Set
    End Property

    Private _GetAlarmDateTime As DateTime
    ''' <summary>
    ''' Tags 1 to 30 are all in use, so a new member must take 31 or higher.
    ''' </summary>
    <ProtoMember(30)>
    Friend Property GetAlarmDateTime() As Date
        Get
            Return _GetAlarmDateTime
        End Get
        Set(ByVal value As Date)
            _GetAlarmDateTime = value
        End Set
    End Property
End Class
