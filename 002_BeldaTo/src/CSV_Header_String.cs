/*
 * Carries a header string and its column names as one versioned protobuf-net message.
 */
using ProtoBuf;
using System;

namespace BeldaTo
{
[ProtoContract]
[Serializable]
class CSV_Header_String
{
    [ProtoMember(1)]
    internal short Version { get; set; }

    [ProtoMember(2)]
    internal string Header { get; set; }

    [ProtoMember(3)]
    internal string[] Columns { get; set; }

}
}
