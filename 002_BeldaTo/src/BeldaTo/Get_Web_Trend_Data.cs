/*
 * Protobuf request for trend data, carrying a request type, a chart instance GUID, sample rate and
 * time frame, current tag names, and a history window given by start and end dates. It also
 * carries history tag names, per-tag statistic processing strings and a flag for returning all
 * data with times. Credentials sit in UEP, reached through the unserialized UserName and
 * EncryptedPassword wrappers. Field numbers, not property names, identify members on the wire.
 */
using ProtoBuf;
using System;

namespace BeldaTo
{
    [ProtoContract]
    [System.Serializable]
    internal class Get_Web_Trend_Data
    {
        [ProtoMember(1)]
        internal short Version { get; set; }
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }
        [ProtoMember(3)]
        internal string RequestType { get; set; }
        [ProtoMember(4)]
        internal string ChartInstanceGUID { get; set; }
        [ProtoMember(5)]
        internal double SampleRate { get; set; }
        [ProtoMember(6)]
        internal double TimeFrame { get; set; }
        [ProtoMember(7)]
        internal string[] TagNames { get; set; }
        [ProtoMember(8)]
        internal DateTime HistoryStartDate { get; set; }
        [ProtoMember(9)]
        internal DateTime HistoryEndDate { get; set; }
        [ProtoMember(10)]
        internal string[] HistoryTagNames { get; set; }
        [ProtoMember(11)]
        internal bool ReturnAllDataWithTimes { get; set; }
        [ProtoMember(12)]
        internal string[] HistoryStatProcessing { get; set; }
        /// <summary>
        /// Returns "" while UEP is null; the first write creates U_EP(value, ""), and later writes
        /// keep the existing password.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (this.UEP == null)
                {
                    return "";
                }
                return this.UEP.UserName;
            }
            set
            {
                if (this.UEP == null)
                {
                    this.UEP = new U_EP(value, "");
                }
                else
                {
                    this.UEP.UserName = value;
                }
            }
        }
        /// <summary>
        /// Writing first creates U_EP("", value); a later UserName write updates that object
        /// instead of replacing it.
        /// </summary>
        internal string EncryptedPassword
        {
            get
            {
                if (this.UEP == null)
                {
                    return "";
                }
                return this.UEP.EncryptedPassword;
            }
            set
            {
                if (this.UEP == null)
                {
                    this.UEP = new U_EP("", value);
                }
                else
                {
                    this.UEP.EncryptedPassword = value;
                }
            }
        }
    }
}
