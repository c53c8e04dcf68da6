/*
 * Requests alarm log data for a logging group and instance GUID, and carries no credentials.
 */
using System;
using ProtoBuf;

namespace BeldaTo
{

[ProtoContract]
[Serializable]
class Get_Alarm_Log_Data
{
    [ProtoMember(1)]
    internal short Version { get; set; }

    [ProtoMember(2)]
    internal string InstanceGUID { get; set; }

    [ProtoMember(3)]
    internal string LoggingGroup { get; set; }
}
}
