/*
 * Protobuf wrapper for one string array, letting a list of arrays be serialized as nested
 * messages.
 */
using ProtoBuf;

namespace BeldaTo
{
    [ProtoContract]
    [System.Serializable]
    internal class Strings_Array
    {
        [ProtoMember(1)]
        internal string[] Strings { get; set; }
    }
}
