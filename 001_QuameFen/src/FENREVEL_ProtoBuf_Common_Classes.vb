' Defines the message shapes exchanged through protobuf-net, each class also marked Serializable
' so .NET serialization can handle it too. Only the ProtoMember numbers identify fields on the
' wire, so renumbering, reusing or retyping a member breaks messages written by the other side.
' Several contracts nest others: FENREVEL_Value inside OPC_Value, Read_OPC_Item and
' String_FENREVELValues; OPC_Properties arrays inside KeyGUID_OPC_Properties; and GUID_And_Bytes
' arrays inside both Values_From classes. Apart from two constructors that fill properties, the
' classes carry no behaviour and no validation.
Imports System.ServiceModel

' These are the common classes for ProtoBuf

#Region "ProtoBuf Classes"

''' <summary>
''' protobuf-net leaves false, zero and Nothing values off the wire, so a default-valued tag costs
''' no bytes and reads back as that same default.
''' </summary>
<Serializable()>
<ProtoBuf.ProtoContract>
Friend Class Tag_And_Properties
    <ProtoBuf.ProtoMember(1)>
    Friend Property TagName As String
    <ProtoBuf.ProtoMember(2)>
    Friend Property DataType As String
    <ProtoBuf.ProtoMember(3)>
    Friend Property IsTrendPoint As Boolean
    <ProtoBuf.ProtoMember(4)>
    Friend Property IsHighHighAlarmLimit As Boolean
    <ProtoBuf.ProtoMember(5)>
    Friend Property IsHighAlarmLimit As Boolean
    <ProtoBuf.ProtoMember(6)>
    Friend Property IsLowAlarmLimit As Boolean
    <ProtoBuf.ProtoMember(7)>
    Friend Property IsLowLowAlarmLimit As Boolean
    <ProtoBuf.ProtoMember(8)>
    Friend Property IsDigitalAlarmLimit As Boolean
    <ProtoBuf.ProtoMember(9)>
    Friend Property IsROCAlarmLimit As Boolean
    ''' <summary>
    ''' Nothing here enforces that LowRange is below HighRange; the two doubles travel as given.
    ''' </summary>
    <ProtoBuf.ProtoMember(10)>
    Friend Property HighRange As Double
    <ProtoBuf.ProtoMember(11)>
    Friend Property LowRange As Double
End Class
<Serializable()>
<ProtoBuf.ProtoContract>
Friend Class Merlin_Heartbeat_Info
    <ProtoBuf.ProtoMember(1)>
    Friend Property OPCServerName As String
    <ProtoBuf.ProtoMember(2)>
    Friend Property FastestUpdateRate As Integer
    ''' <summary>
    ''' A false OPCServerGood is not written at all, so a message carrying only the server name
    ''' still reads back as not good.
    ''' </summary>
    <ProtoBuf.ProtoMember(3)>
    Friend Property OPCServerGood As Boolean
End Class

<Serializable()>
<ProtoBuf.ProtoContract>
Friend Class OPC_Value
    <ProtoBuf.ProtoMember(1)>
    Friend Property ClientHandle As Integer
    <ProtoBuf.ProtoMember(2)>
    Friend Property Succeeded As Boolean
    <ProtoBuf.ProtoMember(3)>
    Friend Property FENREVELValue As FENREVEL_Value
    <ProtoBuf.ProtoMember(4)>
    Friend Property Timestamp As DateTime
    ''' <summary>
    ''' OPCQuality is Integer here but Short in Read_OPC_Item; both are encoded as varints, so
    ''' widening one type does not change bytes for values that fit.
    ''' </summary>
    <ProtoBuf.ProtoMember(5)>
    Friend Property OPCQuality As Integer
End Class

<Serializable()>
<ProtoBuf.ProtoContract>
Friend Class KeyGUID_And_Strings
    <ProtoBuf.ProtoMember(1)>
    Friend Property KeyGUID As String
    ''' <summary>
    ''' An empty StringArray writes no field, so the receiver cannot tell it apart from Nothing.
    ''' </summary>
    <ProtoBuf.ProtoMember(2)>
    Friend Property StringArray As String()
End Class

<Serializable()>
<ProtoBuf.ProtoContract>
Friend Class KeyGUID_OPC_Properties
    <ProtoBuf.ProtoMember(1)>
    Friend Property KeyGUID As String
    <ProtoBuf.ProtoMember(2)>
    Friend Property Status As Boolean
    <ProtoBuf.ProtoMember(3)>
    Friend Property ErrorString As String
    ''' <summary>
    ''' Each OPC_Properties element is written as its own repeated field 4 entry, in array order.
    ''' </summary>
    <ProtoBuf.ProtoMember(4)>
    Friend Property Properties As OPC_Properties()
End Class

<Serializable()>
<ProtoBuf.ProtoContract>
Friend Class OPC_Properties
    ''' <summary>
    ''' Each value below is paired with an Include flag, which lets a zero or empty value be told
    ''' apart from one not supplied, because defaults are left off the wire.
    ''' </summary>
    <ProtoBuf.ProtoMember(1)>
    Friend Property Status As Boolean
    <ProtoBuf.ProtoMember(2)>
    Friend Property IncludeDataType As Boolean
    <ProtoBuf.ProtoMember(3)>
    Friend Property DataTypeAsInt As Integer
    <ProtoBuf.ProtoMember(4)>
    Friend Property IncludeScanRate As Boolean
    <ProtoBuf.ProtoMember(5)>
    Friend Property ScanRate As Double
    <ProtoBuf.ProtoMember(6)>
    Friend Property IncludeDescription As Boolean
    <ProtoBuf.ProtoMember(7)>
    Friend Property Description As String
    <ProtoBuf.ProtoMember(8)>
    Friend Property IncludeUnits As Boolean
    <ProtoBuf.ProtoMember(9)>
    Friend Property Units As String
    <ProtoBuf.ProtoMember(10)>
    Friend Property IncludeEUType As Boolean
    <ProtoBuf.ProtoMember(11)>
    Friend Property EUTypeAsInt As Integer
    <ProtoBuf.ProtoMember(12)>
    Friend Property IncludeEUInfo As Boolean
    ''' <summary>
    ''' The EU information travels as an opaque byte array; this class does not interpret it.
    ''' </summary>
    <ProtoBuf.ProtoMember(13)>
    Friend Property EUInfoAsBytes As Byte()
End Class

<Serializable()>
<ProtoBuf.ProtoContract>
Friend Class Write_OPC_Item
    <ProtoBuf.ProtoMember(1)>
    Friend Property WriteQualityResult As Boolean
    <ProtoBuf.ProtoMember(2)>
    Friend Property FullOPCItemPath As String
    ' -------------------------------------------------------------------
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Declaring this constructor removes the implicit parameterless one, which is why the empty
    ''' New above is kept for the serializer to create instances. The argument order differs from
    ''' the field numbers, which alone decide the wire layout.
    ''' </summary>
    Public Sub New(ByVal localFullOPCItemPath As String, ByVal localWriteQualityResult As Boolean)
        Me.FullOPCItemPath = localFullOPCItemPath
        Me.WriteQualityResult = localWriteQualityResult
    End Sub
End Class

<Serializable()>
<ProtoBuf.ProtoContract>
Friend Class Read_OPC_Item
    <ProtoBuf.ProtoMember(1)>
    Friend Property FullOPCItemPath As String
    <ProtoBuf.ProtoMember(2)>
    Friend Property Succeeded As Boolean
    <ProtoBuf.ProtoMember(3)>
    Friend Property FENREVELValue As FENREVEL_Value
    <ProtoBuf.ProtoMember(4)>
    Friend Property Timestamp As DateTime
    <ProtoBuf.ProtoMember(5)>
    Friend Property OPCQuality As Short
    ' -------------------------------------------------------------------
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Every argument except localValue is stored as given; for example, a quality of 192 goes into
    ''' OPCQuality unchanged.
    ''' </summary>
    Public Sub New(ByVal localFullOPCItemPath As String, ByVal localSucceeded As Boolean, ByVal localValue As Object, ByVal localTimeStamp As DateTime, ByVal localOPCQuality As Short)
        Me.FullOPCItemPath = localFullOPCItemPath
        Me.Succeeded = localSucceeded
        ' The raw value is wrapped in a FENREVEL_Value because this contract has no field of type
        ' Object.
        Me.FENREVELValue = New FENREVEL_Value(localValue)
        Me.Timestamp = localTimeStamp
        Me.OPCQuality = localOPCQuality
    End Sub
End Class
<Serializable()>
<ProtoBuf.ProtoContract>
Friend Class Values_From_WelreZoData
    <ProtoBuf.ProtoMember(1)>
    Friend Property VersionNumber As Integer
    <ProtoBuf.ProtoMember(2)>
    Friend Property Settings As Integer
    <ProtoBuf.ProtoMember(3)>
    Friend Property ClientPacketRate As Integer
    <ProtoBuf.ProtoMember(4)>
    Friend Property OPCServerWatchDogRate As Integer
    ''' <summary>
    ''' GUIDAndBytes is field 5 here but field 4 in Values_From_WelreZoDatabase, so code that builds
    ''' either must use the right class.
    ''' </summary>
    <ProtoBuf.ProtoMember(5)>
    Friend Property GUIDAndBytes As GUID_And_Bytes()
End Class
''' <summary>
''' This mirrors Values_From_WelreZoData but has no ClientPacketRate. OPCServerWatchDogRate is
''' field 3 here and field 4 there, so the two contracts cannot read each other's messages.
''' </summary>
<Serializable()>
<ProtoBuf.ProtoContract>
Friend Class Values_From_WelreZoDatabase
    <ProtoBuf.ProtoMember(1)>
    Friend Property VersionNumber As Integer
    <ProtoBuf.ProtoMember(2)>
    Friend Property Settings As Integer
    <ProtoBuf.ProtoMember(3)>
    Friend Property OPCServerWatchDogRate As Integer
    <ProtoBuf.ProtoMember(4)>
    Friend Property GUIDAndBytes As GUID_And_Bytes()
End Class
<Serializable()>
<ProtoBuf.ProtoContract>
Friend Class Bool_String
    <ProtoBuf.ProtoMember(1)>
    Friend Property BoolValue As Boolean
    <ProtoBuf.ProtoMember(2)>
    Friend Property StringValue As String
End Class

<Serializable()>
<ProtoBuf.ProtoContract>
Friend Class Limit_Disk_Buffering_And_Time
    <ProtoBuf.ProtoMember(1)>
    Friend Property LimitDiskBuffering As Boolean
    ''' <summary>
    ''' LimitDiskBufferingTime is a Double with no unit or range checked here.
    ''' </summary>
    <ProtoBuf.ProtoMember(2)>
    Friend Property LimitDiskBufferingTime As Double
    <ProtoBuf.ProtoMember(3)>
    Friend Property BufferingDatabaseName As String
    <ProtoBuf.ProtoMember(4)>
    Friend Property DeleteBufferingIndexFiles As Boolean
End Class

<Serializable()>
<ProtoBuf.ProtoContract>
Friend Class String_FENREVELValues
    <ProtoBuf.ProtoMember(1)>
    Friend Property theString As String
    ''' <summary>
    ''' Each FENREVEL_Value element is a nested message, written in array order under field 2.
    ''' </summary>
    <ProtoBuf.ProtoMember(2)>
    Friend Property FENREVELValues As FENREVEL_Value()
End Class

<Serializable()>
<ProtoBuf.ProtoContract>
Friend Class OPCServer_Failover
    ''' <summary>
    ''' Primary and Backup are plain strings; nothing here checks that they differ or are non-empty.
    ''' </summary>
    <ProtoBuf.ProtoMember(1)>
    Friend Property Primary As String
    <ProtoBuf.ProtoMember(2)>
    Friend Property Backup As String
End Class

<Serializable()>
<ProtoBuf.ProtoContract>
Friend Class Process_Affinity
    <ProtoBuf.ProtoMember(1)>
    Friend Property SetData As Boolean
    ''' <summary>
    ''' As a Long varint, a negative MaskData takes ten bytes on the wire, while a small positive
    ''' mask takes one or two.
    ''' </summary>
    <ProtoBuf.ProtoMember(2)>
    Friend Property MaskData As Long
End Class

#End Region
