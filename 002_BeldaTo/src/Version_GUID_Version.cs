/*
 * Pairs a message Version and a ClientVersion, both short, around an instance GUID string.
 */
using System;
using ProtoBuf;

namespace BeldaTo
{

[ProtoContract]
[Serializable]
class Version_GUID_Version
{
    [ProtoMember(1)]
    internal short Version { get; set; }

    [ProtoMember(2)]
    internal string InstanceGUID { get; set; }

    [ProtoMember(3)]
    internal short ClientVersion { get; set; }
}
}
