/*
 * Declares the message shapes, marked for both protobuf-net and [Serializable], that carry alarm
 * filters and queries, alarm log results, trend parameter lookups and blocks of bytes keyed by
 * GUID strings. Each class holds only data. The ProtoMember numbers set the wire layout, and most
 * classes put a Version at tag 1. Classes that carry credentials keep them in a serialized U_EP
 * member and add UserName and EncryptedPassword, which are not serialized and read or write
 * through U_EP. Alarm log results nest three deep: a master packet holds packets, and each packet
 * holds alarm records.
 */
using System;
namespace BeldaTo
{
    /// <summary>
    /// Every member's ProtoMember number is its identity on the wire, so renumbering, reusing or
    /// retyping a tag breaks decoding with any peer built against the current numbers. New members
    /// need new, unused numbers.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class Refresh_Alarm_Log_With_User_And_Filter
    {
        [ProtoBuf.ProtoMember(1)] internal short Version { get; set; }
        /// <summary>
        /// UEP is the only credential member with a ProtoMember tag, so it alone carries the user
        /// name and password; the UserName and EncryptedPassword properties below add nothing to
        /// the wire.
        /// </summary>
        [ProtoBuf.ProtoMember(2)] internal U_EP UEP { get; set; }
        [ProtoBuf.ProtoMember(3)] internal string InstanceGUID { get; set; }
        /// <summary>
        /// protobuf-net writes no entries for an empty array, so a receiver can get null rather
        /// than an empty array for Groups and AlarmTypes and should handle both.
        /// </summary>
        [ProtoBuf.ProtoMember(4)] internal string[] Groups { get; set; }
        /// <summary>
        /// MinPriority and MaxPriority are carried exactly as set. This class applies no range or
        /// ordering check between them.
        /// </summary>
        [ProtoBuf.ProtoMember(5)] internal int MinPriority { get; set; }
        [ProtoBuf.ProtoMember(6)] internal int MaxPriority { get; set; }
        [ProtoBuf.ProtoMember(7)] internal string[] AlarmTypes { get; set; }
        /// <summary>
        /// The four include flags are independent and default to false, so any flag the sender
        /// never sets arrives as false.
        /// </summary>
        [ProtoBuf.ProtoMember(8)] internal bool IncludeActive { get; set; }
        [ProtoBuf.ProtoMember(9)] internal bool IncludeActiveAcked { get; set; }
        [ProtoBuf.ProtoMember(10)] internal bool IncludeNotActive { get; set; }
        [ProtoBuf.ProtoMember(11)] internal bool IncludeNotActiveAcked { get; set; }
        /// <summary>
        /// VersionForAlarmData is a separate value from Version at tag 1 and can be set
        /// independently of it.
        /// </summary>
        [ProtoBuf.ProtoMember(12)] internal short VersionForAlarmData { get; set; }

        /// <summary>
        /// Reads and writes the user name through UEP. For example, on a new message UEP is null,
        /// so the getter returns "", and setting "op" creates U_EP("op", "").
        /// </summary>
        internal string UserName
        {
            get
            {
                // Reading never creates UEP, so a getter call alone leaves the message without
                // credentials on the wire.
                if (UEP == null) { return ""; }
                else { return UEP.UserName; }
            }
            set
            {
                // A first write creates U_EP with the name as its first argument and "" as its
                // second. Later writes change the existing U_EP, so a password set earlier is
                // kept.
                if (UEP == null) { UEP = new U_EP(value, ""); }
                else { UEP.UserName = value; }
            }
        }
        /// <summary>
        /// Mirrors UserName with the value in U_EP's second constructor argument. Setting both
        /// properties in either order leaves one U_EP holding both values.
        /// </summary>
        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null) { return ""; }
                else { return UEP.EncryptedPassword; }
            }
            set
            {
                if (UEP == null) { UEP = new U_EP("", value); }
                else { UEP.EncryptedPassword = value; }
            }
        }

    }

    /// <summary>
    /// Has the same filter members as Refresh_Alarm_Log_With_User_And_Filter, but QueryString and
    /// HistoryMatchingIndex push them two tags later (Groups is 6 here, not 4). Values therefore
    /// have to be copied by name, never by tag number.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class History_Alarm_Data_With_Custom_Fields_And_User
    {
        [ProtoBuf.ProtoMember(1)] internal short Version { get; set; }
        [ProtoBuf.ProtoMember(2)] internal U_EP UEP { get; set; }
        [ProtoBuf.ProtoMember(3)] internal string InstanceGUID { get; set; }
        /// <summary>
        /// The query is sent as one free-form string. Nothing here checks or parses its content.
        /// </summary>
        [ProtoBuf.ProtoMember(4)] internal string QueryString { get; set; }
        /// <summary>
        /// HistoryMatchingIndex is an int, while Alarm_Log_Packet carries its MatchingIndex as a
        /// string, so comparing the two needs a conversion.
        /// </summary>
        [ProtoBuf.ProtoMember(5)] internal int HistoryMatchingIndex { get; set; }
        [ProtoBuf.ProtoMember(6)] internal string[] Groups { get; set; }
        [ProtoBuf.ProtoMember(7)] internal int MinPriority { get; set; }
        [ProtoBuf.ProtoMember(8)] internal int MaxPriority { get; set; }
        [ProtoBuf.ProtoMember(9)] internal string[] AlarmTypes { get; set; }
        [ProtoBuf.ProtoMember(10)] internal bool IncludeActive { get; set; }
        [ProtoBuf.ProtoMember(11)] internal bool IncludeActiveAcked { get; set; }
        [ProtoBuf.ProtoMember(12)] internal bool IncludeNotActive { get; set; }
        [ProtoBuf.ProtoMember(13)] internal bool IncludeNotActiveAcked { get; set; }
        /// <summary>
        /// HistoryVersion is a separate value from Version at tag 1 and sits at the end of the tag
        /// range, after the filter flags.
        /// </summary>
        [ProtoBuf.ProtoMember(14)] internal short HistoryVersion { get; set; }

        /// <summary>
        /// Same null-tolerant pass-through to UEP as in the other credential-carrying classes:
        /// reading with no UEP gives "", and the first write creates it.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null) { return ""; }
                else { return UEP.UserName; }
            }
            set
            {
                if (UEP == null) { UEP = new U_EP(value, ""); }
                else { UEP.UserName = value; }
            }
        }
        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null) { return ""; }
                else { return UEP.EncryptedPassword; }
            }
            set
            {
                if (UEP == null) { UEP = new U_EP("", value); }
                else { UEP.EncryptedPassword = value; }
            }
        }
    }

    /// <summary>
    /// Carries the history range as two strings instead of a query string. That shifts every
    /// following member one tag later than in the custom-fields variant, ending with HistoryVersion
    /// at 15.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class History_Alarm_Data_With_Strings_And_User_And_Filter
    {
        [ProtoBuf.ProtoMember(1)] internal short Version { get; set; }
        [ProtoBuf.ProtoMember(2)] internal U_EP UEP { get; set; }
        [ProtoBuf.ProtoMember(3)] internal string InstanceGUID { get; set; }
        /// <summary>
        /// The dates travel as plain text. No format is enforced here, so whatever reads them must
        /// parse them and cope with empty or malformed values.
        /// </summary>
        [ProtoBuf.ProtoMember(4)] internal string StartDateAsString { get; set; }
        [ProtoBuf.ProtoMember(5)] internal string EndDateAsString { get; set; }
        [ProtoBuf.ProtoMember(6)] internal int HistoryMatchingIndex { get; set; }
        [ProtoBuf.ProtoMember(7)] internal string[] Groups { get; set; }
        [ProtoBuf.ProtoMember(8)] internal int MinPriority { get; set; }
        [ProtoBuf.ProtoMember(9)] internal int MaxPriority { get; set; }
        [ProtoBuf.ProtoMember(10)] internal string[] AlarmTypes { get; set; }
        [ProtoBuf.ProtoMember(11)] internal bool IncludeActive { get; set; }
        [ProtoBuf.ProtoMember(12)] internal bool IncludeActiveAcked { get; set; }
        [ProtoBuf.ProtoMember(13)] internal bool IncludeNotActive { get; set; }
        [ProtoBuf.ProtoMember(14)] internal bool IncludeNotActiveAcked { get; set; }
        [ProtoBuf.ProtoMember(15)] internal short HistoryVersion { get; set; }

        /// <summary>
        /// Same UEP pass-through: reading with no UEP gives "", and the first write creates U_EP
        /// with the other credential field empty.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null) { return ""; }
                else { return UEP.UserName; }
            }
            set
            {
                if (UEP == null) { UEP = new U_EP(value, ""); }
                else { UEP.UserName = value; }
            }
        }
        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null) { return ""; }
                else { return UEP.EncryptedPassword; }
            }
            set
            {
                if (UEP == null) { UEP = new U_EP("", value); }
                else { UEP.EncryptedPassword = value; }
            }
        }
    }
    /// <summary>
    /// Has no credentials, only the instance GUID string and a CallRefresh flag that defaults to
    /// false when unset.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class Remove_Alarm_Log_Broadcasts
    {
        [ProtoBuf.ProtoMember(1)] internal short Version { get; set; }
        [ProtoBuf.ProtoMember(2)] internal string InstanceGUID { get; set; }
        [ProtoBuf.ProtoMember(3)] internal bool CallRefresh { get; set; }
    }

    /// <summary>
    /// Names two separate GUID strings, one for the network node and one for the alarm. Neither is
    /// checked for format here.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class Remove_Alarm_Broadcasts
    {
        [ProtoBuf.ProtoMember(1)] internal short Version { get; set; }
        [ProtoBuf.ProtoMember(2)] internal string NetworkNodeInstanceGUID { get; set; }
        [ProtoBuf.ProtoMember(3)] internal string AlarmInstanceGUID { get; set; }
    }

    /// <summary>
    /// Combines the live filter members with a history date range and a list of network nodes in
    /// one request, with RequestType as a free-form string. Its tag numbers match none of the other
    /// filter classes.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class Get_Web_Alarm_Data
    {
        [ProtoBuf.ProtoMember(1)] internal short Version { get; set; }
        [ProtoBuf.ProtoMember(2)] internal U_EP UEP { get; set; }
        [ProtoBuf.ProtoMember(3)] internal string RequestType { get; set; }
        [ProtoBuf.ProtoMember(4)] internal string InstanceGUID { get; set; }
        [ProtoBuf.ProtoMember(5)] internal string[] Groups { get; set; }
        [ProtoBuf.ProtoMember(6)] internal int MinPriority { get; set; }
        [ProtoBuf.ProtoMember(7)] internal int MaxPriority { get; set; }
        [ProtoBuf.ProtoMember(8)] internal string[] AlarmTypes { get; set; }
        [ProtoBuf.ProtoMember(9)] internal bool IncludeActive { get; set; }
        [ProtoBuf.ProtoMember(10)] internal bool IncludeActiveAcked { get; set; }
        [ProtoBuf.ProtoMember(11)] internal bool IncludeNotActive { get; set; }
        [ProtoBuf.ProtoMember(12)] internal bool IncludeNotActiveAcked { get; set; }
        /// <summary>
        /// An unset DateTime holds DateTime.MinValue, so a receiver sees that value for any date
        /// the sender never filled in.
        /// </summary>
        [ProtoBuf.ProtoMember(13)] internal DateTime HistoryStartDate { get; set; }
        [ProtoBuf.ProtoMember(14)] internal DateTime HistoryEndDate { get; set; }
        /// <summary>
        /// Sends an array of node names, whereas Update_Web_Alarm_Data sends a single NetworkNode
        /// string.
        /// </summary>
        [ProtoBuf.ProtoMember(15)] internal string[] NetworkNodes { get; set; }

        /// <summary>
        /// Same UEP pass-through, returning "" when no credentials have been set.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null) { return ""; }
                else { return UEP.UserName; }
            }
            set
            {
                if (UEP == null) { UEP = new U_EP(value, ""); }
                else { UEP.UserName = value; }
            }
        }
        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null) { return ""; }
                else { return UEP.EncryptedPassword; }
            }
            set
            {
                if (UEP == null) { UEP = new U_EP("", value); }
                else { UEP.EncryptedPassword = value; }
            }
        }

    }

    /// <summary>
    /// Targets one alarm through the NetworkNode and AlarmID strings, with a free-form RequestType
    /// and Comment and credentials in UEP.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class Update_Web_Alarm_Data
    {
        [ProtoBuf.ProtoMember(1)] internal short Version { get; set; }
        [ProtoBuf.ProtoMember(2)] internal U_EP UEP { get; set; }
        [ProtoBuf.ProtoMember(3)] internal string NetworkNode { get; set; }
        [ProtoBuf.ProtoMember(4)] internal string RequestType { get; set; }
        [ProtoBuf.ProtoMember(5)] internal string AlarmID { get; set; }
        [ProtoBuf.ProtoMember(6)] internal string Comment { get; set; }

        /// <summary>
        /// Same UEP pass-through as the other request classes.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null) { return ""; }
                else { return UEP.UserName; }
            }
            set
            {
                if (UEP == null) { UEP = new U_EP(value, ""); }
                else { UEP.UserName = value; }
            }
        }
        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null) { return ""; }
                else { return UEP.EncryptedPassword; }
            }
            set
            {
                if (UEP == null) { UEP = new U_EP("", value); }
                else { UEP.EncryptedPassword = value; }
            }
        }
    }

    /// <summary>
    /// Request holding only a version and an instance GUID string;
    /// Response_GetRemoteSCADAHostingData has the matching result shape.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class Request_GetRemoteSCADAHostingData
    {
        [ProtoBuf.ProtoMember(1)] internal short Version { get; set; }
        [ProtoBuf.ProtoMember(2)] internal string InstanceGUID { get; set; }

    }

    /// <summary>
    /// Generic pair of a version and one string, used where a message needs nothing more.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class Version_String
    {
        [ProtoBuf.ProtoMember(1)] internal short Version { get; set; }
        [ProtoBuf.ProtoMember(2)] internal string TheString { get; set; }
    }

    /// <summary>
    /// Generic triple of a version, a GUID string and a flag that defaults to false.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class Version_GUID_Bool
    {
        [ProtoBuf.ProtoMember(1)] internal short Version { get; set; }
        [ProtoBuf.ProtoMember(2)] internal string GUID { get; set; }
        [ProtoBuf.ProtoMember(3)] internal bool BoolVal { get; set; }
    }
    /// <summary>
    /// Looks up parameter names by tag name and reference group, with no credentials attached.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class Get_Trend_Point_Parameter_Names
    {
        [ProtoBuf.ProtoMember(1)] internal short Version { get; set; }
        [ProtoBuf.ProtoMember(2)] internal string TagName { get; set; }
        [ProtoBuf.ProtoMember(3)] internal string ReferenceGroup { get; set; }
    }
    /// <summary>
    /// Adds a Parameter name and UEP credentials to the tag name and reference group lookup;
    /// Trend_Parameters has the reply shape.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class Get_Trend_Parameters
    {
        [ProtoBuf.ProtoMember(1)] internal short Version { get; set; }
        [ProtoBuf.ProtoMember(2)] internal U_EP UEP { get; set; }
        [ProtoBuf.ProtoMember(3)] internal string Parameter { get; set; }
        [ProtoBuf.ProtoMember(4)] internal string TagName { get; set; }
        [ProtoBuf.ProtoMember(5)] internal string ReferenceGroup { get; set; }

        /// <summary>
        /// Same UEP pass-through, with reading never creating a U_EP.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null) { return ""; }
                else { return UEP.UserName; }
            }
            set
            {
                if (UEP == null) { UEP = new U_EP(value, ""); }
                else { UEP.UserName = value; }
            }
        }
        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null) { return ""; }
                else { return UEP.EncryptedPassword; }
            }
            set
            {
                if (UEP == null) { UEP = new U_EP("", value); }
                else { UEP.EncryptedPassword = value; }
            }
        }
    }

    /// <summary>
    /// Has no Version member. Result and ErrorString travel as text, and the four limit bands
    /// (HighHigh, High, Low, LowLow) each repeat an enabled flag, a limit and an out-of-range
    /// value. Any double left unset reads as 0, so a disabled band's limit is meaningful only
    /// together with its flag.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class Trend_Parameters
    {
        [ProtoBuf.ProtoMember(1)] internal string Result { get; set; }
        [ProtoBuf.ProtoMember(2)] internal string ErrorString { get; set; }
        [ProtoBuf.ProtoMember(3)] internal string Desc { get; set; }
        [ProtoBuf.ProtoMember(4)] internal string Units { get; set; }
        [ProtoBuf.ProtoMember(5)] internal double HighRange { get; set; }
        [ProtoBuf.ProtoMember(6)] internal double LowRange { get; set; }
        [ProtoBuf.ProtoMember(7)] internal bool HighHighEnabled { get; set; }
        [ProtoBuf.ProtoMember(8)] internal double HighHighLimit { get; set; }
        [ProtoBuf.ProtoMember(9)] internal double HighHighOutOfRange { get; set; }
        [ProtoBuf.ProtoMember(10)] internal bool HighEnabled { get; set; }
        [ProtoBuf.ProtoMember(11)] internal double HighLimit { get; set; }
        [ProtoBuf.ProtoMember(12)] internal double HighOutOfRange { get; set; }
        [ProtoBuf.ProtoMember(13)] internal bool LowEnabled { get; set; }
        [ProtoBuf.ProtoMember(14)] internal double LowLimit { get; set; }
        [ProtoBuf.ProtoMember(15)] internal double LowOutOfRange { get; set; }
        [ProtoBuf.ProtoMember(16)] internal bool LowLowEnabled { get; set; }
        [ProtoBuf.ProtoMember(17)] internal double LowLowLimit { get; set; }
        [ProtoBuf.ProtoMember(18)] internal double LowLowOutOfRange { get; set; }
    }

    /// <summary>
    /// Carries an int alongside an array of GUID-keyed byte blocks. The int is sent as is, with no
    /// meaning enforced here.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class Response_GetRemoteSCADAHostingData
    {
        [ProtoBuf.ProtoMember(1)] internal short Version { get; set; }
        [ProtoBuf.ProtoMember(2)] internal int IntegerOfBits { get; set; }
        /// <summary>
        /// As with the other arrays, an empty set of entries can arrive as null.
        /// </summary>
        [ProtoBuf.ProtoMember(3)] internal GUID_And_Bytes_Force_Old[] GUIDBytesForceOld { get; set; }
    }

    /// <summary>
    /// Tags 1 and 2 match GUID_And_Bytes exactly. A reader expecting GUID_And_Bytes would skip the
    /// unknown tag 3 and lose ForceOld, but still get the GUID and bytes.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class GUID_And_Bytes_Force_Old
    {
        [ProtoBuf.ProtoMember(1)] internal string GUID { get; set; }
        [ProtoBuf.ProtoMember(2)] internal byte[] DataAsBytes { get; set; }
        [ProtoBuf.ProtoMember(3)] internal bool ForceOld { get; set; }
    }

    /// <summary>
    /// DataAsBytes is an opaque payload. Nothing here interprets, sizes or checks it.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class GUID_And_Bytes
    {
        [ProtoBuf.ProtoMember(1)] internal string GUID { get; set; }
        [ProtoBuf.ProtoMember(2)] internal byte[] DataAsBytes { get; set; }
    }

    /// <summary>
    /// Has the same wire layout as Ver_GUID_And_Bytes (short at 1, GUID_And_Bytes array at 2), so
    /// bytes written as one decode as the other.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class Request_SetRemoteSCADAHostingData
    {
        [ProtoBuf.ProtoMember(1)] internal short Version { get; set; }
        [ProtoBuf.ProtoMember(2)] internal GUID_And_Bytes[] GUIDAndBytes { get; set; }
    }

    /// <summary>
    /// Wire-identical to Request_SetRemoteSCADAHostingData. Changing a tag or type in only one of
    /// the two breaks that interchangeability.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class Ver_GUID_And_Bytes
    {
        [ProtoBuf.ProtoMember(1)] internal short Version { get; set; }
        [ProtoBuf.ProtoMember(2)] internal GUID_And_Bytes[] GUIDAndBytes { get; set; }
    }

    /// <summary>
    /// Unlike the other classes, Version here is an int rather than a short, so code that copies it
    /// into a short Version must narrow it.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class Version_And_Bytes
    {
        [ProtoBuf.ProtoMember(1)] internal int Version { get; set; }
        [ProtoBuf.ProtoMember(2)] internal byte[] DataAsBytes { get; set; }
    }

    /// <summary>
    /// Has no Version member. Its members are all flags, strings and one int id that default to
    /// false, null or 0 when not set.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class System_Error
    {
        [ProtoBuf.ProtoMember(1)] internal bool IsError { get; set; }
        [ProtoBuf.ProtoMember(2)] internal string SystemType { get; set; }
        [ProtoBuf.ProtoMember(3)] internal string Group { get; set; }
        [ProtoBuf.ProtoMember(4)] internal string Category { get; set; }
        [ProtoBuf.ProtoMember(5)] internal string Message { get; set; }
        [ProtoBuf.ProtoMember(6)] internal int MessageID { get; set; }
        [ProtoBuf.ProtoMember(7)] internal bool ForcePrevMessage { get; set; }
        [ProtoBuf.ProtoMember(8)] internal bool KeepInstance { get; set; }
        [ProtoBuf.ProtoMember(9)] internal string KeepInstanceID { get; set; }
    }

    /// <summary>
    /// Describes one alarm sent in, including tag identity, limit, document, comment and eight
    /// extra integers. Every member not set arrives at its type's default.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class Alarm_To_Send
    {
        [ProtoBuf.ProtoMember(1)] internal short Version { get; set; }
        [ProtoBuf.ProtoMember(2)] internal string AlarmID { get; set; }
        [ProtoBuf.ProtoMember(3)] internal string AlarmType { get; set; }
        [ProtoBuf.ProtoMember(4)] internal string Group { get; set; }
        [ProtoBuf.ProtoMember(5)] internal int Priority { get; set; }
        [ProtoBuf.ProtoMember(6)] internal string Text { get; set; }
        [ProtoBuf.ProtoMember(7)] internal string Units { get; set; }
        [ProtoBuf.ProtoMember(8)] internal bool Active { get; set; }
        [ProtoBuf.ProtoMember(9)] internal double Value { get; set; }
        /// <summary>
        /// GetDateTime and GetAlarmDateTime are separate DateTime members, and ForceAlarmDateTime
        /// is the flag that travels with the second. Both read DateTime.MinValue when unset.
        /// </summary>
        [ProtoBuf.ProtoMember(10)] internal DateTime GetDateTime { get; set; }
        [ProtoBuf.ProtoMember(11)] internal int TimeDelay { get; set; }
        [ProtoBuf.ProtoMember(12)] internal bool AckDirectly { get; set; }
        [ProtoBuf.ProtoMember(13)] internal bool ForceNewAlarm { get; set; }
        /// <summary>
        /// These eight integers occupy tags 14 to 21 here but 21 to 28 in Alarm_Log_Data, so they
        /// have to be copied by name.
        /// </summary>
        [ProtoBuf.ProtoMember(14)] internal int AdditionalAlarmLogDataInteger01 { get; set; }
        [ProtoBuf.ProtoMember(15)] internal int AdditionalAlarmLogDataInteger02 { get; set; }
        [ProtoBuf.ProtoMember(16)] internal int AdditionalAlarmLogDataInteger03 { get; set; }
        [ProtoBuf.ProtoMember(17)] internal int AdditionalAlarmLogDataInteger04 { get; set; }
        [ProtoBuf.ProtoMember(18)] internal int AdditionalAlarmLogDataInteger05 { get; set; }
        [ProtoBuf.ProtoMember(19)] internal int AdditionalAlarmLogDataInteger06 { get; set; }
        [ProtoBuf.ProtoMember(20)] internal int AdditionalAlarmLogDataInteger07 { get; set; }
        [ProtoBuf.ProtoMember(21)] internal int AdditionalAlarmLogDataInteger08 { get; set; }
        [ProtoBuf.ProtoMember(22)] internal string TagName { get; set; }
        [ProtoBuf.ProtoMember(23)] internal string TagReference { get; set; }
        [ProtoBuf.ProtoMember(24)] internal string TagParameter { get; set; }
        /// <summary>
        /// The offset is a whole number of hours, sent as is with no range check.
        /// </summary>
        [ProtoBuf.ProtoMember(25)] internal int TimeStampOffsetHours { get; set; }
        [ProtoBuf.ProtoMember(26)] internal double AlarmLimit { get; set; }
        [ProtoBuf.ProtoMember(27)] internal string Document { get; set; }
        [ProtoBuf.ProtoMember(28)] internal string Comment { get; set; }
        [ProtoBuf.ProtoMember(29)] internal bool ForceAlarmDateTime { get; set; }
        [ProtoBuf.ProtoMember(30)] internal DateTime GetAlarmDateTime { get; set; }
    }

    /// <summary>
    /// Top of the result nesting: a master packet holds Alarm_Log_Packet entries, and each of those
    /// holds Alarm_Log_Data records.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class Alarm_Log_Master_Packet
    {
        [ProtoBuf.ProtoMember(1)] internal short Version { get; set; }
        [ProtoBuf.ProtoMember(2)] internal Alarm_Log_Packet[] Alarm_Packets { get; set; }
    }

    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class Alarm_Log_Packet
    {
        [ProtoBuf.ProtoMember(1)] internal short Version { get; set; }
        /// <summary>
        /// MatchingIndex is a string here, while the history requests send HistoryMatchingIndex as
        /// an int.
        /// </summary>
        [ProtoBuf.ProtoMember(2)] internal string MatchingIndex { get; set; }
        [ProtoBuf.ProtoMember(3)] internal int PacketType { get; set; }
        [ProtoBuf.ProtoMember(4)] internal string InstanceGUID { get; set; }
        [ProtoBuf.ProtoMember(5)] internal Alarm_Log_Data[] Alarms { get; set; }
    }

    /// <summary>
    /// One alarm record without a Version of its own; it relies on the enclosing packet's Version.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class Alarm_Log_Data
    {
        [ProtoBuf.ProtoMember(1)] internal string AlarmID { get; set; }
        [ProtoBuf.ProtoMember(2)] internal string AlarmType { get; set; }
        [ProtoBuf.ProtoMember(3)] internal string Group { get; set; }
        [ProtoBuf.ProtoMember(4)] internal int Priority { get; set; }
        [ProtoBuf.ProtoMember(5)] internal string Text { get; set; }
        [ProtoBuf.ProtoMember(6)] internal bool Active { get; set; }
        [ProtoBuf.ProtoMember(7)] internal bool Acked { get; set; }
        [ProtoBuf.ProtoMember(8)] internal int TimeDelay { get; set; }
        [ProtoBuf.ProtoMember(9)] internal double AlarmValue { get; set; }
        [ProtoBuf.ProtoMember(10)] internal DateTime AlarmDateTime { get; set; }
        /// <summary>
        /// A missing cleared value or acknowledge time reads as 0 or DateTime.MinValue, so the
        /// separate Included flags are what distinguish an absent value from a real zero.
        /// </summary>
        [ProtoBuf.ProtoMember(11)] internal bool ClearedValueIncluded { get; set; }
        [ProtoBuf.ProtoMember(12)] internal double ClearedValue { get; set; }
        [ProtoBuf.ProtoMember(13)] internal DateTime ClearedDateTime { get; set; }
        [ProtoBuf.ProtoMember(14)] internal bool AckedDateIncluded { get; set; }
        [ProtoBuf.ProtoMember(15)] internal DateTime AckedDateTime { get; set; }
        [ProtoBuf.ProtoMember(16)] internal string AckedUser { get; set; }
        [ProtoBuf.ProtoMember(17)] internal string Units { get; set; }
        [ProtoBuf.ProtoMember(18)] internal double AlarmLimit { get; set; }
        [ProtoBuf.ProtoMember(19)] internal string Document { get; set; }
        [ProtoBuf.ProtoMember(20)] internal string Comment { get; set; }
        [ProtoBuf.ProtoMember(21)] internal int AdditionalAlarmLogDataInteger01 { get; set; }
        [ProtoBuf.ProtoMember(22)] internal int AdditionalAlarmLogDataInteger02 { get; set; }
        [ProtoBuf.ProtoMember(23)] internal int AdditionalAlarmLogDataInteger03 { get; set; }
        [ProtoBuf.ProtoMember(24)] internal int AdditionalAlarmLogDataInteger04 { get; set; }
        [ProtoBuf.ProtoMember(25)] internal int AdditionalAlarmLogDataInteger05 { get; set; }
        [ProtoBuf.ProtoMember(26)] internal int AdditionalAlarmLogDataInteger06 { get; set; }
        [ProtoBuf.ProtoMember(27)] internal int AdditionalAlarmLogDataInteger07 { get; set; }
        [ProtoBuf.ProtoMember(28)] internal int AdditionalAlarmLogDataInteger08 { get; set; }

    }

    /// <summary>
    /// Mirrors Alarm_Log_Master_Packet's shape, with a Version at tag 1 and a packet array at tag
    /// 2, but over Alarm_Packet entries.
    /// </summary>
    [System.Serializable()]
    [ProtoBuf.ProtoContract()]
    internal class Alarm_Master_Packet
    {
        [ProtoBuf.ProtoMember(1)] internal short Version { get; set; }
        [ProtoBuf.ProtoMember(2)] internal Alarm_Packet[] Alarm_Packets { get; set; }
    }
}
