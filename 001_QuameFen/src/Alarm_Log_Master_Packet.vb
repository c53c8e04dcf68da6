' Wraps a version number and an array of Alarm_Log_Packet messages into one protobuf-net message,
' each array element written as a repeated field under tag 2.
Imports ProtoBuf


<Serializable>
<ProtoContract>
Friend Class Alarm_Log_Master_Packet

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

	Private _Alarm_Packets As Alarm_Log_Packet()
	<ProtoMember(2)>
	Friend Property Alarm_Packets() As Alarm_Log_Packet()
		Get
			Return _Alarm_Packets
		End Get
		Set(ByVal value As Alarm_Log_Packet())
			_Alarm_Packets = value
		End Set
	End Property

End Class
