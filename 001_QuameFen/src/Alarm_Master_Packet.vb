' Groups a version number with an array of Alarm_Packet messages into one protobuf-net message;
' tags 1 and 2 must stay fixed for existing payloads to read back.
Imports ProtoBuf

<Serializable>
<ProtoContract>
Friend Class Alarm_Master_Packet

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

    Private _Alarm_Packets As Alarm_Packet()
    <ProtoMember(2)>
    Friend Property Alarm_Packets() As Alarm_Packet()
        Get
            Return _Alarm_Packets
        End Get
        Set(ByVal value As Alarm_Packet())
            _Alarm_Packets = value
        End Set
    End Property

End Class
