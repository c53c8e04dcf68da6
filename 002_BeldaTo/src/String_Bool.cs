/*
 * Pairs one string with one boolean as a small protobuf-net message.
 */
using ProtoBuf;
using System;

namespace BeldaTo
{

[ProtoContract]
[Serializable]
class String_Bool
{
    [ProtoMember(1)]
    internal string StringValue { get; set; }

    [ProtoMember(2)]
    internal bool BoolValue { get; set; }
}
}
