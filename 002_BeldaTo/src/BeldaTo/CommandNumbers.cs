using System;

namespace BeldaTo
{
    // Command numbers and packet constants that the Config pieces name and nothing else defines.
    // The engine stand-in (stubs/FENREVELService) uses this file too, and the Visual Basic program
    // gives its own enums the same numbers for the same operations.
    //
    // Each value is marked where it comes from:
    //   [lit]  a literal elsewhere in the code (C# or 001_QuameFen VB) uses this number for the same operation;
    //   [pos]  a fixed slot: other call sites put this literal in the same packet field;
    //   [free] no literal anywhere gives it: a number unused in both parts, chosen once here.

    /// <summary>Legacy envelope versions and recipe commands (Config_Recipes).</summary>
    internal enum BK_CMD_O : ushort
    {
        eCMD_Version = 1,                                   // [pos] legacy local envelope {1, "Func", args}
        eCMD_SE_FENREVELPacket = 2,                         // [pos] legacy relayed envelope {2, 1, host, "", "Func", args}
        eCMD_300_Series_Remove_Recipe_Group = 221,          // [free] recipes: 220 add, 223 names
        eCMD_300_Series_Get_Recipe_Param_Type_Strings = 222,// [free]
        eCMD_300_Series_Get_Recipe_Parameter_Value = 226,   // [free] recipes: 224/225 set value(s)
        eCMD_300_Series_Get_Recipe_Param_Values = 227,      // [free]
    }

    /// <summary>Relay mode of a recipe packet sent to a remote SCADA host.</summary>
    internal enum SCADAHostingMode
    {
        ExactNameMatch = 1,                                 // [pos] LDCMode 1, as every other relayed packet
    }

    /// <summary>Alarm-notification commands (Config.AlarmNotificationParameters).</summary>
    internal enum CommandList
    {
        RemoveAlarmNotification = 249,                      // [lit] VB PropertyForm.AlarmNotification.xaml.vb:112
        GetAlarmNotification_ParameterType_Strings = 250,   // [free] alarm notification: 244 add, 245-248 tests, 251 names
        GetAlarmNotification_Parameter_Value = 254,         // [free] alarm notification: 252/253 set value(s)
        GetAlarmNotification_Parameter_Values = 255,        // [free]
    }

    /// <summary>Legacy method names of the alarm-notification calls: the member name is what is sent.</summary>
    internal enum CommandList_String
    {
        GetAlarmNotification_ParameterType_Strings = CommandList.GetAlarmNotification_ParameterType_Strings,
    }

    /// <summary>Alarm-logging (AlarmDB) parameter commands (Config.AlarmLoggingParameters); plain short constants, assigned without a cast.</summary>
    internal static class Function_EnumIndex
    {
        // alarm logging: 232 add, 233 remove, 235 names, 238 parameter type strings, 241 import, 242/243 CSV
        internal const short f_Set_Parameter_Values = 236;                  // [free]
        internal const short f_Set_Parameter_Value = 237;                   // [free]
        internal const short f_Get_Parameter_Value = 239;                   // [free]
        internal const short f_Get_Parameter_Values = 240;                  // [free]
        internal const short f_Configuration_Set_Parameter_Values = 1236;   // [free] packed variant = plain + 1000
        internal const short f_Configuration_Set_Parameter_Value = 1237;    // [free] packed variant = plain + 1000
    }

    /// <summary>Data-logging commands (Config.DataLoggingConfiguration).</summary>
    internal static class FENREVELFunctions
    {
        internal enum FENREVELCommandsVer2
        {
            SecureSaveDBConfiguration = 81,                 // [lit] VB PropertyForm.DataLogging.xaml.vb:155
            SecureLoadDBConfiguration = 90,                 // [lit] VB ConfigurationWindow.xaml.vb:530
            SecureSetDB_Parameter_Values = 157,             // [free] data logging: 158 set value
            SecureAddDataLoggingTagAliases = 162,           // [free] data logging: 159 field, 160 fields, 161 alias
            DataLoggingCSVHeaderString = 180,               // [lit] VB PropertyForm.DataLogExportAndAlarmLogAdd.xaml.vb:66
        }

        internal enum FENREVELCommandsVer3
        {
            SecureSetDataLoggingParameterValues = 1157,     // [free] packed variant of 157 (plain + 1000)
        }
    }

    /// <summary>Trend-point packets (Config_TrendPoints).</summary>
    internal enum EOASPacketVersion
    {
        EOASPacketVersion_Version_1 = 1,                    // [pos] direct packet
        EOASPacketVersion_Version_2 = 2,                    // [pos] relayed packet
    }

    internal enum EOASPacketLDCMode
    {
        EOASPacketLDCMode_LiveDataCloud = 1,                // [pos] relayed packet LDCMode
    }

    internal enum EOASCommand
    {
        EOASCommand_SecureResetTrendXSamples = 44,          // [free]
        EOASCommand_SecureGetTrendPointGroupNames = 51,     // [free] trend points: 53 parameter names
        EOASCommand_SecureGetTrendPointTagNames = 52,       // [free]
    }

    /// <summary>Service version thresholds; the values follow the names.</summary>
    internal enum EOASTreeVersion
    {
        ETreeVersion_Obsolete = 0,
        ETreeVersion_Version_07 = 7,
        ETreeVersion_Version_42 = 42,
    }

    /// <summary>Custom-object and runtime-state commands (Config.CustomObjects).</summary>
    internal static class InternalWelreZoForm
    {
        internal enum FENREVEL_Commands
        {
            enumGetCustomObjectNames = 354,                 // [free] custom objects: 353 clear all
            enumGetCustomObjectValue = 355,                 // [free]
            enumSetCustomObjectValue = 356,                 // [free]
            enumCustomObjectDeleteValue = 357,              // [free]
            enumStopped = 379,                              // [free] runtime: 310 started, 375 in runtime, 376/377 start/stop
        }
    }

    /// <summary>OPC and OPC UA browse commands (Config.OPCItemProperties).</summary>
    internal static class FENREVELProtobufCommands
    {
        internal enum FENREVELCommands
        {
            OPCUABrowse = 13,                               // [lit] VB FormBrowseOPCUA.xaml.vb:318
            GetOPCItemProperties = 288,                     // [lit] VB FormBrowseOPCTag.xaml.vb:1432
        }

        internal enum OASOPCUABrowse
        {
            BrowseOPCServerForNodes = 4,                    // [lit] VB FormBrowseOPCUA.xaml.vb:229 (first element of the same array)
        }
    }

    /// <summary>File and OPC server browsing on the service host (Config.Interface).</summary>
    internal static class Protobuf_FENREVELComms_Enum
    {
        internal enum LDC_Host_Modes
        {
            TransInFENREVELToHost = 1,                      // [pos] relayed packet LDCMode
        }

        internal enum CommandTypes
        {
            BrowseFile = 15,                                // [lit] VB FormBrowseFile.xaml.vb:251
            SecureGetListOfOPCServers3 = 282,               // [lit] VB FormBrowseOPCTag.xaml.vb:377
        }

        /// <summary>The enum value as the short that FENREVELPacket fields hold.</summary>
        internal static short ToInt(this Enum value)
        {
            return Convert.ToInt16(value);
        }
    }

    /// <summary>Packet fields of the data-logging parameter calls (Config.DataLoggingParameters).</summary>
    internal static class DAEnums
    {
        internal enum FENREVELPacketVersion
        {
            LocalVersion = 1,                               // [pos] direct packet
            LDCVersion = 2,                                 // [pos] relayed packet
        }

        internal enum LDCMode
        {
            SecureFENREVELPacket = 1,                       // [pos] relayed packet LDCMode
        }

        internal enum SOSFeaturesVersion
        {
            okFeaturesVersion = 1,                          // [pos] first argument of the legacy call, 1 elsewhere
        }
    }

    /// <summary>Result codes of the driver-interface calls: 1 if successful, 0 if not set, -1 if not reachable.</summary>
    internal enum eBRALARIAOpcDataGateway
    {
        eSuccess = 1,
        eFail = 0,
        eErrOPCIFException = -1,
    }

    internal partial class FENREVELPacket
    {
        /// <summary>Tag group commands (Config.Groups).</summary>
        internal enum CommandNumbers
        {
            OP__Add_Group = 72,                             // [lit] VB PropertyForm.ServiceAddTagAndGroup.xaml.vb:247
            OP__Remove_Group = 73,                          // [lit] VB PropertyForm.DeleteTag.vb:502
            OP__Rename_Group = 74,                          // [free]
            OP__Get_Group_Names = 76,                       // [lit] VB TagBrowser.ShowTags.xaml.vb:229
        }

        /// <summary>LDCMode of a packet relayed to a remote SCADA host (Config.SetOptions).</summary>
        internal enum LDCModeConstants
        {
            Client = 1,                                     // [pos] LDCMode 1, as every other relayed packet
        }
    }
}
