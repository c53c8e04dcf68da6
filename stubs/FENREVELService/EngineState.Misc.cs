// A stand-in for the engine service: the state behind service options, runtime alarms, custom
// objects and the small fixed OPC DA / OPC UA / AB namespace the stand-in answers browse requests
// from. In memory only; SaveOptions/LoadOptions use one file.
using System;
using System.Collections.Generic;
using System.IO;
using BeldaTo;

namespace FENREVELService
{
    partial class EngineState
    {
        /// <summary>Service options (199-204, 65/384): name -> value; the type of the default is the option's type.</summary>
        internal readonly Dictionary<string, object> Options = new Dictionary<string, object>
        {
            { "ServiceDescription", "Engine stand-in" },
            { "DefaultPollRate", 1.0 },
            { "MaxClientConnections", 100 },
            { "DataBufferingEnabled", false },
            // The configuration each section loads at start-up (the program's CheckDefaultConfiguration sets them).
            { "LoadDefaultDBConfiguration", false }, { "DBConfigurationFilePath", "" },
            { "LoadDefaultAlarmDBConfiguration", false }, { "AlarmDBConfigurationFilePath", "" },
            { "LoadDefaultAlarmNotificationConfiguration", false }, { "AlarmNotificationConfigurationFilePath", "" },
            { "LoadDefaultTagConfiguration", false }, { "TagConfigurationFilePath", "" },
            { "LoadDefaultReportConfiguration", false }, { "ReportConfigurationFilePath", "" },
            { "LoadDefaultRecipeConfiguration", false }, { "RecipeConfigurationFilePath", "" },
            { "LoadDefaultDataRouteConfiguration", false }, { "DataRouteConfigurationFilePath", "" },
            { "LoadDefaultUDPBroadcastConfiguration", false }, { "UDPBroadcastConfigurationFilePath", "" },
            { "LoadDefaultUDPReceiveConfiguration", false }, { "UDPReceiveConfigurationFilePath", "" },
            { "LoadDefaultRemoteSCADAServersConfiguration", false }, { "RemoteSCADAHostServersConfigurationFilePath", "" },
            { "LoadDefaultAEOPCServersConfiguration", false }, { "AEOPCServersConfigurationFilePath", "" },
            { "LoadDefaultSecurityConfiguration", false }, { "SecurityConfigurationFilePath", "" },
            // The folders of the engine's log files and retained values (empty: its own).
            { "LogErrorsPath", "" }, { "LogOPCErrorsPath", "" }, { "LogTransactionsPath", "" }, { "LogUDITransactionsPath", "" }, { "LogRecipesPath", "" },
            { "RetainValuesFilePath", "" }, { "TimeOnAndCountFilePath", "" }, { "TotalsFilePath", "" }, { "RetainTrendsFilePath", "" }, { "RetainAlarmsFilePath", "" },
            { "UIEngineUseHttps", false },
            { "UIEnginePort", 58728 },
            // The MQTT broker's topic aliases: tag and topic in turn (the Options page's key/alias list).
            { "MQTTBrokerTopicAliases", new string[0] },
        };

        /// <summary>Where SaveOptions writes and LoadOptions reads, one file per engine instance.</summary>
        internal string OptionsFile = Path.Combine(Path.GetTempPath(), "FENREVELService-" + Guid.NewGuid().ToString("N"), "Options.json");

        /// <summary>Runtime alarms added by AddAlarms (378), read by GetAllAlarms (205) and GetAllAlarmGroups (336).</summary>
        internal readonly List<Alarm_Data_Raw> Alarms = new List<Alarm_Data_Raw>();

        /// <summary>Custom objects (353-357): name -> value.</summary>
        internal readonly SortedDictionary<string, object> CustomObjects = new SortedDictionary<string, object>(StringComparer.Ordinal);

        /// <summary>OPC DA server names the stand-in browses (one, backed by OPCItems) and alarm-and-event servers.</summary>
        internal readonly string[] OPCServers = { "StandIn.Simulator.1" };
        internal readonly string[] AEOPCServers = { "StandIn.AlarmsEvents.1" };

        /// <summary>The network nodes the stand-in sees: it listens on loopback only, so this host alone.</summary>
        internal readonly string[] NetworkNodes = { "localhost" };

        /// <summary>The end points (security profiles) of the stand-in's OPC UA server, which serves OPCItems.</summary>
        internal readonly string[] OPCUAEndPoints = { "None", "Basic256Sha256 - Sign", "Basic256Sha256 - SignAndEncrypt" };

        /// <summary>
        /// The stand-in's fixed device namespace, served by OPC DA (branches are the dotted prefixes)
        /// and OPC UA (node ids "ns=2;s=" + item id): item id -> (OPC variant type, description, units).
        /// </summary>
        internal readonly SortedDictionary<string, OPCItem> OPCItems = new SortedDictionary<string, OPCItem>(StringComparer.Ordinal)
        {
            { "Machine1.Temperature", new OPCItem(5, "Machine 1 temperature", "degC") },
            { "Machine1.Pressure", new OPCItem(5, "Machine 1 pressure", "bar") },
            { "Machine1.Motors.Speed", new OPCItem(5, "Main motor speed", "rpm") },
            { "Machine1.Motors.Running", new OPCItem(11, "Main motor running", "") },
            { "Machine2.Count", new OPCItem(3, "Machine 2 part count", "parts") },
        };

        /// <summary>The AB controller the stand-in browses: program -> tags (name, controller data type).</summary>
        internal readonly SortedDictionary<string, string[][]> ABPrograms = new SortedDictionary<string, string[][]>(StringComparer.Ordinal)
        {
            { "Conveyor", new[] { new[] { "BeltCount", "DINT" }, new[] { "BeltRunning", "BOOL" } } },
            { "MainProgram", new[] { new[] { "Motor1Speed", "REAL" }, new[] { "Motor1Run", "BOOL" } } },
        };
    }

    /// <summary>One item of the fixed OPC namespace.</summary>
    internal class OPCItem
    {
        internal OPCItem(int varType, string description, string units)
        {
            VarType = varType;
            Description = description;
            Units = units;
        }

        internal int VarType { get; }
        internal string Description { get; }
        internal string Units { get; }
    }
}
