/*
 * Protobuf reply with a success flag, error text and two separate string arrays.
 */
using ProtoBuf;

namespace BeldaTo
{
    [ProtoContract]
    [System.Serializable]
    internal class Strings_2_Result
    {
        [ProtoMember(1)]
        internal bool Success { get; set; }
        [ProtoMember(2)]
        internal string ErrorString { get; set; }
        [ProtoMember(3)]
        internal string[] Strings1 { get; set; }
        [ProtoMember(4)]
        internal string[] Strings2 { get; set; }
    }
}
