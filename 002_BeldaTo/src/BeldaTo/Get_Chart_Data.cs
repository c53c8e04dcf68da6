/*
 * Protobuf request naming a chart instance by a GUID string, with sample rate and time frame as
 * doubles and a FromGetWebTrendData flag.
 */
using ProtoBuf;

namespace BeldaTo
{
    [ProtoContract]
    [System.Serializable]
    internal class Get_Chart_Data
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal string ChartInstanceGUID { get; set; }
        [ProtoMember(3)]
        internal double SampleRate { get; set; }
        [ProtoMember(4)]
        internal double TimeFrame { get; set; }
        [ProtoMember(5)]
        internal bool FromGetWebTrendData { get; set; }
    }
}
