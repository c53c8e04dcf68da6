/*
 * Sends a batch of FENREVEL_Tag_Value entries together with a version, license number, packet
 * type, an instance GUID kept as a string and a numeric client ID.
 */
using ProtoBuf;
using System;

namespace BeldaTo
{

[ProtoContract]
[Serializable]
class Client_Tag_Data
{
    [ProtoMember(1)]
    internal short Version { get; set; }

    [ProtoMember(2)]
    internal int LicenseNumber { get; set; }

    [ProtoMember(3)]
    internal short PacketType { get; set; }

    [ProtoMember(4)]
    internal string InstanceGUID { get; set; }

    [ProtoMember(5)]
    internal int ClientIDAsNumber { get; set; }

    [ProtoMember(6)]
    internal FENREVEL_Tag_Value[] FENREVELTagValues { get; set; }
}
}
