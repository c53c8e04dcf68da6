/*
 * Defines the message types that protobuf-net serializes for alarms, OPC server reads, writes and
 * browsing, tag value writes, and several settings groups. Each class is a plain property bag. The
 * ProtoMember numbers, not the property names or their order, fix the wire layout, so a number
 * must not be reused or changed once data has been written with it. Some messages nest inside
 * others, such as Alarm_Data inside Alarm_Packet, Write_OPCItem_And_Value inside
 * OPCServer_Add_Device_Write_Items, and FENREVEL_Value inside several OPC types. Add_Alarms and
 * Write_Tag_Values also expose UserName and EncryptedPassword. These two have no ProtoMember, so
 * they are not serialized; they read and write through the serialized UEP member and create it on
 * first set.
 */
using System;
using ProtoBuf;

namespace BeldaTo
{
    #region Alarms

    /// <summary>
    /// Envelope for a batch of alarms, with header fields at tags 1 to 5 and the Alarm_Data array
    /// at tag 6. Alarms has no initializer, so a packet deserialized with no alarms leaves it null
    /// rather than empty, unlike Get_All_Alarms_Response.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class Alarm_Packet
    {
        [ProtoMember(1)]  //Version Number
        internal short Version { get; set; }

        [ProtoMember(2)]
        internal string MatchingIndex { get; set; }

        [ProtoMember(3)]  //Packet Type
        internal int PacketType { get; set; }

        [ProtoMember(4)]
        internal string InstanceGUID { get; set; }

        /// <summary>
        /// Because the value is carried as an int, the message does not depend on the enum's
        /// definition. Casting back accepts any int, including one that matches no LicenseModes
        /// value.
        /// </summary>
        [ProtoMember(5)]
        internal int LicenseMode { get; set; }//Converted from enum LicenseModes

        [ProtoMember(6)]
        internal Alarm_Data[] Alarms { get; set; }
    }

    /// <summary>
    /// Holds one alarm inside Alarm_Packet. ClearedValueIncluded and AckedDateIncluded sit beside
    /// the values they name, but nothing in this type sets or checks them against those values.
    /// Keeping them consistent is left to the code that builds and reads the alarm.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class Alarm_Data
    {
        [ProtoMember(1)]
        internal string AlarmID { get; set; }

        [ProtoMember(2)]
        internal string AlarmType { get; set; }

        [ProtoMember(3)]
        internal string Group { get; set; }

        [ProtoMember(4)]
        internal int Priority { get; set; }

        [ProtoMember(5)]
        internal string Text { get; set; }

        [ProtoMember(6)]
        internal bool Active { get; set; }

        [ProtoMember(7)]
        internal bool Acked { get; set; }

        [ProtoMember(8)]
        internal int TimeDelay { get; set; }

        [ProtoMember(9)]
        internal double AlarmValue { get; set; }

        [ProtoMember(10)]
        internal DateTime AlarmDateTime { get; set; }

        [ProtoMember(11)]
        internal bool ClearedValueIncluded { get; set; }

        [ProtoMember(12)]
        internal double ClearedValue { get; set; }

        [ProtoMember(13)]
        internal DateTime ClearedDateTime { get; set; }

        [ProtoMember(14)]
        internal bool AckedDateIncluded { get; set; }

        [ProtoMember(15)]
        internal DateTime AckedDateTime { get; set; }

        [ProtoMember(16)]
        internal string AckedUser { get; set; }

        [ProtoMember(17)]
        internal string Units { get; set; }

        [ProtoMember(18)]
        internal double AlarmLimit { get; set; }

        [ProtoMember(19)]
        internal string Document { get; set; }

        [ProtoMember(20)]
        internal string Comment { get; set; }

        [ProtoMember(21)]
        internal bool OKToDeleteAlarms { get; set; }

        [ProtoMember(22)]
        internal bool OKToComment { get; set; }

        [ProtoMember(23)]
        internal int TimeOffset { get; set; }
    }

    /// <summary>
    /// Column-style request in which each alarm attribute, from tag 3 onward, is its own array.
    /// Nothing here ties the array lengths together; any pairing by index is up to the code that
    /// fills and reads them.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class Add_Alarms
    {
        [ProtoMember(1)]
        internal Int16 Version { get; set; }

        /// <summary>
        /// Holds the values behind UserName and EncryptedPassword. It stays null until one of those
        /// setters runs or a message that supplies tag 2 is read.
        /// </summary>
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }

        [ProtoMember(3)]
        internal string[] AlarmIDs { get; set; }

        [ProtoMember(4)]
        internal string[] AlarmTypes { get; set; }

        [ProtoMember(5)]
        internal string[] AlarmGroups { get; set; }

        [ProtoMember(6)]
        internal Int32[] AlarmPriorities { get; set; }

        [ProtoMember(7)]
        internal string[] AlarmText { get; set; }

        [ProtoMember(8)]
        internal bool[] AlarmActive { get; set; }

        [ProtoMember(9)]
        internal double[] AlarmValues { get; set; }

        [ProtoMember(10)]
        internal DateTime[] AlarmTimestamps { get; set; }

        [ProtoMember(11)]
        internal Int32[] AlarmTimeDelays { get; set; }

        [ProtoMember(12)]
        internal bool[] AckDirectly { get; set; }

        [ProtoMember(13)]
        internal bool[] ForceNewAlarm { get; set; }

        /// <summary>
        /// Not a ProtoMember, so it adds nothing to the message. The getter returns "" when UEP is
        /// null, so reading it does not touch a missing UEP.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null)
                    return "";

                return UEP.UserName;
            }
            set
            {
                // The first setter to run creates UEP with the other value empty. For example,
                // setting UserName = "op" on a fresh instance gives U_EP("op", ""), and a later
                // EncryptedPassword set updates that same object.
                if (UEP == null)
                {
                    UEP = new U_EP(value, "");
                }
                else
                {
                    UEP.UserName = value;
                }
            }
        }

        /// <summary>
        /// Mirrors UserName. The getter returns "" when there is no UEP, and the setter either
        /// creates UEP with an empty first argument or updates the existing one.
        /// </summary>
        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null)
                    return "";

                return UEP.EncryptedPassword;
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP("", value);
                }
                else
                {
                    UEP.EncryptedPassword = value;
                }
            }
        }

    }

    /// <summary>
    /// Row type returned inside Get_All_Alarms_Response. It shares many property names with
    /// Alarm_Data but numbers them differently; AlarmLimit, for example, is tag 18 there and tag 8
    /// here. It also has no Included flags, so bytes written as one type do not map correctly onto
    /// the other.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class Alarm_Data_Raw
    {
        [ProtoMember(1)]
        internal string AlarmID { get; set; }

        [ProtoMember(2)]
        internal string AlarmType { get; set; }

        [ProtoMember(3)]
        internal string Group { get; set; }

        [ProtoMember(4)]
        internal int Priority { get; set; }

        [ProtoMember(5)]
        internal string Text { get; set; }

        [ProtoMember(6)]
        internal bool Active { get; set; }

        [ProtoMember(7)]
        internal bool Acked { get; set; }

        [ProtoMember(8)]
        internal double AlarmLimit { get; set; }

        [ProtoMember(9)]
        internal double AlarmValue { get; set; }

        [ProtoMember(10)]
        internal double ClearedValue { get; set; }

        [ProtoMember(11)]
        internal DateTime AlarmDateTime { get; set; }

        [ProtoMember(12)]
        internal DateTime ClearedDateTime { get; set; }

        [ProtoMember(13)]
        internal DateTime AckedDateTime { get; set; }

        [ProtoMember(14)]
        internal string AckedUser { get; set; }

        [ProtoMember(15)]
        internal int TimeDelay { get; set; }

        [ProtoMember(16)]
        internal int TimeOffset { get; set; }

        [ProtoMember(17)]
        internal string Units { get; set; }

        [ProtoMember(18)]
        internal string Document { get; set; }

        [ProtoMember(19)]
        internal string Comment { get; set; }

        [ProtoMember(20)]
        internal string LastUserForComment { get; set; }

        /// <summary>
        /// TagName, TagReference and TagParameter exist only on this type, not on Alarm_Data.
        /// </summary>
        [ProtoMember(21)]
        internal string TagName { get; set; }

        [ProtoMember(22)]
        internal string TagReference { get; set; }

        [ProtoMember(23)]
        internal string TagParameter { get; set; }
    }

    [ProtoContract]
    [Serializable]
    class Get_All_Alarms_Response
    {
        [ProtoMember(1)]
        internal bool Success { get; set; }

        [ProtoMember(2)]
        internal string ErrorString { get; set; }

        /// <summary>
        /// HeaderColumns has no initializer, so unlike Alarms it reads as null when the sender
        /// supplies none.
        /// </summary>
        [ProtoMember(3)]
        internal string[] HeaderColumns { get; set; }

        /// <summary>Protobuf sends no alarms as nothing at all; they read as an empty array.</summary>
        [ProtoMember(4)]
        internal Alarm_Data_Raw[] Alarms { get; set; } = new Alarm_Data_Raw[0];

    }

    /// <summary>
    /// Result is a string here, whereas Get_All_Alarms_Response reports its outcome as a bool
    /// Success.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class Tags_And_Properties
    {

        [ProtoMember(1)]
        internal string Result { get; set; }

        [ProtoMember(2)]
        internal string ErrorString { get; set; }

        /// <summary>
        /// Initialized to an empty array for the same reason as Get_All_Alarms_Response.Alarms, so
        /// a reply listing no tags reads as empty rather than null.
        /// </summary>
        [ProtoMember(3)]
        internal Tag_And_Properties[] TagsAndProps { get; set; } = new Tag_And_Properties[0];

    }

    /// <summary>
    /// One entry per tag, holding six separate Is*AlarmLimit flags, an IsTrendPoint flag and a
    /// HighRange/LowRange pair. This type does not compare the two range values.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class Tag_And_Properties
    {

        [ProtoMember(1)]
        internal string TagName { get; set; }

        [ProtoMember(2)]
        internal string DataType { get; set; }

        [ProtoMember(3)]
        internal bool IsTrendPoint { get; set; }

        [ProtoMember(4)]
        internal bool IsHighHighAlarmLimit { get; set; }

        [ProtoMember(5)]
        internal bool IsHighAlarmLimit { get; set; }

        [ProtoMember(6)]
        internal bool IsLowAlarmLimit { get; set; }

        [ProtoMember(7)]
        internal bool IsLowLowAlarmLimit { get; set; }

        [ProtoMember(8)]
        internal bool IsDigitalAlarmLimit { get; set; }

        [ProtoMember(9)]
        internal bool IsROCAlarmLimit { get; set; }

        [ProtoMember(10)]
        internal double HighRange { get; set; }

        [ProtoMember(11)]
        internal double LowRange { get; set; }

    }

    #endregion


    [ProtoContract]
    [Serializable]
    class Merlin_Heartbeat_Info
    {

        [ProtoMember(1)]  //OPC server name in human readable form
        internal string OPCServerName { get; set; }

        [ProtoMember(2)]  //Fastest regular update rate
        internal int FastestUpdateRate { get; set; }

        [ProtoMember(3)]  //Current state of connection to OPC sever
        internal bool OPCServerGood { get; set; }

    }

    #region  * COMMUNICATIONS WITH OPC SERVERS *

    /// <summary>
    /// Value update keyed by ClientHandle, whereas Read_OPC_Item carries a FullOPCItemPath. Quality
    /// is an Int32 here but an Int16 in Read_OPC_Item.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class OPC_Value
    {
        [ProtoMember(1)]
        internal int ClientHandle { get; set; }

        [ProtoMember(2)]
        internal bool Succeeded { get; set; }

        [ProtoMember(3)]
        internal FENREVEL_Value FENREVELValue { get; set; }

        [ProtoMember(4)]
        internal DateTime Timestamp { get; set; }

        [ProtoMember(5)]
        internal Int32 OPCQuality { get; set; }
    }

    [ProtoContract]
    [Serializable]
    class KeyGUID_And_Strings
    {
        [ProtoMember(1)]  //Used by client to identify this call
        internal string KeyGUID { get; set; }

        [ProtoMember(2)]  //Strings to return
        internal string[] StringArray { get; set; }

    }

    /// <summary>
    /// Status and ErrorString cover the whole request, while each OPC_Properties entry carries its
    /// own Status. The type can therefore express a per-item result separate from the overall one.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class KeyGUID_OPC_Properties
    {

        [ProtoMember(1)]  //Used by client to identify this call
        internal string KeyGUID { get; set; }

        [ProtoMember(2)]  //Whether the request succeeded
        internal bool Status { get; set; }

        [ProtoMember(3)]
        internal string ErrorString { get; set; }

        [ProtoMember(4)]  //Properties of each tag
        internal OPC_Properties[] Properties { get; set; }

    }

    /// <summary>
    /// Each value follows its Include flag at the tag just before it, for example IncludeUnits at 8
    /// and Units at 9. Both the flag and the value travel in the message, and nothing here clears a
    /// value whose flag is false.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class OPC_Properties
    {

        [ProtoMember(1)]
        internal bool Status { get; set; }

        [ProtoMember(2)]
        internal bool IncludeDataType { get; set; }

        [ProtoMember(3)]
        internal int DataTypeAsInt { get; set; }

        [ProtoMember(4)]
        internal bool IncludeScanRate { get; set; }

        [ProtoMember(5)]
        internal double ScanRate { get; set; }

        [ProtoMember(6)]
        internal bool IncludeDescription { get; set; }

        [ProtoMember(7)]
        internal string Description { get; set; }

        [ProtoMember(8)]
        internal bool IncludeUnits { get; set; }

        [ProtoMember(9)]
        internal string Units { get; set; }

        [ProtoMember(10)]
        internal bool IncludeEUType { get; set; }

        [ProtoMember(11)]
        internal int EUTypeAsInt { get; set; }

        [ProtoMember(12)]
        internal bool IncludeEUInfo { get; set; }

        [ProtoMember(13)]
        internal byte[] EUInfoAsBytes { get; set; }

    }

    [ProtoContract]
    [Serializable]
    class Write_OPC_Item
    {
        /// <summary>
        /// Keeps a parameterless constructor available, which protobuf-net uses to create instances
        /// during deserialization. Declaring the two-argument constructor alone would remove the
        /// implicit one.
        /// </summary>
        public Write_OPC_Item() { }

        /// <summary>
        /// Builds a write result in one call and sets both serialized members.
        /// </summary>
        public Write_OPC_Item(string localFullOPCItemPath, bool localWriteQualityResult)
        {
            FullOPCItemPath = localFullOPCItemPath;
            WriteQualityResult = localWriteQualityResult;
        }

        [ProtoMember(1)]
        internal bool WriteQualityResult { get; set; }

        [ProtoMember(2)]
        internal string FullOPCItemPath { get; set; }
    }

    [ProtoContract]
    [Serializable]
    class Read_OPC_Item
    {
        /// <summary>
        /// Kept for deserialization, for the same reason as the empty constructor in
        /// Write_OPC_Item.
        /// </summary>
        public Read_OPC_Item() { }

        /// <summary>
        /// The raw value is wrapped in FENREVEL_Value here, so callers pass a plain object rather
        /// than the wire type.
        /// </summary>
        public Read_OPC_Item(string localFullOPCItemPath, bool localSucceeded, object localValue, DateTime localTimeStamp, Int16 localOPCQuality)
        {
            FullOPCItemPath = localFullOPCItemPath;
            Succeeded = localSucceeded;
            // A new FENREVEL_Value is created on every call, so this item does not share the
            // wrapper object with any other instance.
            FENREVELValue = new FENREVEL_Value(localValue);
            Timestamp = localTimeStamp;
            OPCQuality = localOPCQuality;
        }

        [ProtoMember(1)]
        internal string FullOPCItemPath { get; set; }

        [ProtoMember(2)]
        internal bool Succeeded { get; set; }

        [ProtoMember(3)]
        internal FENREVEL_Value FENREVELValue { get; set; }

        [ProtoMember(4)]
        internal DateTime Timestamp { get; set; }

        [ProtoMember(5)]
        internal Int16 OPCQuality { get; set; }
    }
    #endregion


    /// <summary>
    /// This has the same leading members as Values_From_WelreZoDatabase, but with
    /// ClientPacketRate inserted as member 3. As a result, WatchDogRate and GUIDAndBytes have
    /// different numbers in the two types.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class Values_From_WelreZoData
    {

        [ProtoMember(1)]
        internal int VersionNumber { get; set; }

        [ProtoMember(2)]
        internal int Settings { get; set; }

        /// <summary>
        /// This member exists only in this type. Its tag 3 is OPCServerWatchDogRate in
        /// Values_From_WelreZoDatabase, so bytes from one type read as the other would put the
        /// packet rate into the watchdog rate.
        /// </summary>
        [ProtoMember(3)]
        internal int ClientPacketRate { get; set; }

        [ProtoMember(4)]
        internal int OPCServerWatchDogRate { get; set; }

        [ProtoMember(5)]
        internal GUID_And_Bytes[] GUIDAndBytes { get; set; }

    }

    /// <summary>
    /// Four-member form without ClientPacketRate. Tags 1 and 2 match Values_From_WelreZoData; tags
    /// 3 and 4 do not.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class Values_From_WelreZoDatabase
    {

        [ProtoMember(1)]
        internal int VersionNumber { get; set; }

        [ProtoMember(2)]
        internal int Settings { get; set; }

        [ProtoMember(3)]
        internal int OPCServerWatchDogRate { get; set; }

        [ProtoMember(4)]
        internal GUID_And_Bytes[] GUIDAndBytes { get; set; }

    }

    /// <summary>
    /// General pair of a flag and a text; the type itself fixes no meaning for either.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class Bool_String
    {
        [ProtoMember(1)]
        internal bool BoolValue { get; set; }

        [ProtoMember(2)]
        internal string StringValue { get; set; }
    }

    /// <summary>
    /// Settings group sent as one message. LimitDiskBufferingTime is carried whether or not
    /// LimitDiskBuffering is set, since nothing here links them.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class Limit_Disk_Buffering_And_Time
    {
        [ProtoMember(1)]  //LimitDiskBuffering
        internal bool LimitDiskBuffering { get; set; }

        [ProtoMember(2)]  //LimitDiskBufferingTime
        internal double LimitDiskBufferingTime { get; set; }

        [ProtoMember(3)]  //BufferingDatabaseName
        internal string BufferingDatabaseName { get; set; }

        [ProtoMember(4)]  //DeleteBufferingIndexFiles
        internal bool DeleteBufferingIndexFiles { get; set; }

    }

    /// <summary>
    /// Pairs one string with an array of FENREVEL_Value. The array has no initializer, so it reads
    /// as null when the sender supplies no values.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class String_FENREVELValues
    {

        [ProtoMember(1)]
        internal string theString { get; set; }

        [ProtoMember(2)]
        internal FENREVEL_Value[] FENREVELValues { get; set; }

    }

    /// <summary>
    /// Holds two server names; the type does not check that they differ or that either is set.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class OPCServer_Failover
    {

        [ProtoMember(1)]
        internal string Primary { get; set; }

        [ProtoMember(2)]
        internal string Backup { get; set; }

    }

    /// <summary>
    /// SetData is a flag carried alongside MaskData, which is stored as a 64-bit long.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class Process_Affinity
    {
        [ProtoMember(1)]
        internal bool SetData { get; set; }

        [ProtoMember(2)]
        internal long MaskData { get; set; }
    }


    /// <summary>
    /// Holds a server name, the list of attribute names to log, and one option flag.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class AE_OPCServer
    {

        [ProtoMember(1)]
        internal string ServerName { get; set; }

        [ProtoMember(2)]
        internal string[] AttributesToLog { get; set; }

        [ProtoMember(3)]
        internal bool IncludeBlankConditionsAndSubConditionsInAlarmID { get; set; }

    }

    /// <summary>
    /// KeyInstanceGUID, KeyName, NodeName and AppGUID use the same tags 1 to 4 here as in
    /// Get_OPCBranches_Data, Get_OPCProperties_Data and Get_OPCProperties_For_OPCItems_Data. From
    /// tag 5 on, the layouts differ per type.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class Get_List_Of_OPCServers_Data
    {

        [ProtoMember(1)]
        internal string KeyInstanceGUID { get; set; }

        [ProtoMember(2)]
        internal string KeyName { get; set; }

        [ProtoMember(3)]
        internal string NodeName { get; set; }

        [ProtoMember(4)]
        internal string AppGUID { get; set; }

        [ProtoMember(5)]
        internal string SpecVersion { get; set; }

        /// <summary>
        /// TypeOfCall is Int16 here but int in Get_OPCBranches_Data. Code that copies one into the
        /// other needs an explicit cast to go from int to Int16.
        /// </summary>
        [ProtoMember(6)]
        internal Int16 TypeOfCall { get; set; }  //Converted from TypeOfCalls.type of call

    }

    [ProtoContract]
    [Serializable]
    class Get_OPCBranches_Data
    {

        [ProtoMember(1)]
        internal string KeyInstanceGUID { get; set; }

        [ProtoMember(2)]
        internal string KeyName { get; set; }

        [ProtoMember(3)]
        internal string NodeName { get; set; }

        [ProtoMember(4)]
        internal string AppGUID { get; set; }

        [ProtoMember(5)]
        internal int TypeOfCall { get; set; }  //Converted from TypeOfCalls.type of call

        [ProtoMember(6)]
        internal string ServerName { get; set; }

        [ProtoMember(7)]
        internal string ReferencePath { get; set; }

    }

    [ProtoContract]
    [Serializable]
    class Get_OPCProperties_Data
    {

        [ProtoMember(1)]
        internal string KeyInstanceGUID { get; set; }

        [ProtoMember(2)]
        internal string KeyName { get; set; }

        [ProtoMember(3)]
        internal string NodeName { get; set; }

        [ProtoMember(4)]
        internal string AppGUID { get; set; }

        [ProtoMember(5)]
        internal string ServerName { get; set; }

        [ProtoMember(6)]
        internal string FullItemPath { get; set; }

        /// <summary>
        /// Each entry is a bool flag; which property each index selects is set by the code that
        /// fills the array, not by this type.
        /// </summary>
        [ProtoMember(7)]
        internal bool[] PropertiesToReturn { get; set; }

    }

    /// <summary>
    /// Plural form of Get_OPCProperties_Data, in which FullItemPaths replaces FullItemPath at tag
    /// 6. PropertiesToReturn sits at tag 7 in both types.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class Get_OPCProperties_For_OPCItems_Data
    {

        [ProtoMember(1)]
        internal string KeyInstanceGUID { get; set; }

        [ProtoMember(2)]
        internal string KeyName { get; set; }

        [ProtoMember(3)]
        internal string NodeName { get; set; }

        [ProtoMember(4)]
        internal string AppGUID { get; set; }

        [ProtoMember(5)]
        internal string ServerName { get; set; }

        [ProtoMember(6)]
        internal string[] FullItemPaths { get; set; }

        [ProtoMember(7)]
        internal bool[] PropertiesToReturn { get; set; }

    }

    /// <summary>
    /// Describes a single write addressed by NodeAndServerName plus OPCItemName. IncludeQuality and
    /// OPCQuality travel together, and this type does not check one against the other.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class Write_To_OPCServer
    {

        [ProtoMember(1)]
        internal string NodeAndServerName { get; set; }

        [ProtoMember(2)]
        internal string OPCItemName { get; set; }

        [ProtoMember(3)]
        internal FENREVEL_Value FENREVELValue { get; set; }

        [ProtoMember(4)]
        internal bool IncludeQuality { get; set; }

        [ProtoMember(5)]
        internal Int16 OPCQuality { get; set; }

    }

    /// <summary>
    /// Carries both a combined NodeAndServerName and separate Node and Server values; nothing in
    /// this type keeps them consistent.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class OPC_Device_Read
    {

        [ProtoMember(1)]
        internal string NodeAndServerName { get; set; }

        [ProtoMember(2)]
        internal string Node { get; set; }

        [ProtoMember(3)]
        internal string Server { get; set; }

        [ProtoMember(4)]
        internal string[] OPCItemsAndPaths { get; set; }

    }

    /// <summary>
    /// Per-item entry inside OPCServer_Add_Device_Write_Items. It has the same value, flag and
    /// quality fields as Write_To_OPCServer, but at different tags: FENREVELValue is tag 1 here and
    /// tag 3 there.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class Write_OPCItem_And_Value
    {
        [ProtoMember(1)]
        internal FENREVEL_Value FENREVELValue { get; set; }

        [ProtoMember(2)]
        internal string FullOPCItemPath { get; set; }

        [ProtoMember(3)]
        internal bool IncludeQuality { get; set; }

        [ProtoMember(4)]
        internal Int16 OPCQuality { get; set; }

    }

    /// <summary>
    /// Batch counterpart of Write_To_OPCServer: one server address and many Write_OPCItem_And_Value
    /// entries.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class OPCServer_Add_Device_Write_Items
    {

        [ProtoMember(1)]
        internal string NodeAndServerName { get; set; }

        [ProtoMember(2)]
        internal string Node { get; set; }

        [ProtoMember(3)]
        internal string Server { get; set; }

        [ProtoMember(4)]
        internal Write_OPCItem_And_Value[] OPCItemsAndValue { get; set; }

    }

    /// <summary>
    /// OPCItems, OPCAccessPaths, UpdateRates, OPCClientHandles and RemoveRegulars are parallel
    /// arrays, and their lengths are not checked here. Unlike OPCServer_Remove_Items, this type
    /// addresses the server by separate Node and Server values and has no NodeAndServerName.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class OPCServer_Add_Items
    {

        [ProtoMember(1)]
        internal string Node { get; set; }

        [ProtoMember(2)]
        internal string Server { get; set; }

        [ProtoMember(3)]
        internal string[] OPCItems { get; set; }

        [ProtoMember(4)]
        internal string[] OPCAccessPaths { get; set; }

        [ProtoMember(5)]
        internal Int32[] UpdateRates { get; set; }

        [ProtoMember(6)]
        internal Int32[] OPCClientHandles { get; set; }

        [ProtoMember(7)]
        internal bool[] RemoveRegulars { get; set; }

    }

    [ProtoContract]
    [Serializable]
    class OPCServer_Remove_Items
    {

        [ProtoMember(1)]
        internal string NodeAndServerName { get; set; }

        [ProtoMember(2)]
        internal string[] OPCItems { get; set; }

    }

    /// <summary>
    /// Version leads at tag 1 as an Int16, matching Add_Alarms and Write_Tag_Values.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class Request_ActiveDirectoryGroups
    {
        [ProtoMember(1)]
        internal Int16 Version { get; set; }

        [ProtoMember(2)]
        internal string[] Groups { get; set; }
    }


    /// <summary>
    /// TagNames and FENREVELValues are separate arrays. Nothing in this type ties their lengths
    /// together. Any pairing by index is left to the code that fills and reads them.
    /// </summary>
    [ProtoContract]
    [Serializable]
    class Write_Tag_Values
    {
        [ProtoMember(1)]
        internal Int16 Version { get; set; }

        /// <summary>
        /// Sits at the same tag 2 position as UEP in Add_Alarms and backs the UserName and
        /// EncryptedPassword wrappers below.
        /// </summary>
        [ProtoMember(2)]
        internal U_EP UEP { get; set; }

        [ProtoMember(3)]
        internal string[] TagNames { get; set; }

        [ProtoMember(4)]
        internal FENREVEL_Value[] FENREVELValues { get; set; }

        /// <summary>
        /// Same behavior as Add_Alarms.UserName: it returns "" without a UEP, and the first set
        /// creates one with an empty second argument.
        /// </summary>
        internal string UserName
        {
            get
            {
                if (UEP == null)
                    return "";

                return UEP.UserName;
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP(value, "");
                }
                else
                {
                    UEP.UserName = value;
                }
            }
        }

        /// <summary>
        /// Same behavior as Add_Alarms.EncryptedPassword: setting it first creates UEP with an
        /// empty first argument, and later sets update that object.
        /// </summary>
        internal string EncryptedPassword
        {
            get
            {
                if (UEP == null)
                    return "";

                return UEP.EncryptedPassword;
            }
            set
            {
                if (UEP == null)
                {
                    UEP = new U_EP("", value);
                }
                else
                {
                    UEP.EncryptedPassword = value;
                }
            }
        }
    }
}
