/*
 * Protobuf reply with a success flag, error text and a single string value.
 */
using ProtoBuf;

namespace BeldaTo
{
    [ProtoContract]
    [System.Serializable]
    internal class Result_Value_String
    {
        [ProtoMember(1)]
        internal bool Success { get; set; }
        [ProtoMember(2)]
        internal string ErrorString { get; set; }
        [ProtoMember(3)]
        internal string Value { get; set; }
    }
}
