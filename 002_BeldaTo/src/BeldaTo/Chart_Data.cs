/*
 * Protobuf message carrying chart rows as arrays of FENREVEL values, with a success flag, a
 * version and a UTC flag for timestamps.
 */
using ProtoBuf;
using System;

namespace BeldaTo
{
    [ProtoContract]
    [System.Serializable]
    internal class Chart_Data
    {
        [ProtoMember(1)]
        internal bool Success { get; set; }
        [ProtoMember(2)]
        internal short Version { get; set; }
        [ProtoMember(3)]
        internal Array_of_FENREVEL_Values[] RowsOfFENREVELValues { get; set; }
        [ProtoMember(4)]
        internal bool TimeStampIsUTC { get; set; }
    }
}
