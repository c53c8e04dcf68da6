/*
 * Wire contract for a version, a starting instance GUID string and GUID-keyed byte blocks; CS0436
 * covers same-named imported types.
 */
using System;

#pragma warning disable CS0436

namespace BeldaTo
{
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class UDI_Values
    {
        [ProtoBuf.ProtoMember(1)]
        internal short Version { get; set; }

        [ProtoBuf.ProtoMember(2)]
        internal string StartInstanceGUID { get; set; }

        [ProtoBuf.ProtoMember(3)]
        internal GUID_And_Bytes[] GUIDAndBytes { get; set; }

    }
}
