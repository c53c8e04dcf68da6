' Defines the per-alarm record Alarm_Data and the Alarm_Packet envelope, both as protobuf-net
' contracts built from auto-properties. The envelope carries an array of Alarm_Data plus a
' version, matching index, packet type, instance GUID and license mode.
Imports ProtoBuf
<Serializable()>
<ProtoContract()>
Friend Class Alarm_Data
    <ProtoMember(1)>
    Friend Property AlarmID As String
    <ProtoMember(2)>
    Friend Property AlarmType As String
    <ProtoMember(3)>
    Friend Property Group As String
    <ProtoMember(4)>
    Friend Property Priority As Int32
    <ProtoMember(5)>
    Friend Property Text As String
    <ProtoMember(6)>
    Friend Property Active As Boolean
    <ProtoMember(7)>
    Friend Property Acked As Boolean
    <ProtoMember(8)>
    Friend Property TimeDelay As Integer
    <ProtoMember(9)>
    Friend Property AlarmValue As Double
    <ProtoMember(10)>
    Friend Property AlarmDateTime As Date
    ''' <summary>
    ''' ClearedValue and ClearedDateTime are Double and Date, so they can never be Nothing and
    ''' always hold some value. This Boolean is serialized beside them as its own field, and
    ''' AckedDateIncluded does the same for AckedDateTime.
    ''' </summary>
    <ProtoMember(11)>
    Friend Property ClearedValueIncluded As Boolean
    <ProtoMember(12)>
    Friend Property ClearedValue As Double
    <ProtoMember(13)>
    Friend Property ClearedDateTime As Date
    <ProtoMember(14)>
    Friend Property AckedDateIncluded As Boolean
    <ProtoMember(15)>
    Friend Property AckedDateTime As Date
    <ProtoMember(16)>
    Friend Property AckedUser As String
    <ProtoMember(17)>
    Friend Property Units As String
    ''' <summary>
    ''' Tag numbers here follow Alarm_Data's own order, not Alarm_Data_Raw's. For example,
    ''' AlarmLimit is 18 here and 8 there, so neither record's bytes decode correctly as the other.
    ''' </summary>
    <ProtoMember(18)>
    Friend Property AlarmLimit As Double
    <ProtoMember(19)>
    Friend Property Document As String
    <ProtoMember(20)>
    Friend Property Comment As String
    <ProtoMember(21)>
    Friend Property OKToDeleteAlarms As Boolean
    <ProtoMember(22)>
    Friend Property OKToComment As Boolean
    <ProtoMember(23)>
    Friend Property TimeOffset As Int32
End Class

<Serializable()>
<ProtoContract()>
Friend Class Alarm_Packet
    <ProtoMember(1)>
    Friend Property Version As Short
    <ProtoMember(2)>
    Friend Property MatchingIndex As String
    <ProtoMember(3)>
    Friend Property PacketType As Integer
    <ProtoMember(4)>
    Friend Property InstanceGUID As String
    <ProtoMember(5)>
    Friend Property LicenseMode As Integer
    <ProtoMember(6)>
    Friend Property Alarms As Alarm_Data()
End Class
