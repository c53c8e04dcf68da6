/*
 * Same layout as Version_GUID_Version, except that tag 2 holds an int instead of a GUID string.
 */
using ProtoBuf;
using System;

namespace BeldaTo
{
[ProtoContract]
[Serializable]
class Version_Int_Version
{
    [ProtoMember(1)]
    internal short Version { get; set; }

    [ProtoMember(2)]
    internal int IntVal { get; set; }

    [ProtoMember(3)]
    internal short ClientVersion { get; set; }

}
}
