/*
 * Protobuf request storing one FENREVEL value under a key name.
 */
using ProtoBuf;

namespace BeldaTo
{
    [ProtoContract]
    [System.Serializable]
    internal class Set_Custom_Object_Value
    {
        [ProtoMember(1)]
        internal string KeyName { get; set; }
        [ProtoMember(2)]
        internal FENREVEL_Value FENREVELValue { get; set; }
    }
}
