' Defines two protobuf-net message types for alarm log records. Alarm_Log_Packet carries a
' version, two strings, an integer type code and an array of Alarm_Log_Data entries, and each
' Alarm_Log_Data holds one alarm's values, timestamps, acknowledgement details and eight spare
' integers. Serializing a packet writes each entry as a nested length-delimited message under tag
' 5. Neither type has logic beyond its accessors: the ProtoMember numbers fix the wire layout,
' while the private backing fields are what the Serializable attribute exposes to field-based
' serializers.
Imports ProtoBuf

<Serializable>
<ProtoContract>
Friend Class Alarm_Log_Packet

    Private _Version As Short
    ''' <summary>
    ''' Tag numbers, not property names, identify each value on the wire: renaming a property keeps
    ''' old payloads readable, but renumbering or reusing a tag makes them decode into the wrong
    ''' member.
    ''' </summary>
    <ProtoMember(1)>
    Friend Property Version() As Short
        Get
            Return _Version
        End Get
        Set(ByVal value As Short)
            _Version = value
        End Set
    End Property

    ''' <summary>
    ''' Strings travel as length-delimited UTF-8; a Nothing value is not written and reads back as
    ''' Nothing, while an empty string is written with length zero.
    ''' </summary>
    Private _MatchingIndex As String
    <ProtoMember(2)>
    Friend Property MatchingIndex() As String
        Get
            Return _MatchingIndex
        End Get
        Set(ByVal value As String)
            _MatchingIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Int32 values use protobuf-net's default varint encoding: 5 takes one byte, 300 takes two,
    ''' and any negative number takes ten because it is sign-extended to 64 bits.
    ''' </summary>
    Private _PacketType As Integer
    <ProtoMember(3)>
    Friend Property PacketType() As Integer
        Get
            Return _PacketType
        End Get
        Set(ByVal value As Integer)
            _PacketType = value
        End Set
    End Property

    Private _InstanceGUID As String
    <ProtoMember(4)>
    Friend Property InstanceGUID() As String
        Get
            Return _InstanceGUID
        End Get
        Set(ByVal value As String)
            _InstanceGUID = value
        End Set
    End Property


    ''' <summary>
    ''' A Nothing array and a zero-length array both produce no tag 5 fields, so a reader cannot
    ''' tell them apart; three entries produce three tag 5 fields in array order.
    ''' </summary>
    Private _Alarms As Alarm_Log_Data()
    <ProtoMember(5)>
    Friend Property Alarms() As Alarm_Log_Data()
        Get
            Return _Alarms
        End Get
        Set(ByVal value As Alarm_Log_Data())
            _Alarms = value
        End Set
    End Property

End Class
''' <summary>
''' One alarm record nested inside Alarm_Log_Packet; tags run 1 to 28 without gaps, so a new member
''' needs 29 or higher to keep older payloads readable.
''' </summary>
<Serializable>
<ProtoContract>
Friend Class Alarm_Log_Data

	Private _AlarmID As String
	<ProtoMember(1)>
	Friend Property AlarmID() As String
		Get
			Return _AlarmID
		End Get
		Set(ByVal value As String)
			_AlarmID = value
		End Set
	End Property


	Private _AlarmType As String
	<ProtoMember(2)>
	Friend Property AlarmType() As String
		Get
			Return _AlarmType
		End Get
		Set(ByVal value As String)
			_AlarmType = value
		End Set
	End Property

	Private _Group As String
	<ProtoMember(3)>
	Friend Property Group() As String
		Get
			Return _Group
		End Get
		Set(ByVal value As String)
			_Group = value
		End Set
	End Property

	Private _Priority As Integer
	<ProtoMember(4)>
	Friend Property Priority() As Integer
		Get
			Return _Priority
		End Get
		Set(ByVal value As Integer)
			_Priority = value
		End Set
	End Property

	Private _Text As String
	<ProtoMember(5)>
	Friend Property Text() As String
		Get
			Return _Text
		End Get
		Set(ByVal value As String)
			_Text = value
		End Set
	End Property


	Private _Active As Boolean
	<ProtoMember(6)>
	Friend Property Active() As Boolean
		Get
			Return _Active
		End Get
		Set(ByVal value As Boolean)
			_Active = value
		End Set
	End Property

	Private _Acked As Boolean
	<ProtoMember(7)>
	Friend Property Acked() As Boolean
		Get
			Return _Acked
		End Get
		Set(ByVal value As Boolean)
			_Acked = value
		End Set
	End Property

	Private _TimeDelay As Integer
	<ProtoMember(8)>
	Friend Property TimeDelay() As Integer
		Get
			Return _TimeDelay
		End Get
		Set(ByVal value As Integer)
			_TimeDelay = value
		End Set
	End Property

	''' <summary>
	''' Doubles are written as fixed 8-byte values, so 0.1 and 1e300 cost the same space.
	''' </summary>
	Private _AlarmValue As Double
	<ProtoMember(9)>
	Friend Property AlarmValue() As Double
		Get
			Return _AlarmValue
		End Get
		Set(ByVal value As Double)
			_AlarmValue = value
		End Set
	End Property

	''' <summary>
	''' The field is declared As DateTime and the property As Date; in Visual Basic both name
	''' System.DateTime, so the accessors do no conversion.
	''' </summary>
	Private _AlarmDateTime As DateTime
	<ProtoMember(10)>
	Friend Property AlarmDateTime() As Date
		Get
			Return _AlarmDateTime
		End Get
		Set(ByVal value As Date)
			_AlarmDateTime = value
		End Set
	End Property

	''' <summary>
	''' A ClearedValue of 0 is written the same way as an unset one, so this flag is the only member
	''' here that can separate the two cases.
	''' </summary>
	Private _ClearedValueIncluded As Boolean
	<ProtoMember(11)>
	Friend Property ClearedValueIncluded() As Boolean
		Get
			Return _ClearedValueIncluded
		End Get
		Set(ByVal value As Boolean)
			_ClearedValueIncluded = value
		End Set
	End Property

	Private _ClearedValue As Double
	<ProtoMember(12)>
	Friend Property ClearedValue() As Double
		Get
			Return _ClearedValue
		End Get
		Set(ByVal value As Double)
			_ClearedValue = value
		End Set
	End Property

	Private _ClearedDateTime As DateTime
	<ProtoMember(13)>
	Friend Property ClearedDateTime() As Date
		Get
			Return _ClearedDateTime
		End Get
		Set(ByVal value As Date)
			_ClearedDateTime = value
		End Set
	End Property

	''' <summary>
	''' Pairs with AckedDateTime in the same way: an unset AckedDateTime holds the default DateTime,
	''' which a reader cannot otherwise tell from a stored one.
	''' </summary>
	Private _AckedDateIncluded As Boolean
	<ProtoMember(14)>
	Friend Property AckedDateIncluded() As Boolean
		Get
			Return _AckedDateIncluded
		End Get
		Set(ByVal value As Boolean)
			_AckedDateIncluded = value
		End Set
	End Property


	Private _AckedDateTime As DateTime
	<ProtoMember(15)>
	Friend Property AckedDateTime() As Date
		Get
			Return _AckedDateTime
		End Get
		Set(ByVal value As Date)
			_AckedDateTime = value
		End Set
	End Property

	''' <summary>
	''' From tag 16 upward each key needs two bytes: the key is tag times 8 plus the wire type, so
	''' tag 15 as a string gives 122, one byte, while tag 16 gives 130, past the one-byte limit of
	''' 127.
	''' </summary>
	Private _AckedUser As String
	<ProtoMember(16)>
	Friend Property AckedUser() As String
		Get
			Return _AckedUser
		End Get
		Set(ByVal value As String)
			_AckedUser = value
		End Set
	End Property

	Private _Units As String
	<ProtoMember(17)>
	Friend Property Units() As String
		Get
			Return _Units
		End Get
		Set(ByVal value As String)
			_Units = value
		End Set
	End Property

	Private _AlarmLimit As Double
	<ProtoMember(18)>
	Friend Property AlarmLimit() As Double
		Get
			Return _AlarmLimit
		End Get
		Set(ByVal value As Double)
			_AlarmLimit = value
		End Set
	End Property

	Private _Document As String
	<ProtoMember(19)>
	Friend Property Document() As String
		Get
			Return _Document
		End Get
		Set(ByVal value As String)
			_Document = value
		End Set
	End Property

	Private _Comment As String
	<ProtoMember(20)>
	Friend Property Comment() As String
		Get
			Return _Comment
		End Get
		Set(ByVal value As String)
			_Comment = value
		End Set
	End Property


	''' <summary>
	''' The eight AdditionalAlarmLogDataInteger members share names with those in Alarm_To_Send, but
	''' sit at tags 21 to 28 here and 14 to 21 there, so copying between the types must go by
	''' property.
	''' </summary>
	Private _AdditionalAlarmLogDataInteger01 As Integer
	<ProtoMember(21)>
	Friend Property AdditionalAlarmLogDataInteger01() As Integer
		Get
			Return _AdditionalAlarmLogDataInteger01
		End Get
		Set(ByVal value As Integer)
			_AdditionalAlarmLogDataInteger01 = value
		End Set
	End Property

	Private _AdditionalAlarmLogDataInteger02 As Integer
	<ProtoMember(22)>
	Friend Property AdditionalAlarmLogDataInteger02() As Integer
		Get
			Return _AdditionalAlarmLogDataInteger02
		End Get
		Set(ByVal value As Integer)
			_AdditionalAlarmLogDataInteger02 = value
		End Set
	End Property

	Private _AdditionalAlarmLogDataInteger03 As Integer
	<ProtoMember(23)>
	Friend Property AdditionalAlarmLogDataInteger03() As Integer
		Get
			Return _AdditionalAlarmLogDataInteger03
		End Get
		Set(ByVal value As Integer)
			_AdditionalAlarmLogDataInteger03 = value
		End Set
	End Property

	Private _AdditionalAlarmLogDataInteger04 As Integer
	<ProtoMember(24)>
	Friend Property AdditionalAlarmLogDataInteger04() As Integer
		Get
			Return _AdditionalAlarmLogDataInteger04
		End Get
		Set(ByVal value As Integer)
			_AdditionalAlarmLogDataInteger04 = value
		End Set
	End Property

	Private _AdditionalAlarmLogDataInteger05 As Integer
	<ProtoMember(25)>
	Friend Property AdditionalAlarmLogDataInteger05() As Integer
		Get
			Return _AdditionalAlarmLogDataInteger05
		End Get
		Set(ByVal value As Integer)
			_AdditionalAlarmLogDataInteger05 = value
		End Set
	End Property

	Private _AdditionalAlarmLogDataInteger06 As Integer
	<ProtoMember(26)>
	Friend Property AdditionalAlarmLogDataInteger06() As Integer
		Get
			Return _AdditionalAlarmLogDataInteger06
		End Get
		Set(ByVal value As Integer)
			_AdditionalAlarmLogDataInteger06 = value
		End Set
	End Property

	Private _AdditionalAlarmLogDataInteger07 As Integer
	<ProtoMember(27)>
	Friend Property AdditionalAlarmLogDataInteger07() As Integer
		Get
			Return _AdditionalAlarmLogDataInteger07
		End Get
		Set(ByVal value As Integer)
			_AdditionalAlarmLogDataInteger07 = value
		End Set
	End Property

	Private _AdditionalAlarmLogDataInteger08 As Integer
	<ProtoMember(28)>
	Friend Property AdditionalAlarmLogDataInteger08() As Integer
		Get
			Return _AdditionalAlarmLogDataInteger08
		End Get
		Set(ByVal value As Integer)
			_AdditionalAlarmLogDataInteger08 = value
		End Set
	End Property


End Class
