/*
 * Protobuf reply holding one FENREVEL value, plus a success flag and an error text.
 */
using ProtoBuf;

namespace BeldaTo
{
    [ProtoContract]
    [System.Serializable]
    internal class Custom_Object_Value
    {
        [ProtoMember(1)]
        internal bool Success { get; set; }
        [ProtoMember(2)]
        internal string ErrorString { get; set; }
        [ProtoMember(3)]
        internal FENREVEL_Value FENREVELValue { get; set; }
    }
}
